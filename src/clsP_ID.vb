' Keeps a keyed list of clsPipe items next to a second collection, Pipes, that holds each item's
' IPipe object under the same key. Add puts an item into both collections. Remove clears the
' IPipe's back-reference and then takes the item out of both. Index and IndexOnKey give the
' 1-based positions that Item accepts as numbers. A second class holds a set of default and
' display settings and links itself to an IPreferences object when it is created.
Option Strict Off
Option Explicit On
'- pipe collection
Public Class clsPipes
    Implements System.Collections.IEnumerable
    Private Const Ver As Integer = 1
    '
    'local variable to hold collection
    Private lclCol As Collection
    '
    Public Pipes As Collection
    '
    '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&& _Add  &&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
    Public Function Add(ByRef NewItem As clsPipe, Optional ByRef Before As Integer = -32767, Optional ByRef After As Integer = -32767) As clsPipe
        ' Errors are swallowed, so a duplicate key leaves lclCol unchanged while Add still returns
        ' NewItem.
        On Error Resume Next

        Dim X As String
        X = NewItem.Key

        ' -32767 marks an argument that was not given; with neither given the item goes on the
        ' end, and otherwise Before or After places it relative to that 1-based position.
        If Before = -32767 And After = -32767 Then
            'BLANK IS ZERO
            Call lclCol.Add(NewItem, X)
        ElseIf Before <> -32767 And After = -32767 Then
            Call lclCol.Add(NewItem, X, Before)
        ElseIf Before = -32767 And After <> -32767 Then
            Call lclCol.Add(NewItem, X, , After)
        End If

        ' Make an IPipe calling EXE object
        Pipes.Add(NewItem.Pipe, NewItem.Key)

        'return the object created
        Add = NewItem


    End Function
    '&&&&&&&&&&&&&&&&&&&&&&&&&&&&& _Item &&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
    Default Public ReadOnly Property Item(ByVal Key As Object) As clsPipe
        Get
            On Error Resume Next
            'used when referencing an element in the collection
            If VarType(Key) = VariantType.String Then
                ' A String key is looked up by key; a missing key leaves Item as Nothing because
                ' the error is skipped.
                Item = CType(lclCol.Item(Key), clsPipe)
            ElseIf Key = -32767 Then
                ' The not-given marker returns Nothing without any lookup.
                Key = Nothing 'clear it, no key given
            Else
                ' Any other value is treated as a 1-based position, matching the numbers that
                ' Index and IndexOnKey return.
                Item = CType(lclCol.Item(Key), clsPipe)
            End If
        End Get
    End Property
    Public ReadOnly Property OnKey(ByVal Key As String) As clsPipe
        Get
            ' Has no error handler, so a missing key raises an error instead of returning Nothing.
            OnKey = CType(lclCol.Item(Key), clsPipe)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Count = lclCol.Count
        End Get
    End Property
    '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&& _Remove &&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
    Public Sub Remove(ByRef Key As Object)

        Dim pipe As IPipe
        On Error Resume Next
        'used when removing an element from the collection
        If VarType(Key) = VariantType.String Then 'really string
            Key = UCase(Key)
        End If
        If IsNumeric(Key) Then
            ' For a position, the item's own Key is read to find its partner in Pipes, and this
            ' must happen before lclCol.Remove below, or the position would no longer point to it.
            pipe = Me.Pipes.Item(lclCol.Item(Key).Key)
            ' Clears the IPipe's back-reference before it leaves Pipes.
            pipe.PipeRef = Nothing
            Me.Pipes.Remove(lclCol.Item(Key).Key)
        Else
            ' A string key is the same key in both collections, so it is removed from Pipes
            ' directly.
            Me.Pipes.Remove(Key)
        End If
        'THE PIPE MUST BE FREED UP
        Call lclCol.Remove(Key)
        ' Lets pending window messages run once the item is gone.
        Call System.Windows.Forms.Application.DoEvents()
    End Sub


    '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&& _NewEnum &&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates lclCol, so For Each yields clsPipe items and not the IPipe objects.
        GetEnumerator = lclCol.GetEnumerator
    End Function
    '&&&&&&&&&&&&&&&&&&&&&&&&&&&&& ClassInitialize &&&&&&&&&&&&&&&&&&&&&&&&&&&
    '
    Private Sub Class_Initialize_Renamed()
        'create the collection
        lclCol = New Collection
        Pipes = New Collection
    End Sub
    '
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&& ClassTerminate &&&&&&&&&&&&&&&&&&&&&&&&&&&&&
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        Dispose()
    End Sub
    Public Sub Dispose()
        On Error Resume Next
        Dim I As Short
        'destroy collection
        If Not (lclCol Is Nothing) Then
            Dim has As Short
            has = lclCol.Count()
            For I = has To 1 Step -1
                Call lclCol.Item(I).Dispose()
                Call lclCol.Remove(I)
            Next I

            lclCol = Nothing
        End If
        ' Pipes is dropped as a whole rather than emptied item by item.
        Pipes = Nothing
    End Sub

    ''' <summary>
    ''' Returns the 1-based position of the first item whose trimmed itemName equals the trimmed
    ''' Name, ignoring case, or -1 if none does. For example, " p2 " finds an item named "P2" that
    ''' is second in the list and returns 2.
    ''' </summary>
    Public Function Index(ByRef Name As String) As Integer
        On Error Resume Next
        Index = -1
        Dim I As Integer
        Dim uc As String
        uc = Trim(Name)
        I = 0
        Dim myItem As clsPipe
        For Each myItem In lclCol
            I = I + 1
            If StrComp(Trim(myItem.itemName), uc, CompareMethod.Text) = 0 Then
                Index = I
                Exit Function
            End If
        Next myItem
    End Function
    ''' <summary>
    ''' Same position count as Index, but it matches Key exactly, without trimming.
    ''' </summary>
    Public Function IndexOnKey(ByRef Key As String) As Integer
        On Error Resume Next
        IndexOnKey = -1
        Dim I As Integer
        I = 0
        Dim myItem As clsPipe
        For Each myItem In lclCol
            I = I + 1
            If myItem.Key = Key Then
                IndexOnKey = I
                Exit Function
            End If
        Next myItem
    End Function
