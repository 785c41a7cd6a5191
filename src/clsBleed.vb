' Models a two-ended bleed in a pipe network that sits between two pipes, takes part of the mass
' flow off and passes the rest, with a pressure drop, to the other side. Its two connection slots
' each hold the attached pipe and the end of that pipe that meets the bleed; they are filled
' through ConSet or ConSetObject and read by every solver step. The solver sequences it with
' AddToAnalysis, carries the stream across with Balance or BalanceLoop, sets the pressure opposite
' BalEnd with Pressure and passes the SPL value on with CalculateSPL. For looped networks the
' Set*EquationCoefficients methods add linear rows tying the two pipes' flows together. Many
' IUnitOp members are empty stubs, and -32767 marks a value that is not yet set throughout.
Option Strict Off
Option Explicit On
Partial Public Class clsBleed
    Implements IUnitOp

    ''' <summary>
    ''' Copied into lclVersion by the constructor.
    ''' </summary>
    Private Const Ver As Integer = 1
    Private lclVersion As Integer

    ''' <summary>
    ''' Upper-cased copy of the item name, kept current by both itemName setters; Dispose removes
    ''' this key from Nodes.Bleeds, so two names that differ only in case share one key.
    ''' </summary>
    Private lclKey As String
    ''' <summary>
    ''' Two slots, 0 Upstream and 1 Downstream by ConName; Con is the attached object, Idx the end
    ''' of that pipe facing the bleed (-32767 until set) and TempName a spare label. Balance,
    ''' Pressure, CalculateSPL and the equation builders all read pipe results at that Idx.
    ''' </summary>
    Private lclConnections() As tObjConn

    ''' <summary>
    ''' Offtake settings, read only by Balance; the constructor leaves the multiplier and offset at
    ''' 0 and both limits at -32767, so a new bleed takes nothing off.
    ''' </summary>
    Public FlowMultiplier As Double
    Public FlowOffset As Double
    Public FlowMinimum As Double
    Public FlowMaximum As Double
    Public Ignored As Short
    Private lclItemName As String
    Private lclLocation As String
    ''' <summary>
    ''' Added to the BalEnd-side pressure by Pressure to give the starting pressure on the other
    ''' side; -32767 skips the addition.
    ''' </summary>
    Public PresDrop As Double
    Public TwoPhase As Short '0 = all inlet phases are exhausted

    Public Incomp As Short '0 = incompressible flow
    Public IncompTran As Double

    Public Isothermal As Short '0 = isothermal pipe
    ''' <summary>
    ''' Pressure treats this slot as the side with a known pressure and writes to slot 1 - BalEnd,
    ''' so only 0 and 1 index valid slots.
    ''' </summary>
    Public BalEnd As Integer 'which end to balance from
    ''' <summary>
    ''' Seq is the row that SetEquationCoefficients writes; the connected pipes' Seq and SeqNode
    ''' values supply the variable columns.
    ''' </summary>
    Public Seq As Integer
    Public SeqNode As Integer
    ''' <summary>
    ''' Solver status flags exposed through IUnitOp; AddToAnalysis sets Analysed and checks it to
    ''' stop re-entry.
    ''' </summary>
    Public CanCalc As Boolean
    Public CanSize As Boolean
    Public Analysed As Boolean
    Public TestDone As Boolean
    Public AnalysisDir As Short
    Public HasPressure As Boolean

    Public SeqList As Short '0 = not sequenced 1 = sequenced 2= being sequenced

    ''' <summary>
    ''' Set by BalanceLoop once it has passed the stream; while it is True every BalanceLoop call
    ''' returns False until BalanceLoopDone is written back to 0.
    ''' </summary>
    Private BlDone As Boolean

    Private lclSPLDone As Boolean

    ''' <summary>
    ''' Subtracted from the SPL value passed on in CalculateSPL; -32767, the constructor's value,
    ''' means nothing is subtracted.
    ''' </summary>
    Public CustomAIVAttenuation As Double
    ''' <summary>
    ''' Companion object that points back at this bleed through BleedRef; Dispose clears both
    ''' directions.
    ''' </summary>
    Public Bleed As IBleed

    Private Sub Class_Initialize_Renamed()

        lclVersion = Ver
        ' The companion is created and linked back before any other field is set, so it is ready
        ' as soon as the constructor ends.
        Bleed = New IBleed
        Bleed.BleedRef = Me
        Dim i As Integer
        ' Marks both slots' pipe ends unset; this loop relies on New having sized lclConnections
        ' first.
        For i = 0 To ConCount - 1
            lclConnections(i).Idx = -32767
        Next i
        Me.itemName = ""
        lclLocation = vbNullString
        Ignored = False
        ' False converts to 0 here, so the multiplier starts at zero.
        FlowMultiplier = False
        FlowOffset = 0
        ' -32767 leaves both limits unset, so Balance skips both clamps.
        FlowMaximum = -32767
        FlowMinimum = -32767
        PresDrop = 0
        CustomAIVAttenuation = -32767
    End Sub
    Public Sub New()
        ' The array must be sized before Class_Initialize_Renamed runs, because that routine
        ' writes lclConnections(i).Idx.
        ReDim lclConnections(ConCount - 1)
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        Call Dispose()
    End Sub

    Public Sub Dispose()
        ' Errors are ignored, so teardown runs to the end even when Nodes.Bleeds holds no entry
        ' under Key.
        On Error Resume Next

        Dim i As Short
        For i = 0 To 1
            If Not lclConnections(i).Con Is Nothing Then
                lclConnections(i).Con = Nothing
            End If
        Next i

        If Not Bleed Is Nothing Then
            Bleed.BleedRef = Nothing
            Bleed = Nothing
        End If
        ' Removes this bleed from the global Nodes.Bleeds collection under its upper-case key,
        ' checking that both levels exist first.
        If Not Nodes Is Nothing Then
            If Not Nodes.Bleeds Is Nothing Then
                Nodes.Bleeds.Remove(Key)
            End If
        End If

    End Sub

    Public Sub SetNoTouch()
        ' Writes -32768 into each offtake setting and PresDrop and "*" into Location; -32768
        ' differs from the -32767 marker that the checks in this class test for.
        FlowMultiplier = -32768
        FlowOffset = -32768
        FlowMaximum = -32768
        FlowMinimum = -32768
        PresDrop = -32768
        lclLocation = "*"

    End Sub

    Public ReadOnly Property ItemDescription() As String
        Get
            ItemDescription = "Flow Bleed"
        End Get
    End Property

    Public Property itemName() As String
        Get
            itemName = lclItemName
        End Get
        Set(ByVal Value As String)
            ' The upper-cased key is derived both here and in IUnitOp_itemName, so a change to one
            ' setter has to be made in the other as well.
            lclItemName = Value
            lclKey = UCase(Value)

        End Set
    End Property

    Public Property Location() As String
        Get
            Location = lclLocation
        End Get
        Set(ByVal Value As String)

            lclLocation = Value

        End Set
    End Property

    Public ReadOnly Property ConCount() As Integer
        Get
            ConCount = 2

        End Get
    End Property

    Public ReadOnly Property ConFull() As Boolean
        Get
            ' Delegates to modIface with the slot count and both slots; ConFirstFree and ConUsed
            ' use the same group of helpers.
            ConFull = modIface.ConFull(ConCount, lclConnections)
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property, so bleed(i) reads or writes the pipe end stored at slot i; an
    ''' Index outside 0 to 1 raises the array's range error.
    ''' </summary>
    Default Public Property ConIndex(ByVal Index As Integer) As Integer
        Get
            ConIndex = lclConnections(Index).Idx
        End Get
        Set(ByVal Value As Integer)

            lclConnections(Index).Idx = Value

        End Set
    End Property

    Public ReadOnly Property ConName(ByVal Index As Integer) As String
        Get
            ' Any index other than 0 or 1 leaves the result Nothing.
            Select Case Index
                Case 0
                    ConName = "Upstream"
                Case 1
                    ConName = "Downstream"

            End Select
        End Get

    End Property

    Public Property ConObject(ByVal Index As Integer) As IUnitOp
        Get
            ConObject = lclConnections(Index).Con
        End Get
        Set(ByVal Value As IUnitOp)

            lclConnections(Index).Con = Value

        End Set
    End Property

    Public ReadOnly Property ConFirstFree() As Short
        Get
            ConFirstFree = modIface.ConFirstFree(ConCount, lclConnections)

        End Get
    End Property

    Public ReadOnly Property ConUsed(ByVal Index As Integer) As Boolean
        Get
            ConUsed = modIface.ConUsed(Index, lclConnections)
        End Get
    End Property

    Public ReadOnly Property ViewName() As String
        Get
            ViewName = modIface.TrimKey(lclItemName)

        End Get
    End Property
    'UPGRADE_WARNING: Implements property IUnitOp.Analysed inherits default value 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Private Property IUnitOp_Analysed() As Boolean Implements IUnitOp.Analysed
        Get
            IUnitOp_Analysed = Analysed

        End Get
        Set(ByVal Value As Boolean)

            Analysed = Value

        End Set
    End Property

    Private ReadOnly Property IUnitOp_ConCount() As Integer Implements IUnitOp.ConCount
        Get
            IUnitOp_ConCount = ConCount

        End Get
    End Property

    Private Property IUnitOp_ConIndex(ByVal Index As Integer) As Integer Implements IUnitOp.ConIndex
        Get
            IUnitOp_ConIndex = ConIndex(Index)

        End Get
        Set(ByVal Value As Integer)

            ' Writes the slot field directly; it stores the same value that the public ConIndex
            ' setter would.
            lclConnections(Index).Idx = Value

        End Set
    End Property
    Private ReadOnly Property IUnitOp_ConFirstFree() As Short Implements IUnitOp.ConFirstFree
        Get
            IUnitOp_ConFirstFree = ConFirstFree

        End Get
    End Property

    Private ReadOnly Property IUnitOp_ConFull() As Boolean Implements IUnitOp.ConFull
        Get
            IUnitOp_ConFull = ConFull

        End Get
    End Property

    Private ReadOnly Property IUnitOp_ConName(ByVal Index As Integer) As String
        Get
            IUnitOp_ConName = ConName(Index)

        End Get
    End Property

    Private Property IUnitOp_ConObject(ByVal Index As Integer) As IUnitOp Implements IUnitOp.ConObject
        Get
            IUnitOp_ConObject = ConObject(Index)

        End Get
        Set(ByVal Value As IUnitOp)

            lclConnections(Index).Con = Value

        End Set
    End Property

    Private ReadOnly Property IUnitOp_ConUsed(ByVal Index As Integer) As Boolean
        Get
            IUnitOp_ConUsed = ConUsed(Index)

        End Get
    End Property

    Private ReadOnly Property IUnitOp_ItemDescription() As String Implements IUnitOp.ItemDescription
        Get
            IUnitOp_ItemDescription = ItemDescription

        End Get
    End Property

    Private Property IUnitOp_itemName() As String Implements IUnitOp.itemName
        Get
            IUnitOp_itemName = itemName

        End Get
        Set(ByVal Value As String)

            lclItemName = Value
            lclKey = UCase(Value)

        End Set
    End Property

    Private Property IUnitOp_Location() As String Implements IUnitOp.Location
        Get
            IUnitOp_Location = Location

        End Get
        Set(ByVal Value As String)

            lclLocation = Value

        End Set
    End Property

    Private ReadOnly Property IUnitOp_ViewName() As String Implements IUnitOp.ViewName
        Get
            IUnitOp_ViewName = ViewName

        End Get
    End Property

    Private Property IUnitOp_TestDone() As Boolean Implements IUnitOp.TestDone
        Get
            IUnitOp_TestDone = TestDone

        End Get
        Set(ByVal Value As Boolean)

            TestDone = Value

        End Set
    End Property
    'UPGRADE_WARNING: Implements property IUnitOp.CanCalc inherits default value 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Private Property IUnitOp_CanCalc() As Boolean Implements IUnitOp.CanCalc
        Get
            IUnitOp_CanCalc = CanCalc

        End Get
        Set(ByVal Value As Boolean)

            CanCalc = Value

        End Set
    End Property

    ''' <summary>
    ''' IsTear and the other empty members in this class hold no state: each Get returns its type's
    ''' default (False, 0 or Nothing) and each Set discards the value.
    ''' </summary>
    Public Property IsTear() As Boolean Implements IUnitOp.IsTear
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public Property DoneIter() As Boolean Implements IUnitOp.DoneIter
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public Property TearIndex() As Integer Implements IUnitOp.TearIndex
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property
    'UPGRADE_WARNING: Implements property IUnitOp.BalEnd inherits default value 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Private Property IUnitOp_BalEnd() As Integer Implements IUnitOp.BalEnd
        Get
            IUnitOp_BalEnd = BalEnd

        End Get
        Set(ByVal Value As Integer)

            BalEnd = Value

        End Set
    End Property

    Public Property InEnd() As Integer Implements IUnitOp.InEnd
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property TearEnd() As Integer Implements IUnitOp.TearEnd
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property


    Public Property Error_Renamed() As Double Implements IUnitOp.Error_Renamed
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property TearFactor() As Double Implements IUnitOp.TearFactor
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property PresBody() As Double Implements IUnitOp.PresBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property DenBody() As Double Implements IUnitOp.DenBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property VelBody() As Double Implements IUnitOp.VelBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property SonicBody() As Double Implements IUnitOp.SonicBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Private Property IUnitOp_AnalysisDir() As Short Implements IUnitOp.AnalysisDir
        Get
            IUnitOp_AnalysisDir = AnalysisDir

        End Get
        Set(ByVal Value As Short)

            AnalysisDir = Value

        End Set
    End Property

    Public Property CannotTear() As Short Implements IUnitOp.CannotTear
        Get

        End Get
        Set(ByVal Value As Short)

        End Set
    End Property

    Public ReadOnly Property Key() As String
        Get
            Key = lclKey
        End Get
    End Property
    Private ReadOnly Property IUnitOp_Key() As String Implements IUnitOp.Key
        Get
            On Error Resume Next
            IUnitOp_Key = lclKey

        End Get
    End Property

    Private Property IUnitOp_HasPressure() As Boolean Implements IUnitOp.HasPressure
        Get
            On Error Resume Next
            IUnitOp_HasPressure = HasPressure


        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next

            HasPressure = Value


        End Set
    End Property

    Private Property IUnitOp_Seq() As Integer Implements IUnitOp.Seq
        Get
            On Error Resume Next
            IUnitOp_Seq = Seq

        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next

            Seq = Value

        End Set
    End Property

    Public Property TempConName(ByVal Index As Integer) As String
        Get
            TempConName = lclConnections(Index).TempName
        End Get
        Set(ByVal Value As String)
            lclConnections(Index).TempName = Value
        End Set
    End Property

    Private Property IUnitOp_TempConName(ByVal Index As Integer) As String Implements IUnitOp.TempConName
        Get
            IUnitOp_TempConName = lclConnections(Index).TempName

        End Get
        Set(ByVal Value As String)

            lclConnections(Index).TempName = Value

        End Set
    End Property

    ''' <summary>
    ''' Always Nothing for a bleed; the results it reads and writes are kept in the connected pipes'
    ''' SegRes objects.
    ''' </summary>
    Public Property SegRes() As clsSegRes Implements IUnitOp.SegRes
        Get

        End Get
        Set(ByVal Value As clsSegRes)

        End Set
    End Property

    Private Property IUnitOp_SeqNode() As Integer Implements IUnitOp.SeqNode
        Get
            On Error Resume Next
            IUnitOp_SeqNode = SeqNode

        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next

            SeqNode = Value

        End Set
    End Property

    Public Property VleMethod() As Integer Implements IUnitOp.VleMethod
        Get
            ' Always -1, whatever value is set.
            Return -1
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property FlowPath() As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath
        Get

        End Get
        Set(ByVal Value As Dictionary(Of String, IUnitOp))

        End Set
    End Property


    Public Property SourceData() As clsSourceData Implements IUnitOp.SourceData
        Get

        End Get
        Set(ByVal Value As clsSourceData)

        End Set
    End Property

    Public Property UseClass() As Short Implements IUnitOp.UseClass
        Get

        End Get
        Set(ByVal Value As Short)

        End Set
    End Property

    ''' <summary>
    ''' The pipe geometry and valve members from here through ValveType are empty stubs of the same
    ''' kind.
    ''' </summary>
    Public Property Elevation() As Double Implements IUnitOp.Elevation
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property Internal() As Double Implements IUnitOp.Internal
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property Thickness() As Double Implements IUnitOp.Thickness
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property Kmultiply() As Double Implements IUnitOp.Kmultiply
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property Koffset() As Double Implements IUnitOp.Koffset
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property
    'UPGRADE_WARNING: Property Length may require it's return value to be used.
    Public Property Length() As Double Implements IUnitOp.Length
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property Roughness() As Double Implements IUnitOp.Roughness
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property Material() As Short Implements IUnitOp.Material
        Get

        End Get
        Set(ByVal Value As Short)

        End Set
    End Property

    Public Property Nominal() As String Implements IUnitOp.Nominal
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public Property Schedule() As String Implements IUnitOp.Schedule
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public Property Diameter() As Double Implements IUnitOp.Diameter
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property ValveArea() As Double Implements IUnitOp.ValveArea
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property ValveCount() As Short Implements IUnitOp.ValveCount
        Get

        End Get
        Set(ByVal Value As Short)

        End Set
    End Property

    Public Property Orifice() As String Implements IUnitOp.Orifice
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public Property MechPres() As Double Implements IUnitOp.MechPres
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property MAWP() As Double Implements IUnitOp.MAWP
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property ValveType() As Short Implements IUnitOp.ValveType
        Get

        End Get
        Set(ByVal Value As Short)

        End Set
    End Property

    Private Property IUnitOp_SeqList() As Short Implements IUnitOp.SeqList
        Get
            IUnitOp_SeqList = SeqList

        End Get
        Set(ByVal Value As Short)

            SeqList = Value

        End Set
    End Property

    Public Property SPLDone() As Boolean Implements IUnitOp.SPLDone
        Get
            SPLDone = lclSPLDone

        End Get
        Set(ByVal Value As Boolean)

            lclSPLDone = Value

        End Set
    End Property

    Public Property BalanceLoopDone() As Short Implements IUnitOp.BalanceLoopDone
        Get
            ' Converting Boolean to Short gives -1 for True and 0 for False, and writing any
            ' non-zero value sets BlDone to True.
            BalanceLoopDone = BlDone

        End Get
        Set(ByVal Value As Short)
            BlDone = Value
        End Set
    End Property

    Private Property IUnitOp_CanSize() As Boolean Implements IUnitOp.CanSize
        Get
            IUnitOp_CanSize = CanSize

        End Get
        Set(ByVal Value As Boolean)

            CanSize = Value

        End Set
    End Property

    Public Function ItemType() As Integer
        'Return the type of solver item type
        Return 9
    End Function

    ''' <summary>
    ''' Returns False at the first connected pipe whose PresProp at the shared end is -32767; an
    ''' empty slot counts as known, so a bleed with no pipes reports True.
    ''' </summary>
    Public Function AllPresKnown() As Boolean
        Dim Pi As clsPipe
        Dim c As Integer
        On Error Resume Next

        AllPresKnown = True
        For c = 0 To 1
            Pi = lclConnections(c).Con
            If Not Pi Is Nothing Then
                If Pi.SegRes.PresProp(lclConnections(c).Idx) = -32767 Then
                    AllPresKnown = False
                    Exit For
                End If
            End If


        Next c

    End Function


    ''' <summary>
    ''' Fills in a missing trial flow: when exactly one of the two pipe ends has a TestFlow, it is
    ''' copied to the other end, negated when both pipes meet the bleed at the same end index.
    ''' Returns 1 after copying, and 0 when a pipe is missing or when both or neither value is
    ''' known.
    ''' </summary>
    Public Function TestBalanceLoop() As Short
        Dim T1 As Double
        Dim Ti, Bn As Integer
        Dim Pi(1) As clsPipe
        Dim BrIn(1) As Integer
        Dim Sr(1) As clsSegRes
        On Error Resume Next

        ' For a missing pipe, reading .SegRes fails and Resume Next leaves that Sr entry Nothing;
        ' the check below then catches it.
        For Ti = 0 To 1
            Pi(Ti) = ConObject(Ti)
            BrIn(Ti) = ConIndex(Ti)
            Sr(Ti) = Pi(Ti).SegRes
        Next Ti

        TestBalanceLoop = False

        If Sr(0) Is Nothing Or Sr(1) Is Nothing Then
            Exit Function
        End If

        If Sr(0).TestFlow(BrIn(0)) = -32767 And Sr(1).TestFlow(BrIn(1)) = -32767 Then
            Exit Function
        End If

        If Sr(0).TestFlow(BrIn(0)) <> -32767 And Sr(1).TestFlow(BrIn(1)) <> -32767 Then
            Exit Function
        End If

        ' Bn is the end still unknown. For example, BrIn = (1, 0) with end 0 holding 5 and end 1
        ' unset gives Bn = 1 and T1 = 1, so end 1 becomes 5; BrIn = (1, 1) gives -5, the same sign
        ' rule as mult in SetEquationCoefficients.
        If Sr(0).TestFlow(BrIn(0)) <> -32767 Then
            Bn = 1
        Else
            Bn = 0
        End If

        TestBalanceLoop = 1
        T1 = 1
        If BrIn(0) = BrIn(1) Then
            T1 = -1
        End If


        Sr(Bn).TestFlow(BrIn(Bn)) = T1 * Sr(1 - Bn).TestFlow(BrIn(1 - Bn))
    End Function
    Public Sub ConClear(ByRef [ObjectName] As String)
        modIface.ConClear([ObjectName], ConCount, lclConnections)
    End Sub

    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    Public Sub ConKill(ByRef Name As String)
        modIface.ConKill(Name, ConCount, lclConnections)

    End Sub

    Public Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)

        If obj Is Nothing Then
            lclConnections(idx).Con = Nothing
        Else
            lclConnections(idx).Con = obj
        End If

    End Sub

    ''' <summary>
    ''' Copies the offtake settings, PresDrop, both connection objects and end indexes, the name,
    ''' Ignored and Location from another bleed; the connected pipes are shared rather than
    ''' duplicated, and every other field keeps its current value.
    ''' </summary>
    Public Sub Copy(ByRef From As clsBleed)
        Dim M0 As Integer
        With From
            Me.FlowMultiplier = .FlowMultiplier
            Me.FlowOffset = .FlowOffset
            Me.FlowMaximum = .FlowMaximum
            Me.FlowMinimum = .FlowMinimum
            Me.PresDrop = .PresDrop

            For M0 = 0 To ConCount - 1
                Me.ConObject(M0) = .ConObject(M0)
                Me.ConIndex(M0) = .ConIndex(M0)
            Next
            ' Assigning itemName also sets lclKey from the copied name.
            Me.itemName = .itemName
            Me.Ignored = .Ignored
            Me.Location = .Location

        End With

    End Sub

    Public Sub Destroy()
        DestroyObject(Me)
    End Sub


    ''' <summary>
    ''' Writes pressure, density, velocity and SpeedOfSound on the pipe end opposite BalEnd. It
    ''' starts from the BalEnd side's pressure plus PresDrop and runs that through
    ''' InletPressureChokeOnly with the solver's choke check. Returns False only when the BalEnd
    ''' side's pressure is still -32767.
    ''' </summary>
    Public Function Pressure() As Boolean
        '* Calculate and set the pressure of this item
        On Error Resume Next

        Dim Pt As Double
        Dim Pu As Double
        Dim phu, phd As clsPhase
        Dim Denu, Psat As Double
        Dim Pipeu As clsPipe
        Dim Ui As Integer
        Dim Pipeg As clsPipe
        Dim Di As Integer
        Dim Ar As Double
        Dim Sru As clsSegRes
        Dim Srg As clsSegRes
        Dim Du, Dg, Sg, Tu, Tg, A2, Flow As Double
        Dim StatusString As String
        Dim Cstatus As Short

        StatusString = "P : " & ViewName
        StatusUpdate(Cstatus, StatusString)
        ' Clears any choke flag recorded for this item before the pressure is worked out again.
        Solver.GetChokeStatusTracker.SetChoke(ViewName, False)


        ' The u names are for the side opposite BalEnd, which receives the result; the g names are
        ' for the BalEnd side, which supplies the known pressure Pt.
        Pipeu = Me.ConObject(1 - Me.BalEnd)
        Ui = Me.ConIndex(1 - Me.BalEnd)
        Pipeg = Me.ConObject(Me.BalEnd)
        Di = Me.ConIndex(Me.BalEnd)

        Sru = Pipeu.SegRes
        Srg = Pipeg.SegRes
        Du = Pipeu.Internal
        Dg = Pipeg.Internal
        Sg = Math.Abs(Sru.MassFlow)
        A2 = Math.Abs(Srg.MassFlow)
        Pu = Sru.Pres(Ui)
        Pt = Srg.Pres(Di)
        Sg = Sru.SpeedOfSound(Ui)
        A2 = Srg.SpeedOfSound(Di)
        Tu = Sru.Temp(Ui)
        Tg = Srg.Temp(Di)
        phu = Sru.Phase(Ui, 0)
        phd = Srg.Phase(Di, 0)

        ' Rated flow replaces the upstream pipe's actual mass flow only when the solver's
        ' RatedFlowNodes is 1 and FlowFromTailPipe accepts this pipe; the chosen Flow feeds
        ' InletPressureChokeOnly and VelocityUsed.
        If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, Pipeu) Then
            Flow = Sru.RatedFlow
        Else
            Flow = Sru.MassFlow
        End If

        Pressure = True

        If Pt = -32767 Then

            Pressure = False
        Else
            ' For example, Pt = 5.0 and PresDrop = 0.3 give a starting Pu of 5.3; with PresDrop at
            ' -32767, Pu keeps the value read from the upstream pipe above.
            If PresDrop <> -32767 Then
                Pu = Pt + PresDrop

            End If

            With Sru
                ' The Denu and Sg values present after InletPressureChokeOnly returns are the ones
                ' stored on the upstream end below, together with its returned pressure.
                StatusString = ViewName
                'UPGRADE_WARNING: Couldn't resolve default property of object Pipeu.VleMethod. Click for more: 'ms.help?keyword=6A50421D-15FE-4896-8A1B-2EC21E9037B2'
                Pu = InletPressureChokeOnly(StatusString, Pipeu.ViewName, Du, Flow, phu, Tu, modIface.VleMethod(Pipeu), Pu, Solver.CheckChoke, Ar, Sg, Denu)
                Pt = Pipeu.Internal

                ' Psat holds the area returned by Area for the upstream pipe's Internal value.
                ' With velocity = mass flow / (area * 3600 * density), a flow of 3600 through area
                ' 0.01 at density 10 gives 3600 / 360 = 10.
                Psat = Area(Pt)
                .Phase(Ui, 0).density = Denu
                .Velocity(Ui) = Math.Abs(.MassFlow) / (Psat * 3600.0# * Denu)
                ' VelocityUsed is based on Flow, which may be the rated flow, while Velocity
                ' always uses the pipe's actual mass flow.
                .VelocityUsed(Ui) = Math.Abs(Flow) / (Psat * 3600.0# * Denu)
                .SpeedOfSound(Ui) = Sg
                .Pres(Ui) = Pu
            End With

        End If


    End Function

    ''' <summary>
    ''' Delegates to modIface.MultiTestBalance with BalEnd and 0; an error leaves the result False.
    ''' </summary>
    Public Function TestBalanceConvergant() As Boolean
        Dim odx(1) As Integer, bdx(1) As Integer

        On Error Resume Next

        TestBalanceConvergant = modIface.MultiTestBalance(Me, BalEnd, 0)

    End Function


    ''' <summary>
    ''' Copies a pressure across the bleed: if end 0's PresProp is -32767 it takes end 1's value,
    ''' otherwise end 1 takes end 0's value. For example, end 0 unset and end 1 at 2.5 leave both at
    ''' 2.5. Pipes are looked up by key in modGlobal.Pipes, and with no error handler both slots
    ''' must hold connected pipes.
    ''' </summary>
    Public Sub TestPressure()
        Dim a As Integer
        With lclConnections(0)
            If modGlobal.Pipes.OnKey(.Con.Key).SegRes.PresProp(.Idx) = -32767 Then
                a = 0
            Else
                a = 1

            End If
            modGlobal.Pipes.OnKey(lclConnections(a).Con.Key).SegRes.PresProp(lclConnections(a).Idx) = modGlobal.Pipes.OnKey(lclConnections(1 - a).Con.Key).SegRes.PresProp(lclConnections(1 - a).Idx)
        End With
    End Sub

    ''' <summary>
    ''' Adds this bleed to the analysis order when one of its pipes has been analysed and another
    ''' has not, then asks both pipes to continue from here; empty slots are skipped.
    ''' </summary>
    Public Sub AddToAnalysis(ByRef AllowTee As Boolean)
        Dim Ci As Integer
        Dim Cp As Integer
        Dim Cu As Integer
        Dim Pi As clsPipe

        On Error Resume Next

        ' Analysed is set before the recursion below, so when the pipes call back into this bleed
        ' they return here at once.
        If Analysed Then Exit Sub


        'Get number of end pipes analysed
        Cp = 0
        Cu = 0

        For Ci = 0 To ConCount - 1
            Pi = lclConnections(Ci).Con
            If Not Pi Is Nothing Then
                If Pi.Analysed Then Cp = Cp + 1
                If Not Pi.Analysed Then Cu = Cu + 1
            End If
        Next Ci


        ' For example, an analysed upstream pipe and an unanalysed downstream pipe give Cp = 1 and
        ' Cu = 1, so the bleed joins Solver.AllSeq and leaves posnodes; with both or neither
        ' analysed nothing changes.
        If Cp > 0 And Cu > 0 Then
            Analysed = True
            Solver.AllSeq.Add(Me)
            Solver.posnodes.Remove(itemName)

            For Ci = 0 To 1
                Pi = lclConnections(Ci).Con
                If Not Pi Is Nothing Then
                    Call Pi.AddToAnalysis(AllowTee)
                End If
            Next Ci
        End If

    End Sub
    'UPGRADE_WARNING: Implements method IUnitOp.AddToAnalysis may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_AddToAnalysis(ByRef AllowTee As Boolean) Implements IUnitOp.AddToAnalysis
        ' The clsUnitOp_ members from here on forward each IUnitOp call to the public method of
        ' the same name.
        Me.AddToAnalysis(AllowTee)
    End Sub
    'UPGRADE_WARNING: Implements method IUnitOp.AllPresKnown may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Function clsUnitOp_AllPresKnown() As Boolean Implements IUnitOp.AllPresKnown
        Return Me.AllPresKnown()
    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.ConClear may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_ConClear(ByRef [ObjectName] As String) Implements IUnitOp.ConClear
        Me.ConClear([ObjectName])
    End Sub
    'UPGRADE_WARNING: Implements method IUnitOp.ConKill may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_ConKill(ByRef Name As String) Implements IUnitOp.ConKill
        Me.ConKill(Name)
    End Sub
    'UPGRADE_WARNING: Implements method IUnitOp.ConSet may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer) Implements IUnitOp.ConSet
        Me.ConSet(Index, Item, ItemIndex)
    End Sub
    'UPGRADE_WARNING: Implements method IUnitOp.ConSetObject may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp) Implements IUnitOp.ConSetObject
        Me.ConSetObject(idx, obj)
    End Sub
    'UPGRADE_WARNING: Implements method IUnitOp.Destroy may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_Destroy() Implements IUnitOp.Destroy
        Me.Destroy()
    End Sub

    ''' <summary>
    ''' Always returns -32767, whatever pipe indexes are passed.
    ''' </summary>
    Private Function IUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
        Return -32767
    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.ItemType may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        Return Me.ItemType()
    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.Pressure may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        Return Me.Pressure()
    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.TearStatus may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
        Return False
    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.TestBalanceConvergant may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Function clsUnitOp_TestBalanceConvergant() As Boolean Implements IUnitOp.TestBalanceConvergant
        Return Me.TestBalanceConvergant()
    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.TestBalanceLoop may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Function clsUnitOp_TestBalanceLoop() As Short Implements IUnitOp.TestBalanceLoop
        Return Me.TestBalanceLoop()
    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.TestPressure may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_TestPressure() Implements IUnitOp.TestPressure
        Me.TestPressure()
    End Sub

    ''' <summary>
    ''' Ignored is stored as a Short, so the constructor's False reads as 0.
    ''' </summary>
    Public Function clsUnitOp_Ignored() As Short Implements IUnitOp.Ignored
        Return Ignored
    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.Balance may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    ''' <summary>
    ''' Sequential balance. With LoopSys the inlet is the end whose flow runs into the bleed
    ''' (end 1 with flow >= 0, end 0 with flow <= 0) and whose composition is set; otherwise the
    ''' outlet is BalEnd. The outlet carries the inlet flow less the offtake, FlowMultiplier times
    ''' the inlet mass flow plus FlowOffset, held within FlowMinimum and FlowMaximum when they are
    ''' set and within the inlet flow. In looped networks the flow passes through unchanged, as the
    ''' flow equations assume. Returns 1 once the outlet end is written and 0 while the inlet is
    ''' unknown.
    ''' </summary>
    Public Function Balance(ByRef LoopSys As Boolean) As Short
        On Error GoTo L0
        Dim iIn As Integer
        Dim sr As clsSegRes
        Dim PassThrough As Boolean
        Dim MassIn, Offtake, Ratio As Double

        Balance = 0
        ' BalanceInlet returns -1 when no inlet slot can be chosen, and the result then stays 0.
        iIn = BalanceInlet(lclConnections, BalEnd, LoopSys)
        If iIn = -1 Then Exit Function
        If lclConnections(iIn).Con Is Nothing Then Exit Function
        sr = lclConnections(iIn).Con.SegRes
        ' The inlet's molar flow and the first entry of its composition must both be known;
        ' otherwise nothing is passed on.
        If sr.MolarFlow = -32767 Or sr.Phase(lclConnections(iIn).Idx, 0).Composition(1) = -32767 Then Exit Function

        ' Only the pressure drop of a bleed is supported in looped networks solved by the
        ' simultaneous methods (see RateIndexedScenario); these are the ones with tear nodes.
        PassThrough = LoopSys
        If Solver.LoopWithSeparators And Not Solver.TearNodes Is Nothing Then
            If Solver.TearNodes.Count > 0 Then PassThrough = True
        End If

        Ratio = 1.0#
        If Not PassThrough Then
            ' Inlet mass is the molar flow times Composition.MolWt of the inlet phase, taken as a
            ' magnitude so that reversed flow still gives a positive value.
            MassIn = Math.Abs(sr.MolarFlow * sr.Phase(lclConnections(iIn).Idx, 0).Composition.MolWt)
            ' For example, MassIn 100, FlowMultiplier 0.1 and FlowOffset 2 give an offtake of 12;
            ' a FlowMaximum of 10 cuts it to 10, so Ratio = 0.9. The two clamps that follow keep
            ' the offtake between 0 and MassIn, so Ratio stays between 0 and 1.
            Offtake = FlowMultiplier * MassIn + FlowOffset
            If FlowMinimum <> -32767 And Offtake < FlowMinimum Then Offtake = FlowMinimum
            If FlowMaximum <> -32767 And Offtake > FlowMaximum Then Offtake = FlowMaximum
            If Offtake < 0 Then Offtake = 0
            If Offtake > MassIn Then Offtake = MassIn
            ' With zero inlet flow Ratio stays 1, which avoids dividing by zero.
            If MassIn > 0 Then Ratio = (MassIn - Offtake) / MassIn
        End If

        StatusUpdate(0, "B : " & ViewName)
        ' PassStream receives the inlet slot and Ratio; only its True result sets the return value
        ' to 1, and the status text is cleared afterwards either way.
        If modIface.PassStream(lclConnections, iIn, Ratio, ViewName) Then Balance = 1
        StatusUpdate(0, "")
        Exit Function
L0:
        ' A runtime error anywhere in the method lands here and reports 0.
        Balance = 0
    End Function

    ''' <summary>
    ''' Loop-mode balance for NewLoopBalance. The bleed is ready when its inlet pipe (flow into
    ''' the bleed) has balanced and its outlet pipe (trial flow out of it) has not. The stream is
    ''' then carried across as in Balance, and the outlet's TestFlow takes the new molar flow.
    ''' Returns True once per reset of BalanceLoopDone; Mode does not matter for two ends.
    ''' </summary>
    Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop
        On Error GoTo L0
        Dim iIn As Integer

        BalanceLoop = False
        If BlDone Then Exit Function

        iIn = BalanceLoopInlet(lclConnections)
        If iIn = -1 Then Exit Function

        StatusUpdate(0, "B : " & ViewName)
        ' A ratio of 1.0 means no offtake is taken in loop mode.
        If Not modIface.PassStream(lclConnections, iIn, 1.0#, ViewName) Then Exit Function
        ' Both TestFlow entries of the outlet pipe take its new MolarFlow, so later checks read
        ' the same trial flow at either end.
        With lclConnections(1 - iIn).Con.SegRes
            .TestFlow(0) = .MolarFlow
            .TestFlow(1) = .MolarFlow
        End With

        ' BlDone is set last, so a failed pass jumps to L0 with BlDone still False and can run
        ' again on the next call.
        BlDone = True
        BalanceLoop = True
        Exit Function
L0:
        BalanceLoop = False
    End Function

    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        Return Me.Balance(LoopFlag)
    End Function

    ''' <summary>
    ''' Carries the SPL value from the upstream end to the downstream end, less CustomAIVAttenuation
    ''' when that is set. Returns False when either pipe's mass flow or the upstream SPL is -32767;
    ''' both slots must hold pipes.
    ''' </summary>
    Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL
        Dim Sr(1) As clsSegRes
        Dim di, ui As Integer
        Dim upd As Integer
        Dim v As Integer
        For v = 0 To 1
            Sr(v) = Me.ConObject(v).SegRes

        Next v

        If Sr(0).MassFlow = -32767 Or Sr(1).MassFlow = -32767 Then Return False
        ' A positive mass flow in slot 0's pipe makes slot 0 upstream, and zero or negative flow
        ' picks slot 1. For example, mass flows 4 and 4 give upd = 0, so the value goes from slot
        ' 0's end to slot 1's end.
        upd = If(Sr(0).MassFlow > 0.0#, 0, 1)

        ui = Me.ConIndex(upd)

        di = Me.ConIndex(1 - upd)

        If Sr(upd).SPL(ui) <> -32767 Then

            ' -255 is passed on unchanged, and the attenuation is not applied.
            If Sr(upd).SPL(ui) = -255.0# Then
                Sr(1 - upd).SPL(di) = -255.0#
                Return True

            End If

            Sr(1 - upd).SPL(di) = Sr(upd).SPL(ui)
            ' For example, an upstream SPL of 100 with CustomAIVAttenuation 5 writes 95
            ' downstream.
            If CustomAIVAttenuation <> -32767 Then Sr(1 - upd).SPL(di) = Sr(1 - upd).SPL(di) - CustomAIVAttenuation
            CalculateSPL = True


        Else

            Return False


        End If

    End Function
    'UPGRADE_WARNING: Implements method IUnitOp.SetEquationCoefficients may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetEquationCoefficients

        On Error Resume Next


        Me.SetEquationCoefficients(NZ, a, b)
    End Sub

    ''' <summary>
    ''' Adds row Seq to the sparse system a and b: x0 + mult * x1 = 0, where x0 and x1 are the
    ''' variables numbered by the two pipes' Seq. When both pipes meet the bleed at the same end
    ''' index, mult is 1 and the row gives x0 = -x1; otherwise mult is -1 and it gives x0 = x1. NZ
    ''' counts the entries and advances by two.
    ''' </summary>
    Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
        Dim mult As Double
        On Error GoTo errout


        With Me

            If lclConnections(0).Idx = lclConnections(1).Idx Then
                mult = 1.0#
            Else
                mult = -1.0#
            End If
            a(NZ).equation = Seq
            a(NZ).Variable = lclConnections(0).Con.Seq
            a(NZ).Value = 1.0#
            NZ = NZ + 1

            a(NZ).equation = Seq
            a(NZ).Variable = lclConnections(1).Con.Seq
            a(NZ).Value = mult
            NZ = NZ + 1
            b(Seq) = 0.0#

        End With

        Exit Sub

errout:
        ' After an error, execution continues at the statement following the one that failed, so
        ' the remaining entries are still attempted.
        Resume Next


    End Sub

    ''' <summary>
    ''' Adds row ne, weighting each pipe's SeqNode variable by the magnitude of that pipe's
    ''' TestFlow(0): |f0| * y0 - |f1| * y1 = 0. For example, trial flows 10 and -8 give 10 * y0 - 8
    ''' * y1 = 0. ne advances by one and NZ by two.
    ''' </summary>
    Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
        Dim Pi As clsPipe

        On Error GoTo errout


        With Me
            Pi = lclConnections(0).Con
            a(NZ).equation = ne
            a(NZ).Variable = Pi.SeqNode
            a(NZ).Value = Math.Abs(Pi.SegRes.TestFlow(0))
            NZ = NZ + 1

            Pi = lclConnections(1).Con

            a(NZ).equation = ne
            a(NZ).Variable = Pi.SeqNode
            a(NZ).Value = -Math.Abs(Pi.SegRes.TestFlow(0))
            NZ = NZ + 1

            b(ne) = 0.0#
            ne = ne + 1

        End With

        Exit Sub

errout:
        ' As in SetEquationCoefficients, a failed step resumes at the following statement.
        Resume Next

    End Sub
    'UPGRADE_WARNING: Implements method IUnitOp.SetMwEquationCoefficients may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next

        Me.SetMwEquationCoefficients(ne, NZ, a, b)

    End Sub
    'UPGRADE_WARNING: Implements method IUnitOp.SetPartialEquationCoefficients may require marshalling attributes to be passed as an argument in this Sub signature. Click for more: 'ms.help?keyword=6BA9B8D2-2A32-4B6E-8D36-44949974A5B4'
    Public Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetPartialEquationCoefficients
        Dim mult As Double
        On Error GoTo errout


        With Me
            ' When both pipes already have a TestFlow(0), no row is added and ne and NZ stay
            ' unchanged. Otherwise this writes the same x0 + mult * x1 = 0 row as
            ' SetEquationCoefficients, but over the pipes' SeqNode variables and at row ne, which
            ' then advances by one.
            If lclConnections(0).Con.SegRes.TestFlow(0) <> -32767 And lclConnections(1).Con.SegRes.TestFlow(0) <> -32767 Then Return
            If lclConnections(0).Idx = lclConnections(1).Idx Then
                mult = 1.0#
            Else
                mult = -1.0#
            End If
            a(NZ).equation = ne
            a(NZ).Variable = lclConnections(0).Con.SeqNode
            a(NZ).Value = 1.0#
            NZ = NZ + 1

            a(NZ).equation = ne
            a(NZ).Variable = lclConnections(1).Con.SeqNode
            a(NZ).Value = mult
            NZ = NZ + 1
            b(ne) = 0.0#
            ne = ne + 1
        End With

        Exit Sub

errout:
        Resume Next

    End Sub

    ''' <summary>
    ''' Hands this bleed to modIface.PropagatePressureFlag.
    ''' </summary>
    Public Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        modIface.PropagatePressureFlag(Me)
    End Sub
End Class
