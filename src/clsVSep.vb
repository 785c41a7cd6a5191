' Models a two-ended vertical separator node for the network solver, exposed through IUnitOp,
' whose two connection slots each hold a pipe and the end index of that pipe joined to the drum.
' The solver first pulls the node into its sequence with AddToAnalysis. Balance or BalanceLoop
' then picks the inlet slot and calls SeparateStream, which flashes the incoming stream at the
' body pressure and writes only the vapour onto the other pipe. Pressure works from the pipe at
' slot BalEnd back through the drum body to the pipe at the other slot, and it stores the body
' pressure, velocity, sound speed and density in public fields that SeparateStream later reads.
' The SetEquationCoefficients family adds the flow-balance rows for the linear solve, and -32767
' marks any value, index or flow as unset throughout.
Option Strict Off
Option Explicit On

Partial Public Class clsVSep
    Implements IUnitOp
    Private Const Ver As Integer = 5
    Private lclVersion As Integer
    ''' <summary>
    ''' Upper-case copy of the item name, kept in step by both itemName setters and returned by Key
    ''' and _Key.
    ''' </summary>
    Private lclKey As String
    ' ****************************************************************************
    Public ChokeMethod As Integer
    ''' <summary>
    ''' Sized by New to indices 0 and 1; ConName calls slot 0 "Inlet" and slot 1 "Outlet". Idx is
    ''' the end of the connected pipe that meets the drum, and Idx = -32767 means the slot is free,
    ''' which ConUsed, ConFull and ConFirstFree all test.
    ''' </summary>
    Private lclConnections() As tObjConn
    ' ****************************************************************************
    Public Diameter As Double
    Public Ignored As Short
    Private lclItemName As String
    Private lclLocation As String
    ''' <summary>
    ''' In Pressure, 1 and 2 select the size-change or ideal routes, with LoopFlag True only for 1.
    ''' Any other value takes the choke-only route. The default is 1.
    ''' </summary>
    Public LossMethod As Short
    ''' <summary>
    ''' VelBody, DenBody, PresBody, SonicBody and TempBody describe the drum body. Pressure writes
    ''' them, and SeparateStream reads PresBody, TempBody and VelBody, so Pressure results feed the
    ''' next balance.
    ''' </summary>
    Public VelBody As Double
    Public DenBody As Double
    Public PresBody As Double
    Public SonicBody As Double
    Public TempBody As Double
    ''' <summary>
    ''' DesignDiameter, Ddrop and Vsettling are set to -32767 at start and carried over by Copy.
    ''' </summary>
    Public DesignDiameter As Double
    Public Ddrop As Double
    Public Vsettling As Double
    ''' <summary>
    ''' TwoPhase, Incomp, IncompTran and Isothermal are passed on to the pressure routines. Incomp =
    ''' 4 alone switches Pressure to InletPressureIdeal.
    ''' </summary>
    Public TwoPhase As Short
    Public Incomp As Short
    Public IncompTran As Double
    Public Isothermal As Short
    ''' <summary>
    ''' Outlet composition written by SeparateStream when a successful flash finds no vapour. It is
    ''' filled by CreateNoFlowVapour.
    ''' </summary>
    Public NoVapourComposition As clsComposition 'Group of Properties representing Composition

    ''' <summary>
    ''' Slot index treated as the destination in Pressure and as the default outlet in Balance; the
    ''' source is 1 - BalEnd. It starts at -32767, so it must be set to 0 or 1 before either runs.
    ''' </summary>
    Public BalEnd As Integer
    Public Seq As Integer
    Public SeqNode As Integer
    Public CanCalc As Boolean 'True if can calculate flows around this node
    Public CanSize As Boolean
    Public Analysed As Boolean
    Public TestDone As Boolean
    Public AnalysisDir As Short
    Public HasPressure As Boolean
    Public SeqList As Short
    ''' <summary>
    ''' Set by BalanceLoop after it has passed the vapour on, so later calls return at once until
    ''' the solver clears it through BalanceLoopDone.
    ''' </summary>
    Private BlDone As Boolean
    ''' <summary>
    ''' Set on every SeparateStream pass. It is False only when the flash worked and gave no vapour.
    ''' </summary>
    Public VapourInOutlet As Boolean
    Private lclSPLDone As Boolean
    ''' <summary>
    ''' Companion object that points back here through VsepRef. Dispose clears both references.
    ''' </summary>
    Public Vsep As IVerticalSeparator

    ''' <summary>
    ''' Sets the default values unless gblClassInitialiseNoData is True. The flag is reset at the
    ''' end, so it suppresses the defaults for one construction only.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        lclVersion = 5
        'UPGRADE_NOTE: Object Vsep may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Vsep = New IVerticalSeparator
        Vsep.VsepRef = Me

        ' Must exist before CreateNoFlowVapour runs below.
        NoVapourComposition = New clsComposition 'Group of Properties representing Composition

        If gblClassInitialiseNoData = False Then
            Dim i As Integer
            ' Both slots start free. This relies on New having sized lclConnections first.
            For i = 0 To ConCount() - 1
                lclConnections(i).Idx = -32767
            Next i
            ' Assigned through the itemName property so that lclKey is also reset.
            itemName = ""
            lclLocation = vbNullString
            Ignored = 0
            Diameter = 2000

            ChokeMethod = 0
            Ignored = 0
            LossMethod = 1
            ' These results stay at the unset marker until a calculation writes them.
            DesignDiameter = -32767.0#
            Ddrop = -32767.0#
            Vsettling = -32767.0#
            BalEnd = -32767
            PresBody = -32767.0#
            TempBody = -32767.0#
            VelBody = -32767.0#
            DenBody = -32767.0#
            TwoPhase = 1
            Incomp = 1
            IncompTran = 10.0#
            Isothermal = 0

            ' Sets the molar, pure-first-component composition used by SeparateStream when no
            ' vapour leaves.
            CreateNoFlowVapour()
        End If
        gblClassInitialiseNoData = False
    End Sub
    ''' <summary>
    ''' The composition used when no vapour leaves the drum: molar, all of the first component.
    ''' </summary>
    Private Sub CreateNoFlowVapour()
        Dim i As Integer
        NoVapourComposition.Basis = 0
        ' Components are numbered from 1. The first gets 1.0 and all the others 0.0, so with three
        ' components the result is 1, 0, 0.
        For i = 1 To NoVapourComposition.ComponentCount
            NoVapourComposition(i) = IIf(i = 1, 1.0#, 0.0#)
        Next i
    End Sub
    ''' <summary>
    ''' The array must be sized before Class_Initialize_Renamed, whose loop writes both slots.
    ''' </summary>
    Public Sub New()
        ReDim Me.lclConnections(1)
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Walks the slots in order and returns False at the first connected pipe whose pressure at the
    ''' joined end is -32767. Empty slots are skipped, so a drum with no pipes reports True.
    ''' </summary>
    Public Function AllPresKnown() As Boolean
        On Error Resume Next
        Dim i As Integer
        Dim lclPipe As clsPipe
        AllPresKnown = True
        For i = 0 To ConCount() - 1
            lclPipe = lclConnections(i).Con
            If Not lclPipe Is Nothing Then
                If lclPipe.SegRes.PresProp(lclConnections(i).Idx) = -32767.0# Then
                    AllPresKnown = False
                    Exit For
                End If
            End If
        Next i
    End Function

    ''' <summary>
    ''' Frees only the first used slot whose connected object has exactly this itemName. A pipe
    ''' joined at both slots needs two calls.
    ''' </summary>
    Public Sub ConClear(ByRef ObjectName As String)
        On Error Resume Next
        Dim i As Integer
        For i = 0 To ConCount() - 1
            If lclConnections(i).Idx <> -32767 Then
                If lclConnections(i).Con.itemName = ObjectName Then
                    lclConnections(i).Idx = -32767
                    lclConnections(i).Con = Nothing
                    Exit For
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Fixed at two. Every loop over the slots and the ReDim in New depend on this count.
    ''' </summary>
    Public Function ConCount() As Integer
        On Error Resume Next
        ConCount = 2
    End Function

    ''' <summary>
    ''' True only when neither slot has Idx = -32767.
    ''' </summary>
    Public Function ConFull() As Boolean
        On Error Resume Next
        ConFull = True
        If lclConnections(0).Idx = -32767 Then
            ConFull = False
        Else
            If lclConnections(1).Idx = -32767 Then
                ConFull = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Default property. A bad Index is swallowed by On Error Resume Next, so Get then returns 0
    ''' and Set does nothing.
    ''' </summary>
    Default Public Property ConIndex(ByVal Index As Integer) As Integer
        Get
            On Error Resume Next
            ConIndex = lclConnections(Index).Idx
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            lclConnections(Index).Idx = Value
        End Set
    End Property
    ''' <summary>
    ''' Under On Error Resume Next, a bad Index makes Get return Nothing.
    ''' </summary>
    Public Property ConObject(ByVal Index As Integer) As IUnitOp
        Get
            On Error Resume Next
            ConObject = lclConnections(Index).Con
        End Get
        Set(ByVal Value As IUnitOp)
            On Error Resume Next
            lclConnections(Index).Con = Value
        End Set
    End Property
    Public ReadOnly Property ConUsed(ByVal Index As Integer) As Boolean
        Get
            On Error Resume Next
            If lclConnections(Index).Idx = -32767 Then
                ConUsed = False
            Else
                ConUsed = True
            End If
        End Get
    End Property

    Public ReadOnly Property ItemDescription() As String
        Get
            On Error Resume Next
            ItemDescription = "Vertical Separator"
        End Get
    End Property

    ''' <summary>
    ''' The setter also stores the upper-case key. _itemName repeats this logic directly rather than
    ''' calling this setter.
    ''' </summary>
    Public Property itemName As String
        Get
            On Error Resume Next
            itemName = lclItemName
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            lclItemName = Value
            lclKey = UCase(Value)
        End Set
    End Property

    Public Property Location() As String
        Get
            On Error Resume Next
            Location = lclLocation
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            lclLocation = Value
        End Set
    End Property
    ''' <summary>
    ''' Item name passed through TrimKey. It is the label used in status text, in the choke tracker
    ''' and in every calculation call.
    ''' </summary>
    Public ReadOnly Property ViewName() As String
        Get
            On Error Resume Next
            ViewName = TrimKey(lclItemName)
        End Get
    End Property
    Property _Analysed() As Boolean Implements IUnitOp.Analysed
        Get
            Return Analysed
        End Get
        Set(ByVal value As Boolean)
            Analysed = value

        End Set
    End Property
    ReadOnly Property _ConCount() As Integer Implements IUnitOp.ConCount
        Get
            Return ConCount()
        End Get
    End Property
    ''' <summary>
    ''' Unlike ConIndex, this setter has no error trap, so a bad Index raises.
    ''' </summary>
    Property _ConIndex(ByVal Index As Integer) As Integer Implements IUnitOp.ConIndex
        Get
            Return ConIndex(Index)
        End Get
        Set(ByVal value As Integer)
            lclConnections(Index).Idx = value
        End Set
    End Property
    ReadOnly Property _ConFirstFree() As Short Implements IUnitOp.ConFirstFree
        Get
            Return ConFirstFree()
        End Get
    End Property
    ReadOnly Property _ConFull() As Boolean Implements IUnitOp.ConFull
        Get
            Return ConFull()
        End Get
    End Property
    ReadOnly Property _ConName(ByVal Index As Integer) As String
        Get
            Return ConName(Index)
        End Get
    End Property
    Property _ConObject(ByVal Index As Integer) As IUnitOp Implements IUnitOp.ConObject
        Get
            Return ConObject(Index)
        End Get
        Set(ByVal value As IUnitOp)
            lclConnections(Index).Con = value
        End Set
    End Property
    ReadOnly Property _ConUsed(ByVal Index As Integer) As Boolean
        Get
            Return ConUsed(Index)
        End Get
    End Property
    ReadOnly Property _ItemDescription() As String Implements IUnitOp.ItemDescription
        Get
            Return ItemDescription
        End Get
    End Property
    Property _itemName As String Implements IUnitOp.itemName
        Get
            Return itemName
        End Get
        Set(ByVal value As String)
            lclItemName = value
            lclKey = UCase(value)
        End Set
    End Property
    Property _Location As String Implements IUnitOp.Location
        Get
            Return Location
        End Get
        Set(ByVal value As String)
            lclLocation = value
        End Set
    End Property
    ReadOnly Property _ViewName As String Implements IUnitOp.ViewName
        Get
            Return ViewName
        End Get
    End Property
    Property _TestDone As Boolean Implements IUnitOp.TestDone
        Get
            Return TestDone
        End Get
        Set(ByVal value As Boolean)
            TestDone = value
        End Set
    End Property
    Property _CanCalc As Boolean Implements IUnitOp.CanCalc
        Get
            Return CanCalc
        End Get
        Set(ByVal value As Boolean)
            CanCalc = value
        End Set
    End Property
    Property IsTear As Boolean Implements IUnitOp.IsTear
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Property DoneIter As Boolean Implements IUnitOp.DoneIter
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Property TearIndex As Integer Implements IUnitOp.TearIndex
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property
    Property _BalEnd As Integer Implements IUnitOp.BalEnd
        Get
            Return BalEnd
        End Get
        Set(ByVal value As Integer)
            BalEnd = value
        End Set
    End Property
    Property InEnd As Integer Implements IUnitOp.InEnd
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property
    Property TearEnd As Integer Implements IUnitOp.TearEnd
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property
    Property Error_Renamed As Double Implements IUnitOp.Error_Renamed
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property TearFactor As Double Implements IUnitOp.TearFactor
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property _PresBody As Double Implements IUnitOp.PresBody
        Get
            Return PresBody
        End Get
        Set(ByVal value As Double)
            PresBody = value
        End Set
    End Property
    Property _DenBody As Double Implements IUnitOp.DenBody
        Get
            Return DenBody
        End Get
        Set(ByVal value As Double)
            DenBody = value
        End Set
    End Property
    Property _VelBody As Double Implements IUnitOp.VelBody
        Get
            Return VelBody
        End Get
        Set(ByVal value As Double)
            VelBody = value
        End Set
    End Property
    Property _SonicBody As Double Implements IUnitOp.SonicBody
        Get
            Return SonicBody
        End Get
        Set(ByVal value As Double)
            SonicBody = value
        End Set
    End Property
    Property _AnalysisDir As Short Implements IUnitOp.AnalysisDir
        Get
            Return AnalysisDir
        End Get
        Set(ByVal value As Short)
            AnalysisDir = value
        End Set
    End Property
    Property CannotTear As Short Implements IUnitOp.CannotTear
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property
    ReadOnly Property Key As String
        Get
            Return lclKey
        End Get
    End Property
    ReadOnly Property _Key As String Implements IUnitOp.Key
        Get
            On Error Resume Next
            _Key = lclKey
        End Get
    End Property
    Property _HasPressure As Boolean Implements IUnitOp.HasPressure
        Get
            On Error Resume Next
            _HasPressure = HasPressure
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next
            HasPressure = Value
        End Set
    End Property
    Property _Seq As Integer Implements IUnitOp.Seq
        Get
            On Error Resume Next
            _Seq = Seq
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            Seq = Value
        End Set
    End Property
    Public Overloads Property TempConName(ByVal Index As Integer) As String
        Get
            TempConName = lclConnections(Index).TempName
        End Get
        Set(ByVal value As String)
            lclConnections(Index).TempName = value
        End Set
    End Property
    Property _TempConName(ByVal Index As Integer) As String Implements IUnitOp.TempConName
        Get
            Return TempConName(Index)
        End Get
        Set(ByVal value As String)
            TempConName(Index) = value
        End Set
    End Property
    Property SegRes As clsSegRes Implements IUnitOp.SegRes
        Get

        End Get
        Set(ByVal value As clsSegRes)

        End Set
    End Property
    Property _SeqNode As Integer Implements IUnitOp.SeqNode
        Get
            On Error Resume Next
            _SeqNode = SeqNode
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            SeqNode = Value
        End Set
    End Property
    ''' <summary>
    ''' Get always gives -1 and the setter ignores its value. Pressure and SeparateStream ask
    ''' modIface.VleMethod for each pipe instead.
    ''' </summary>
    Public Property VleMethod As Integer Implements IUnitOp.VleMethod
        Get
            Return -1
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property
    Public Property FlowPath As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath
        Get

        End Get
        Set(ByVal value As Dictionary(Of String, IUnitOp))

        End Set
    End Property
    Public Property SourceData As clsSourceData Implements IUnitOp.SourceData
        Get

        End Get
        Set(ByVal value As clsSourceData)

        End Set
    End Property
    Property UseClass As Short Implements IUnitOp.UseClass
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property
    Property Elevation As Double Implements IUnitOp.Elevation
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property Internal As Double Implements IUnitOp.Internal
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property Thickness As Double Implements IUnitOp.Thickness
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property Kmultiply As Double Implements IUnitOp.Kmultiply
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property Koffset As Double Implements IUnitOp.Koffset
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property Length As Double Implements IUnitOp.Length
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property Roughness As Double Implements IUnitOp.Roughness
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property Material As Short Implements IUnitOp.Material
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property
    Property Nominal As String Implements IUnitOp.Nominal
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property
    Property Schedule As String Implements IUnitOp.Schedule
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property
    Property _Diameter As Double Implements IUnitOp.Diameter
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property ValveArea As Double Implements IUnitOp.ValveArea
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property ValveCount As Short Implements IUnitOp.ValveCount
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property
    Property Orifice As String Implements IUnitOp.Orifice
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property
    Property MechPres As Double Implements IUnitOp.MechPres
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property MAWP As Double Implements IUnitOp.MAWP
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property
    Property ValveType As Short Implements IUnitOp.ValveType
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property
    Property _SeqList As Short Implements IUnitOp.SeqList
        Get
            Return SeqList
        End Get
        Set(ByVal value As Short)
            SeqList = value
        End Set
    End Property
    Property SPLDone As Boolean Implements IUnitOp.SPLDone 'Calculated or Tested OK
        Get
            Return lclSPLDone
        End Get
        Set(ByVal value As Boolean)
            lclSPLDone = value
        End Set
    End Property
    ''' <summary>
    ''' Maps BlDone to a Short. CShort(True) is -1, so a done node reads back -1 and an undone node
    ''' 0. Setting any nonzero value marks the node done.
    ''' </summary>
    Property BalanceLoopDone As Short Implements IUnitOp.BalanceLoopDone 'TestBalanceLoop has run on node
        Get
            BalanceLoopDone = CShort(BlDone)
        End Get
        Set(ByVal value As Short)
            BlDone = CBool(value)
        End Set
    End Property
    Property _CanSize As Boolean Implements IUnitOp.CanSize
        Get
            Return CanSize
        End Get
        Set(ByVal value As Boolean)
            CanSize = value
        End Set
    End Property
    ''' <summary>
    ''' The shared modIface routine receives this node and the slot array, and fills the slot in
    ''' place.
    ''' </summary>
    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    Public Sub ConKill(ByRef Name As String)
        On Error Resume Next
        modIface.ConKill(Name, ConCount, lclConnections)
    End Sub

    ''' <summary>
    ''' Any index other than 0, including out-of-range ones, is named "Outlet".
    ''' </summary>
    Public Function ConName(ByVal Index As Integer) As String
        On Error Resume Next
        If Index = 0 Then
            ConName = "Inlet"
        Else
            ConName = "Outlet"
        End If
    End Function

    ''' <summary>
    ''' Replaces only the connected object; the slot's Idx, and so its used/free state, stays as it
    ''' was.
    ''' </summary>
    Public Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)
        On Error Resume Next
        If obj Is Nothing Then
            lclConnections(idx).Con = Nothing
        Else
            lclConnections(idx).Con = obj
        End If
    End Sub

    ''' <summary>
    ''' Returns the lowest free slot, or -32767 when both are used. With slot 0 taken and slot 1
    ''' free, the result is 1.
    ''' </summary>
    Public Function ConFirstFree() As Short
        On Error Resume Next
        Dim i As Integer
        ConFirstFree = -32767
        For i = 0 To ConCount() - 1
            If lclConnections(i).Idx = -32767 Then
                ConFirstFree = i
                Exit For
            End If
        Next i
    End Function

    Public Function ItemType() As Integer
        On Error Resume Next
        ItemType = ObjectTypeConstants.objVsep
    End Function

    ''' <summary>
    ''' Solves pressures backwards. The body state comes from the destination pipe's end pressure,
    ''' then the source end pressure comes from the body pressure, and finally the source pipe's
    ''' density, velocities, sound speed and pressure are written. It returns False, writing
    ''' nothing, when the destination pressure is unset.
    ''' </summary>
    Public Function Pressure() As Boolean
        On Error Resume Next
        Dim Sdiameter As Double, Ddiameter As Double, CheckDiameter As Double
        Dim SourcePhase As clsPhase
        Dim DestinationPhase As clsPhase
        Dim SourcePressure As Double, DestinationPressure As Double
        Dim SourcePipe As clsPipe
        Dim SourceIdx As Integer
        Dim DestinationPipe As clsPipe
        Dim DestinationIdx As Integer
        Dim SourceVelocity As Double
        Dim SourceNode As clsSegRes
        Dim DestinationNode As clsSegRes
        Dim SourceMass As Double
        Dim SourceCalcMass As Double
        Dim DestMass As Double
        Dim DestCalcMass As Double
        Dim LoopFlag As Boolean
        Dim SourceSoS As Double, DestSoS As Double
        Dim SourceTemp As Double, DestTemp As Double
        Dim SourceDensity As Double
        Dim sStr As String
        Dim Status As Short = 0
        sStr = "P : " & ViewName
        StatusUpdate(Status, sStr)

        ' Clears this node's choke flag before recalculating, so a stale choke is not reported.
        Solver.GetChokeStatusTracker.SetChoke(ViewName, False)
        'Get Inlet and Outlet Pipe
        'UPGRADE_WARNING: Couldn't resolve default property of object ConObject(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        SourcePipe = ConObject(1 - BalEnd)
        ' With BalEnd = 1, the source is slot 0 and the destination is slot 1. With BalEnd = 0,
        ' they are swapped.
        SourceIdx = ConIndex(1 - BalEnd)
        'UPGRADE_WARNING: Couldn't resolve default property of object ConObject(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        DestinationPipe = ConObject(BalEnd)
        DestinationIdx = ConIndex(BalEnd)

        'Get Physical Properties
        SourceNode = SourcePipe.SegRes
        DestinationNode = DestinationPipe.SegRes

        Sdiameter = SourcePipe.Internal
        Ddiameter = DestinationPipe.Internal
        CheckDiameter = Diameter


        ' Absolute flows, so the flow direction does not change these magnitudes.
        SourceMass = Math.Abs(SourceNode.MassFlow)
        DestMass = Math.Abs(DestinationNode.MassFlow)
        SourcePressure = SourceNode.Pres(SourceIdx)
        DestinationPressure = DestinationNode.Pres(DestinationIdx)
        SourceSoS = SourceNode.SpeedOfSound(SourceIdx)
        DestSoS = DestinationNode.SpeedOfSound(DestinationIdx)
        SourceTemp = SourceNode.Temp(SourceIdx)
        DestTemp = DestinationNode.Temp(DestinationIdx)
        SourcePhase = SourceNode.Phase(SourceIdx, 0)
        DestinationPhase = DestinationNode.Phase(DestinationIdx, 0)

        ' Rated flows replace the actual mass flows only when the solver runs rated-flow nodes and
        ' FlowFromTailPipe holds for this drum and its source pipe.
        If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, SourcePipe) Then
            SourceCalcMass = SourceNode.RatedFlow
            DestCalcMass = DestinationNode.RatedFlow
        Else
            SourceCalcMass = SourceNode.MassFlow
            DestCalcMass = DestinationNode.MassFlow
        End If
        'SourceDensity is set equal to density at pressure and compositions of source node (previous pipe)

        'SourceVelocity = flow / area

        Pressure = True

        ''Check if Path is Clear
        If DestinationPressure = -32767.0# Then
            ' The destination pressure is the starting point of the whole backward calculation, so
            ' without it the method stops before any result is written.
            Pressure = False
            Exit Function
        End If

        'Calculate Outlet Results

        If LossMethod = 1 Or LossMethod = 2 Then
            ' LossMethod 1 passes LoopFlag True to InletPressureSizeChange and LossMethod 2 passes
            ' False; the ideal route takes no such flag.
            If LossMethod = 1 Then
                LoopFlag = True
            Else
                LoopFlag = False
            End If
            ' The body step runs first because the source step below takes PresBody as its
            ' downstream pressure. Swapping the two steps would feed it a stale body pressure.
            If Incomp = 4 Then 'Use Homogeneous Method
                'FIXED - REVERSE CALCULATION
                PresBody = InletPressureIdeal(ViewName, ViewName, DestinationPipe.ViewName, CheckDiameter, Ddiameter, DestCalcMass, DestinationPhase, TempBody, modIface.VleMethod(DestinationPipe), DestinationPressure, Solver.CheckChoke <> 0, VelBody, SonicBody, DenBody, Isothermal, -32767.0#)
            Else
                ' Drum diameter upstream and destination pipe diameter downstream. Body velocity,
                ' sound speed and density are handed over as VelBody, SonicBody and DenBody, and
                ' the previous PresBody is passed as well.
                PresBody = InletPressureSizeChange(ViewName, ViewName, DestinationPipe.ViewName, CheckDiameter, Ddiameter, 3.141592654, DestCalcMass, DestinationPhase, TempBody, modIface.VleMethod(DestinationPipe), DestinationPressure, Solver.CheckChoke <> 0, VelBody, SonicBody, DenBody, TwoPhase, Incomp, IncompTran, Isothermal, PresBody, LoopFlag, 0)
            End If
            If Incomp = 4 Then 'Use Homogeneous Method
                ' Source pipe diameter upstream and the drum downstream, with PresBody as the
                ' downstream pressure. SourceVelocity, SourceSoS and SourceDensity are handed in
                ' here and read again below.
                SourcePressure = InletPressureIdeal(ViewName, SourcePipe.ViewName, ViewName, Sdiameter, CheckDiameter, SourceCalcMass, SourcePhase, SourceTemp, modIface.VleMethod(SourcePipe), PresBody, Solver.CheckChoke <> 0, SourceVelocity, SourceSoS, SourceDensity, Isothermal, -32767.0#)
            Else
                SourcePressure = InletPressureSizeChange(ViewName, SourcePipe.ViewName, ViewName, Sdiameter, CheckDiameter, 3.141592654, SourceCalcMass, SourcePhase, SourceTemp, modIface.VleMethod(SourcePipe), PresBody, Solver.CheckChoke <> 0, SourceVelocity, SourceSoS, SourceDensity, TwoPhase, Incomp, IncompTran, Isothermal, SourcePressure, LoopFlag, 0)
            End If


        Else
            ' The choke-only route works the body from the source flow and phase at the drum
            ' diameter. The body fields then copy the velocity, sound speed and density variables
            ' that this call was given, before the same variables are reused for the source pipe.
            PresBody = InletPressureChokeOnly(ViewName, ViewName, CheckDiameter, SourceCalcMass, SourcePhase, TempBody, modIface.VleMethod(DestinationPipe), DestinationPressure, Solver.CheckChoke <> 0, SourceVelocity, SourceSoS, SourceDensity)
            VelBody = SourceVelocity
            SonicBody = SourceSoS
            DenBody = SourceDensity
            SourcePressure = InletPressureChokeOnly(ViewName, SourcePipe.ViewName, Sdiameter, SourceCalcMass, SourcePhase, SourceTemp, modIface.VleMethod(SourcePipe), PresBody, Solver.CheckChoke <> 0, SourceVelocity, SourceSoS, SourceDensity)
        End If

        Dim Acheck As Double

        ' Flow area of the source pipe, used for both velocities below.
        Acheck = Area(Sdiameter)

        SourceNode.Phase(SourceIdx, 0).Density = SourceDensity
        ' Velocity comes from the actual flow, VelocityUsed from the flow chosen above (actual or
        ' rated). For example, a mass flow of 7200, an area of 0.02 and a density of 10 give 7200
        ' / (0.02 × 3600 × 10) = 10.
        SourceNode.Velocity(SourceIdx) = Math.Abs(SourceNode.MassFlow) / (Acheck * 3600.0# * SourceDensity)
        SourceNode.VelocityUsed(SourceIdx) = Math.Abs(SourceCalcMass) / (Acheck * 3600.0# * SourceDensity)
        SourceNode.SpeedOfSound(SourceIdx) = SourceSoS
        SourceNode.Pres(SourceIdx) = SourcePressure


    End Function
    ''' <summary>
    ''' Copies the settings, results, connections and no-vapour composition from another drum. The
    ''' connected objects are shared, not duplicated. SonicBody, the sequence and analysis fields,
    ''' and Vsep are not copied.
    ''' </summary>
    Public Sub Copy(ByRef From As clsVSep)
        On Error Resume Next
        Dim i As Integer
        With From
            Diameter = .Diameter
            ChokeMethod = .ChokeMethod
            For i = 0 To 1
                lclConnections(i).Con = .ConObject(i)
                'UPGRADE_WARNING: Couldn't resolve default property of object From.ConIndex(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                lclConnections(i).Idx = .ConIndex(i)
            Next i
            ' Through the property, so that the key follows the name.
            itemName = .itemName
            Ignored = .Ignored
            LossMethod = .LossMethod
            lclLocation = .Location
            DesignDiameter = .DesignDiameter
            Ddrop = .Ddrop
            Vsettling = .Vsettling
            BalEnd = .BalEnd
            PresBody = .PresBody
            TempBody = .TempBody
            VelBody = .VelBody
            DenBody = .DenBody
            TwoPhase = .TwoPhase
            Incomp = .Incomp
            IncompTran = .IncompTran
            Isothermal = .Isothermal
            NoVapourComposition.Copy(.NoVapourComposition)


        End With
    End Sub
    Public Sub Destroy()
        On Error Resume Next
        DestroyObject(Me)
    End Sub
    Public Function TestBalanceConvergant() As Boolean
        On Error Resume Next
        ' Delegates to the shared multi-connection test, with BalEnd as the balancing end.
        TestBalanceConvergant = MultiTestBalance(Me, BalEnd, 0)
    End Function
    ''' <summary>
    ''' Copies a known pressure across the drum. If slot 0's end pressure is unset, slot 0 takes
    ''' slot 1's value; otherwise slot 1 takes slot 0's value. Pipes are looked up in the global
    ''' Pipes collection.
    ''' </summary>
    Public Sub TestPressure()
        On Error Resume Next
        Dim IdxKnown As Integer
        With lclConnections(0)
            'UPGRADE_NOTE: Object Pipes.OnKey().SegRes may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
            If Pipes.OnKey(.Con.Key).SegRes.PresProp(.Idx) = -32767.0# Then
                IdxKnown = 0
            Else
                IdxKnown = 1
            End If
        End With
        With lclConnections(IdxKnown)
            'UPGRADE_NOTE: Object Pipes.OnKey().SegRes may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
            'UPGRADE_NOTE: Object Pipes.OnKey().SegRes may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
            Pipes.OnKey(.Con.itemName).SegRes.PresProp(.Idx) = Pipes.OnKey(lclConnections(1 - IdxKnown).Con.Key).SegRes.PresProp(lclConnections(1 - IdxKnown).Idx)
        End With

    End Sub
    ''' <summary>
    ''' Fills one missing trial flow from the other. It returns 0 when either segment result is
    ''' missing, or when both or neither flow is known. Otherwise it writes the unknown side and
    ''' returns 1.
    ''' </summary>
    Public Function TestBalanceLoop() As Short
        On Error Resume Next
        Dim i As Integer
        Dim FlowSign As Double
        Dim TestedPipes(1) As clsPipe
        Dim KnownIdx As Integer
        Dim PipeIndex(1) As Integer
        Dim NodeSegment(1) As clsSegRes
        For i = 0 To 1
            TestedPipes(i) = ConObject(i)
            PipeIndex(i) = ConIndex(i)
            NodeSegment(i) = TestedPipes(i).SegRes
        Next i
        TestBalanceLoop = 0
        If NodeSegment(0) Is Nothing Or NodeSegment(1) Is Nothing Then Exit Function
        'Check Errors
        If NodeSegment(0).TestFlow(PipeIndex(0)) = -32767.0# And NodeSegment(1).TestFlow(PipeIndex(1)) = -32767.0# Then Exit Function
        ' Both known means there is nothing to fill in.
        If Not NodeSegment(0).TestFlow(PipeIndex(0)) = -32767.0# And Not NodeSegment(1).TestFlow(PipeIndex(1)) = -32767.0# Then Exit Function
        'Get Known Flow
        If Not NodeSegment(0).TestFlow(PipeIndex(0)) = -32767.0# Then
            ' Despite the name, KnownIdx here is the slot to be written: if slot 0's flow is
            ' known, slot 1 is filled from it, and the reverse also holds.
            KnownIdx = 1
        Else
            KnownIdx = 0
        End If
        'Set Unknown Flow = Known Flow
        TestBalanceLoop = 1
        FlowSign = 1.0#
        ' Two pipes joined at the same end index carry flows of opposite sign. For example, both
        ' at end 0 with a known flow of 5 gives -5 on the other.
        If PipeIndex(0) = PipeIndex(1) Then FlowSign = -1.0#
        'UPGRADE_NOTE: Object NodeSegment() may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        NodeSegment(KnownIdx).TestFlow(PipeIndex(KnownIdx)) = FlowSign * NodeSegment(1 - KnownIdx).TestFlow(PipeIndex(1 - KnownIdx))
    End Function

    ''' <summary>
    ''' Joins the analysis only when the drum sits on a boundary, with at least one connected pipe
    ''' analysed and at least one not. It then spreads the analysis to both pipes.
    ''' </summary>
    Public Sub AddToAnalysis(ByRef AllowTee As Boolean)
        On Error Resume Next
        If Analysed Then Exit Sub
        Dim AnalysedCount As Integer = 0
        Dim UnAnalysedCount As Integer = 0
        Dim i As Integer
        Dim lclPipe As clsPipe
        For i = 0 To ConCount() - 1
            lclPipe = lclConnections(i).Con
            If Not lclPipe Is Nothing Then
                If lclPipe.Analysed Then AnalysedCount = AnalysedCount + 1
                If Not lclPipe.Analysed Then UnAnalysedCount = UnAnalysedCount + 1
            End If
        Next i
        ' Both pipes analysed, or neither, leaves the drum untouched for now.
        If Not (AnalysedCount > 0 And UnAnalysedCount > 0) Then Exit Sub
        'Add to Analysis
        Analysed = True
        'UPGRADE_NOTE: Object Solver.AllSeq may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Solver.AllSeq.Add(Me)
        'UPGRADE_NOTE: Object Solver.posnodes may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Solver.posnodes.Remove((itemName))
        'Check Connections
        For i = 0 To 1
            ' Analysed is already True here, so if a pipe calls back into this drum, the early
            ' exit stops the recursion.
            lclPipe = lclConnections(i).Con
            If Not lclPipe Is Nothing Then
                lclPipe.AddToAnalysis(AllowTee)
            End If
        Next i
    End Sub
    Private Sub Class_Terminate_Renamed()
        Me.Dispose()
    End Sub
    ''' <summary>
    ''' Breaks the references to the connected pipes, the composition and the companion Vsep object.
    ''' The Vsep back-reference is cleared first so the pair no longer point at each other.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        For index As Int16 = 0 To 1
            If Not (lclConnections(index).Con Is Nothing) Then
                'UPGRADE_NOTE: Object lclConnections().Con may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                lclConnections(index).Con = Nothing
            End If
        Next

        'UPGRADE_NOTE: Object NoVapourComposition may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        NoVapourComposition = Nothing

        If Not Vsep Is Nothing Then
            Vsep.VsepRef = Nothing
            'UPGRADE_NOTE: Object Vsep may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
            Vsep = Nothing
        End If

        If Not Nodes Is Nothing Then
            'UPGRADE_NOTE: Object Nodes.VerticalSeparators may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
            If Not Nodes.VerticalSeparators Is Nothing Then
            End If
        End If
    End Sub
    Public Sub clsUnitOp_AddToAnalysis(ByRef AllowTee As Boolean) Implements IUnitOp.AddToAnalysis
        AddToAnalysis(AllowTee)
    End Sub

    Public Function clsUnitOp_AllPresKnown() As Boolean Implements IUnitOp.AllPresKnown
        clsUnitOp_AllPresKnown = AllPresKnown()
    End Function

    Public Sub clsUnitOp_ConClear(ByRef ObjectName As String) Implements IUnitOp.ConClear
        ConClear(ObjectName)
    End Sub

    Public Sub clsUnitOp_ConKill(ByRef Name As String) Implements IUnitOp.ConKill
        ConKill(Name)
    End Sub

    Public Sub clsUnitOp_ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer) Implements IUnitOp.ConSet
        ConSet(Index, Item, ItemIndex)
    End Sub

    Public Sub clsUnitOp_ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp) Implements IUnitOp.ConSetObject
        ConSetObject(idx, obj)
    End Sub

    Public Sub clsUnitOp_Destroy() Implements IUnitOp.Destroy
        [Destroy]()
    End Sub

    ''' <summary>
    ''' Always reports -32767.
    ''' </summary>
    Private Function clsUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
        clsUnitOp_FlowKnown = -32767
    End Function

    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        clsUnitOp_ItemType = ItemType()
    End Function

    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        clsUnitOp_Pressure = Pressure()
    End Function

    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
        'Tear Status FALSE
    End Function

    Public Function clsUnitOp_TestBalanceConvergant() As Boolean Implements IUnitOp.TestBalanceConvergant
        clsUnitOp_TestBalanceConvergant = TestBalanceConvergant()
    End Function

    Public Function clsUnitOp_TestBalanceLoop() As Short Implements IUnitOp.TestBalanceLoop
        clsUnitOp_TestBalanceLoop = TestBalanceLoop()
    End Function

    Public Sub clsUnitOp_TestPressure() Implements IUnitOp.TestPressure
        TestPressure()
    End Sub
    Public Function clsUnitOp_Ignored() As Short Implements IUnitOp.Ignored
        Return Ignored
    End Function
    ''' <summary>
    ''' Sequential balance. With LoopSys the inlet is the end whose flow runs into the drum
    ''' (end 1 with flow >= 0, end 0 with flow <= 0) and whose composition is set; otherwise the
    ''' outlet is BalEnd. Returns 1 once the outlet end is written and 0 while the inlet is unknown.
    ''' </summary>
    Public Function Balance(ByRef LoopSys As Boolean) As Short
        On Error GoTo L0
        Dim iIn As Integer

        Balance = 0
        ' BalanceInlet chooses the inlet slot from the flow directions, BalEnd and LoopSys, and
        ' returns -1 when none qualifies yet.
        iIn = BalanceInlet(lclConnections, BalEnd, LoopSys)
        If iIn = -1 Then Exit Function

        StatusUpdate(0, "B : " & ViewName)
        ' Counts as balanced only when SeparateStream actually wrote the outlet.
        If SeparateStream(iIn) Then Balance = 1
        ' Clears the status text set above.
        StatusUpdate(0, "")
        Exit Function
' Any error reports the drum as not balanced.
L0:
        Balance = 0
    End Function

    ''' <summary>
    ''' Loop-mode balance for NewLoopBalance. The drum is ready when its inlet pipe (flow into
    ''' the drum) has balanced and its outlet pipe (trial flow out of it) has not. The vapour is
    ''' then passed on as in Balance, and the outlet's TestFlow takes the new molar flow.
    ''' Returns True once per reset of BalanceLoopDone; Mode does not matter for two ends.
    ''' </summary>
    Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop
        On Error GoTo L0
        Dim iIn As Integer

        BalanceLoop = False
        ' A drum already passed in this loop round is skipped until BalanceLoopDone is cleared.
        If BlDone Then Exit Function

        ' -1 means the inlet has not balanced yet, or the outlet already has.
        iIn = BalanceLoopInlet(lclConnections)
        If iIn = -1 Then Exit Function

        StatusUpdate(0, "B : " & ViewName)
        If Not SeparateStream(iIn) Then Exit Function
        ' Both trial flows of the outlet pipe take the molar flow that SeparateStream has just
        ' written.
        With lclConnections(1 - iIn).Con.SegRes
            .TestFlow(0) = .MolarFlow
            .TestFlow(1) = .MolarFlow
        End With

        BlDone = True
        BalanceLoop = True
        Exit Function
L0:
        BalanceLoop = False
    End Function

    ''' <summary>
    ''' Flashes the stream entering at slot InSlot at PresBody for TempBody, and writes its vapour
    ''' onto the pipe end at the other slot: the vapour share of the molar flow, with the sign rule
    ''' of SetEquationCoefficients; the mass and rated flows follow the vapour molar weight. Without
    ''' vapour the outlet takes NoVapourComposition at TempBody, and VapourInOutlet is False. If
    ''' the body flash fails, the whole stream passes on. Returns False, writing nothing, while the
    ''' inlet flow or composition is unknown.
    ''' </summary>
    Private Function SeparateStream(ByVal InSlot As Integer) As Boolean
        ' Errors resume at the next statement, so a failing step is skipped and the function can
        ' still return True.
        On Error GoTo L0
        Dim PipeIn, PipeOut As clsPipe
        Dim SrIn, SrOut As clsSegRes
        Dim eIn, eOut As Integer
        Dim Direction, MolWtIn, MolWt, MassIn, KinIn, KinBody, VelB, Vel, HStag, Pbody, TGuess As Double
        Dim FlashOk, NoVapour As Boolean
        Dim Ph(4) As clsPhase

        SeparateStream = False
        PipeIn = lclConnections(InSlot).Con
        PipeOut = lclConnections(1 - InSlot).Con
        ' Both slots must hold a pipe.
        If PipeIn Is Nothing OrElse PipeOut Is Nothing Then Exit Function
        eIn = lclConnections(InSlot).Idx
        eOut = lclConnections(1 - InSlot).Idx
        SrIn = PipeIn.SegRes
        SrOut = PipeOut.SegRes
        ' Nothing can be separated until the inlet molar flow and its first composition entry are
        ' set.
        If SrIn.MolarFlow = -32767.0# OrElse SrIn.Phase(eIn, 0).Composition(1) = -32767.0# Then Exit Function

        Direction = 1.0#
        ' The same sign rule as SetEquationCoefficients. With both pipes joined at end 1 and an
        ' inflow of 10 kmol, the outlet gets -10 times the vapour fraction.
        If eIn = eOut Then Direction = -1.0#

        ' Kinetic energy per kmol is 0.5*v^2*MolWt/1000; an unset velocity counts as rest.
        MolWtIn = SrIn.Phase(eIn, 0).Composition.MolWt
        KinIn = 0.0#
        KinBody = 0.0#
        VelB = VelBody
        If VelB = -32767.0# Then VelB = 0.0#
        If Solver.UseKineticEnergy = 1 Then
            Vel = SrIn.Velocity(eIn)
            If Vel = -32767.0# Then Vel = 0.0#
            ' For example, v = 10 and MolWt = 18 give 0.5 × 100 × 18 / 1000 = 0.9 per kmol. When
            ' UseKineticEnergy is off, both terms stay 0.
            KinIn = 0.5 * Vel ^ 2 * MolWtIn / 1000
            KinBody = 0.5 * VelB ^ 2 * MolWtIn / 1000
        End If
        ' Inlet stagnation enthalpy: the static fluid enthalpy plus the inlet kinetic term.
        HStag = SrIn.Phase(eIn, PhaseConstants.phsFluid).Enthalpy + KinIn

        InitPhases(Ph)
        Ph(0).Copy(SrIn.Phase(eIn, 0))
        ' The body's static enthalpy is the stagnation enthalpy less the kinetic energy at the
        ' body velocity.
        Ph(0).Enthalpy = HStag - KinBody
        Pbody = PresBody
        ' An unset body pressure falls back to the outlet pipe's pressure at the drum end.
        If Pbody = -32767.0# Then Pbody = SrOut.PresProp(eOut)
        ' The inlet temperature is the starting guess for the flash.
        TGuess = SrIn.Temp(eIn)
        FlashOk = PHFlash(ViewName, modIface.VleMethod(PipeIn), Solver.Enthalpy, Pbody, TempBody, Ph(0), Ph(1), Ph(2), Ph(3), Ph(4), TGuess)

        ' Only a successful flash with no positive vapour fraction counts as no vapour. A failed
        ' flash leaves NoVapour False, so VapourInOutlet reads True.
        NoVapour = FlashOk And Not Ph(1).Fraction > 0
        VapourInOutlet = Not NoVapour
        With SrOut
            If NoVapour Then
                .Phase(eOut, 0).Composition.Copy(NoVapourComposition)
            ElseIf FlashOk Then
                .Phase(eOut, 0).Composition.Copy(Ph(1).Composition)
                ' The vapour keeps its body stagnation enthalpy.
                HStag = Ph(1).Enthalpy
                ' The body velocity's kinetic term is added back using the vapour's molar weight.
                ' On the other branches, HStag keeps the inlet stagnation value.
                If Solver.UseKineticEnergy = 1 Then HStag = HStag + 0.5 * VelB ^ 2 * Ph(1).Composition.MolWt / 1000
            Else
                .Phase(eOut, 0).Composition.Copy(SrIn.Phase(eIn, 0).Composition)
            End If
            MolWt = .Phase(eOut, 0).Composition.MolWt
            ' The outlet molar weight follows whichever composition was just copied.
            .MolWt = MolWt
            ' Only the vapour leaves the drum.
            .MolarFlow = Direction * SrIn.MolarFlow * IIf(FlashOk, Ph(1).Fraction, 1.0#)
            .MassFlow = .MolarFlow * MolWt
            ' Uses the inlet's signed molar flow, so its sign can differ from that of the outlet
            ' mass flow when Direction is -1.
            MassIn = SrIn.MolarFlow * MolWtIn
            If SrIn.RatedFlow = -32767.0# Then
                .RatedFlow = -32767.0#
            ElseIf MassIn = 0 Then
                .RatedFlow = Direction * SrIn.RatedFlow
            Else
                ' Scales the rated flow by the outlet-to-inlet mass ratio. A rated flow of 120, an
                ' inlet mass of 100 and an outlet mass of 40 give 48.
                .RatedFlow = SrIn.RatedFlow / MassIn * .MassFlow
            End If

            ' The shared routine writes the outlet end's state from the molar weight, the
            ' stagnation enthalpy, the no-vapour flag and TempBody.
            WriteDrumOutlet(PipeOut, eOut, MolWt, HStag, NoVapour, TempBody, ViewName)
        End With

        SeparateStream = True
        Exit Function
L0:
        Resume Next
    End Function
    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        Return Balance(LoopFlag)
    End Function
    ''' <summary>
    ''' Passes the marker downstream. It returns False if either mass flow is unset, and True after
    ''' it writes -255 to the downstream pipe end, which happens whenever the upstream end's SPL is
    ''' set.
    ''' </summary>
    Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL

        Dim Nodesegment(1) As clsSegRes
        Dim i As Integer

        For i = 0 To 1
            Nodesegment(i) = ConObject(i).SegRes
        Next

        If Nodesegment(0).MassFlow = -32767 Or Nodesegment(1).MassFlow = -32767 Then Return False

        Dim iFlowing, noFlow, iFPipe, noFPipe As Integer

        ' Slot 0 counts as upstream only when its mass flow is positive. A zero or negative flow
        ' makes slot 1 upstream.
        iFlowing = If(Nodesegment(0).MassFlow > 0, 0, 1) 'Pipe connection index of pipe to flow from 
        iFPipe = ConIndex(iFlowing) 'Pipe index of flow from
        noFlow = 1 - iFlowing 'Pipe connection index of pipe to flow to
        noFPipe = ConIndex(noFlow) 'Pipe index of flow to

        'Set marker in path if echo from upstream
        If Not Nodesegment(iFlowing).SPL(iFPipe) = -32767 Then
            If Nodesegment(iFlowing).SPL(iFPipe) = -255 Then 'Echo
                Nodesegment(noFlow).SPL(noFPipe) = -255
                Return True
            Else
                Nodesegment(noFlow).SPL(noFPipe) = -255
                Return True
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Errors inside the coefficient build are swallowed here as well.
    ''' </summary>
    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef B() As Double) Implements IUnitOp.SetEquationCoefficients
        On Error Resume Next
        SetEquationCoefficients(NZ, A, B)
    End Sub

    ''' <summary>
    ''' Adds row Seq, f0 + Sign × f1 = 0, in the sparse matrix, taking each pipe's Seq as its
    ''' variable. Different end indices give Sign -1, meaning equal flows; the same end index gives
    ''' +1, meaning opposite flows. NZ advances by two, so A needs room for both entries.
    ''' </summary>
    Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef B() As Double)
        On Error GoTo ERROR_Renamed
        Dim Sign As Double
        If lclConnections(0).Idx = lclConnections(1).Idx Then
            Sign = 1.0#
        Else
            Sign = -1.0#
        End If
        A(NZ).equation = Seq
        A(NZ).Variable = lclConnections(0).Con.Seq
        A(NZ).value = 1.0#
        NZ = NZ + 1
        A(NZ).equation = Seq
        A(NZ).Variable = lclConnections(1).Con.Seq
        A(NZ).value = Sign
        NZ = NZ + 1
        B(Seq) = 0.0#
        Exit Sub

