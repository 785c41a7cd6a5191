''' <summary>
''' Holds the data of one inlet pipe: elevation, length, internal diameter, wall thickness,
''' roughness, nominal size, schedule, material code and a K multiplier and offset. Assigning
''' itemName also stores an upper-cased copy as the private key, so the key follows each name set
''' through that property. New fills 12 inch schedule 40 carbon steel defaults. Copy takes another
''' instance's values field by field, and ItemType returns the objInletPipe constant so callers can
''' tell this item from other kinds.
''' </summary>
Public Class clsInletPipe
    Private Const Ver As Integer = 1


    Private lclKey As String
    Private lclVersion As Integer
    Private lclItemName As String
    Public Elevation As Double
    Public Internal As Double
    Public Thickness As Double
    Public Kmultiply As Double
    Public Koffset As Double
    Public Length As Double
    Public Material As Short

    Private lclNominal As String
    Private lclSchedule As String
    Public Roughness As Double
    Public FixRated As Boolean  'depreciated
    Public FixRatedFlow As Boolean

    Sub New()
        'Initialises new class from pre-version 1
        On Error Resume Next
        ' The version stamp comes from the Ver constant.
        lclVersion = Ver

        gblClassInitialiseNoData = gblClassInitialiseNoData
        ' Going through the property rather than the field also sets the key.
        itemName = ""
        Length = 0
        Elevation = 0
        Material = 0
        ' Material was set to 0 just above, so this test picks the carbon steel values, with
        ' roughness taken from the preferences.
        If Material = 0 Then
            Roughness = Preferences.DefaultCsRoughness
            lclNominal = "12 inch"
            lclSchedule = "40"
            Internal = 303.325
            Thickness = 10.312
        Else
            Roughness = Preferences.DefaultSsRoughness
            lclNominal = "12 inch"
            lclSchedule = "40S"
            Internal = 304.8
            Thickness = 9.525
        End If
        Kmultiply = 0
        Koffset = 0
        gblClassInitialiseNoData = False

    End Sub
    Public Sub Dispose()
        On Error Resume Next

    End Sub
    Public Property itemName() As String
        Get
            On Error Resume Next
            itemName = lclItemName
        End Get
        Set(ByVal vData As String)
            On Error Resume Next
            lclItemName = vData
            ' The key is the upper-cased name, e.g. "Inlet 1" gives "INLET 1".
            lclKey = UCase(vData)
        End Set
    End Property
    Public ReadOnly Property ViewName() As String
        Get
            On Error Resume Next
            ' The view name is computed from the stored name on each read and is not kept.
            ViewName = TrimKey(lclItemName)
        End Get
    End Property
    Public Property Nominal() As String
        Get
            On Error Resume Next
            Nominal = lclNominal
        End Get
        Set(ByVal vData As String)
            On Error Resume Next
            lclNominal = vData
        End Set
    End Property
    Public Property Schedule() As String
        Get
            On Error Resume Next
            Schedule = lclSchedule
        End Get
        Set(ByVal vData As String)
            On Error Resume Next
            lclSchedule = vData
        End Set
    End Property
    Public Sub Copy(ByRef From As clsInletPipe)
        On Error GoTo out
        With From
            ' Using the itemName property rebuilds this object's key from the copied name.
            itemName = .itemName
            Length = .Length
            Elevation = .Elevation
            Material = .Material
            Roughness = .Roughness
            lclNominal = .Nominal
            lclSchedule = .Schedule
            Internal = .Internal
            Thickness = .Thickness
            Koffset = .Koffset
            Kmultiply = .Kmultiply
        End With
        Exit Sub
out:
        ' A field that fails to copy is skipped and the remaining assignments still run.
        Resume Next
    End Sub
    Public Sub Destroy()
        On Error Resume Next
        DestroyObject(Me)
    End Sub
    Public Function ItemType() As Integer
        On Error Resume Next
        ItemType = ObjectTypeConstants.objInletPipe
    End Function
End Class