End Class
'- load preferences
Public Class clsPreferences
    Private Const DefaultWork As String = "C:\Documents and Settings\All Users\BelneLia\Aspen Flarenet "
    Private Const Ver As Integer = 19
    Private lclShowTotalPressure As Short
    Private lclViewPhaseProperties As Short
    Private lclDefaultComposition As Short
    Private lclDefaultMaterial As Short
    Private lclDefaultTee As Short
    Private lclDefaultCsRoughness As Double
    Private lclDefaultSsRoughness As Double
    Private lclDefaultUseClass As Short
    Private lclAutoFlashSources As Short
    Private lclUnits As Short

    Public WoodForTrees As Integer
    'show this
    Public UseSigFigs As Integer
    'show this
    Public SigFigs As Integer
    Public ShowRatedProperties As Short
    Public myPreferencesRef As IPreferences
    Public Property AutoFlashSources() As Short
        Get
            AutoFlashSources = lclAutoFlashSources
        End Get
        Set(ByVal Value As Short)
            lclAutoFlashSources = Value
        End Set
    End Property
    Public Property DefaultComposition() As Short
        Get
            DefaultComposition = lclDefaultComposition
        End Get
        Set(ByVal Value As Short)
            lclDefaultComposition = Value
        End Set
    End Property
    Public Property DefaultMaterial() As Short
        Get
            DefaultMaterial = lclDefaultMaterial
        End Get
        Set(ByVal Value As Short)
            lclDefaultMaterial = Value
        End Set
    End Property
    Public Property DefaultCsRoughness() As Double
        Get
            DefaultCsRoughness = lclDefaultCsRoughness
        End Get
        Set(ByVal Value As Double)
            lclDefaultCsRoughness = Value
        End Set
    End Property
    Public Property DefaultSsRoughness() As Double
        Get
            DefaultSsRoughness = lclDefaultSsRoughness
        End Get
        Set(ByVal Value As Double)
            lclDefaultSsRoughness = Value
        End Set
    End Property
    Public Property DefaultTee() As Short
        Get
            DefaultTee = lclDefaultTee
        End Get
        Set(ByVal value As Short)
            lclDefaultTee = value
        End Set
    End Property
    Public Property ShowTotalPressure() As Short
        Get
            ShowTotalPressure = lclShowTotalPressure
        End Get
        Set(ByVal Value As Short)
            lclShowTotalPressure = Value
        End Set
    End Property

    Public Property Units() As Short
        Get
            Units = lclUnits
        End Get
        Set(ByVal Value As Short)
            lclUnits = Value
        End Set
    End Property
    Public Property ViewPhaseProperties() As Short
        Get
            ViewPhaseProperties = lclViewPhaseProperties
        End Get
        Set(ByVal Value As Short)
            lclViewPhaseProperties = Value
        End Set
    End Property

    Public Property DefaultUseClass() As Short
        Get
            DefaultUseClass = lclDefaultUseClass
        End Get
        Set(ByVal Value As Short)
            lclDefaultUseClass = Value
        End Set
    End Property


    ''' <summary>
    ''' Creates the IPreferences object and gives it a reference back to this object, so it can
    ''' reach these settings.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        myPreferencesRef = New IPreferences
        myPreferencesRef.PreferencesRef = Me
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