ERROR_Renamed:
        Resume Next
    End Sub
    ''' <summary>
    ''' Adds row ne with each pipe's SeqNode weighted by the absolute trial flow at its end 0, plus
    ''' for slot 0 and minus for slot 1, with a right-hand side of 0. It advances NZ by two and ne
    ''' by one.
    ''' </summary>
    Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef B() As Double)
        On Error GoTo ERROR_Renamed
        Dim InletPipe As clsPipe = ConObject(0)
        A(NZ).equation = ne
        A(NZ).Variable = InletPipe.SeqNode
        A(NZ).value = Math.Abs(InletPipe.SegRes.TestFlow(0))
        NZ = NZ + 1
        ' The same variable is reused for the pipe in slot 1.
        InletPipe = ConObject(1)
        A(NZ).equation = ne
        A(NZ).Variable = InletPipe.SeqNode
        A(NZ).value = -Math.Abs(InletPipe.SegRes.TestFlow(0))
        NZ = NZ + 1
        B(ne) = 0.0#
        ne = ne + 1
        Exit Sub

ERROR_Renamed:
        Resume Next
    End Sub
    Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef B() As Double) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next
        SetMwEquationCoefficients(ne, NZ, A, B)
    End Sub

    ''' <summary>
    ''' Adds the same flow row as SetEquationCoefficients, but keyed by SeqNode and numbered ne.
    ''' When both pipes already have trial flows at end 0, no row is added and ne and NZ are
    ''' unchanged.
    ''' </summary>
    Public Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef B() As Double) Implements IUnitOp.SetPartialEquationCoefficients
        On Error GoTo ERROR_Renamed
        Dim Sign As Double
        If Not lclConnections(0).Con.SegRes.TestFlow(0) = -32767.0# And Not lclConnections(1).Con.SegRes.TestFlow(0) = -32767.0# Then Exit Sub
        If lclConnections(0).Idx = lclConnections(1).Idx Then
            Sign = 1.0#
        Else
            Sign = -1.0#
        End If
        A(NZ).equation = ne
        A(NZ).Variable = lclConnections(0).Con.SeqNode
        A(NZ).value = 1.0#
        NZ = NZ + 1
        A(NZ).equation = ne
        A(NZ).Variable = lclConnections(1).Con.SeqNode
        A(NZ).value = Sign
        NZ = NZ + 1
        B(ne) = 0.0#
        ne = ne + 1
        Exit Sub

ERROR_Renamed:
        Resume Next
    End Sub
    Public Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        ' The shared routine receives this node.
        modIface.PropagatePressureFlag(Me)

    End Sub


End Class
