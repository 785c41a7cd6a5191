' Models a relief valve as a flow source with one outlet connection, its valve data, up to three
' inlet pipes, and the source data for the current scenario. The solver reaches it through
' IUnitOp, whose members are mostly private wrappers that forward to the public members, so both
' routes share one set of fields. Others are empty accessors, and the pipe-geometry members throw.
' AddToAnalysis puts the valve into the solve sequence and continues into the outlet pipe. The
' equation routines write this source's row into the shared sparse arrays, keyed by the connected
' object's sequence numbers. Balance, BalanceLoop and Pressure hand the work to shared source
' routines. CalculateSPL derives a sound level from the current source data. New must allocate the
' connection array and pipe list before the initialise routine runs.
Partial Public Class clsPsv
    Implements IUnitOp
    Implements ISource


    ''' <summary>
    ''' Copied into lclVersion when an instance is initialised.
    ''' </summary>
    Private Const Ver As Integer = 5
    'NOTE THAT ALL MEMBER VARIABLES HAVE " lcl" PREFIX NOMENCLATURE
    Private lclKey As String
    Private lclVersion As Integer
    Private lclItemName As String
    Private lclLocation As String
    ''' <summary>
    ''' Sized to one slot by New. Idx holds the end index on the connected object and is NullI while
    ''' the slot is free. Con holds the connected object.
    ''' </summary>
    Private lclConnections() As tObjConn
    Private lclDiameter As Double
    Private lclValveArea As Double
    Private lclValveCount As Short
    Private lclValveType As Short
    Private lclMAWP As Double
    'MAWP is @ 100F/NOT @ Ambient temp(like other eqpt)
    Private lclMechPres As Double
    Private lclOrifice As String
    ''' <summary>
    ''' Capped at three by AddInletPipe. The constructor puts one pipe in it, and
    ''' GetAttachedInternal reads the last entry.
    ''' </summary>
    Private lclInletPipes As List(Of clsInletPipe)
    Public IsentropicCalc As Short
    Public MaxPres As Double
    Public MinIntDiam As Double
    Public CorFac As Double
    Public LimitReached As Boolean
    Public SourceProbs As Integer
    Public IsTear As Boolean
    Public istee As Boolean
    Public NoErase As Boolean
    Private Pseg() As Double
    Public HighDp As Boolean
    Public FixRated As Boolean
    Public FixRatedFlow As Boolean
    ''' <summary>
    ''' The source data for the current scenario. AddToScenarios and the SourceData setter replace
    ''' it, and Dispose drops it.
    ''' </summary>
    Private lclSourceData As clsSourceData
    Public BalEnd As Integer
    Public Seq As Integer
    Public SeqNode As Integer
    Public CanCalc As Boolean
    Public CanSize As Boolean
    Public Analysed As Boolean
    Public TestDone As Boolean
    Public AnalysisDir As Short
    Public HasPressure As Boolean
    Public SeqList As Short
    ''' <summary>
    ''' Set by BalanceLoop so that it does its work once until BalanceLoopDone resets it.
    ''' </summary>
    Private BlDone As Boolean
    Private lclSPLDone As Boolean
    '% volumes US, AIV - replace default attenuation
    Public CustomAIVAttenuation As Double
    'Dictionary to store flow path for vapor phase in rv
    Public FlowPath As Dictionary(Of String, IUnitOp)

    ''' <summary>
    ''' Holds a back-reference to this valve through PsvRef. Dispose clears both directions.
    ''' </summary>
    Public ReliefValve As IReliefValve

    ''' <summary>
    ''' Applies the default values. Under the error handler a failing statement is skipped and the
    ''' rest still run, so every field that can be set gets its default.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error GoTo Err0
        ReliefValve = New IReliefValve
        ReliefValve.PsvRef = Me

        lclVersion = Ver
        'this flag is used to indicate that CLASS_INITIALISE is being run
        'it suppresses any false error check in the data handlers of the properties
        Dim cni As Boolean
        ' The global flag is saved before clsSourceData is built and restored afterwards, so
        ' anything that constructor does to it is undone. The routine still sets it to False at
        ' the end.
        cni = gblClassInitialiseNoData
        lclSourceData = New clsSourceData
        gblClassInitialiseNoData = cni
        ' ConCount is 1, so the single outlet slot is marked free.
        For j As Integer = 0 To Me.ConCount - 1
            lclConnections(j).Idx = NullI
        Next j
        ' Goes through the property so lclKey is set along with the name.
        Me.itemName = ""
        lclSourceData.itemName = lclItemName
        lclLocation = vbNullString
        lclDiameter = NullD
        lclValveType = 0
        lclValveCount = 1
        lclMAWP = 10.0
        lclValveArea = 70.968
        lclOrifice = "D"
        lclMechPres = NullD
        CustomAIVAttenuation = NullD
        IsentropicCalc = 0
        ' Every new valve starts with one inlet pipe. Copy clears this pipe before copying the
        ' source's pipes.
        Me.AddInletPipe(New clsInletPipe)

        gblClassInitialiseNoData = False
        Exit Sub
' Resume Next carries on at the statement after the one that failed.
Err0:
        Resume Next
    End Sub

    ''' <summary>
    ''' The array and list are created before the initialise routine because it indexes
    ''' lclConnections and adds to lclInletPipes. In the other order those statements would fail,
    ''' and the error handler would skip them without notice.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ReDim lclConnections(0)
        lclInletPipes = New List(Of clsInletPipe)
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Forwards to Dispose, with any error ignored.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        Me.Dispose()
    End Sub


    ''' <summary>
    ''' Drops references held by this valve: the source data, the outlet object and the flow-path
    ''' dictionary, and it breaks the cycle with ReliefValve. Errors are ignored, so it can run on a
    ''' valve that is partly set up.
    ''' </summary>
    Public Sub Dispose()

        On Error Resume Next
        lclSourceData = Nothing 'clsSourceData
        ' Covers the single connection slot that ConCount reports.
        For q As Short = 0 To 0
            If lclConnections(q).Con IsNot Nothing Then lclConnections(q).Con = Nothing
        Next q
        If FlowPath IsNot Nothing Then
            FlowPath.Clear()
            FlowPath = Nothing
        End If
        If ReliefValve IsNot Nothing Then
            ReliefValve.PsvRef = Nothing
            ReliefValve = Nothing
        End If
        If Not Nodes Is Nothing Then
            If Not Nodes.ReliefValves Is Nothing Then
            End If
        End If
    End Sub


    ''' <summary>
    ''' A fourth pipe is dropped without an error. For example, with three pipes present,
    ''' AddInletPipe leaves the count at 3.
    ''' </summary>
    Public Sub AddInletPipe(inPipe As clsInletPipe)
        If lclInletPipes.Count < 3 Then lclInletPipes.Add(inPipe)
    End Sub
    ''' <summary>
    ''' Removes the first matching entry. Nothing happens if the pipe is not in the list.
    ''' </summary>
    Public Sub DeleteInletPipe(inPipe As clsInletPipe)
        lclInletPipes.Remove(inPipe)
    End Sub
    Public Sub ClearInletPipes()
        lclInletPipes.Clear()
    End Sub
    ''' <summary>
    ''' The index is zero-based. List(Of T) throws ArgumentOutOfRangeException when i is outside 0
    ''' to Count - 1.
    ''' </summary>
    Public Function GetInletPipe(i As Integer) As clsInletPipe Implements ISource.GetInletPipe
        Return lclInletPipes.Item(i)
    End Function
    ''' <summary>
    ''' Returns -1 when the pipe is not in the list.
    ''' </summary>
    Public Function GetIndex(inPipe As clsInletPipe) As Integer
        Return lclInletPipes.IndexOf(inPipe)
    End Function
    Public Function InletPipesCount() As Integer Implements ISource.InletPipesCount
        Return lclInletPipes.Count
    End Function
    ''' <summary>
    ''' Reads the last pipe in the list. An empty list gives the index -1, and the List indexer
    ''' throws.
    ''' </summary>
    Public Function GetAttachedInternal() As Double Implements ISource.GetAttachedInternal
        Return lclInletPipes.Item(lclInletPipes.Count - 1).Internal
    End Function
    ''' <summary>
    ''' For each scenario, builds a new clsSourceData, fills it from this valve's data (or from
    ''' ScenData.Item for that scenario when given), names it, and appends it to the scenario's
    ''' list. The copy made for the current scenario becomes this valve's SourceData. For example,
    ''' with three scenarios and Scenarios.Current = 2, three copies are added and the second one is
    ''' kept. Errors are ignored.
    ''' </summary>
    Public Sub AddToScenarios(Optional ByRef Flag As Boolean = False, Optional ByRef ScenData As Object = Nothing)
        On Error Resume Next
        Dim CurScen As Integer
        Dim OneSrc As clsSourceData
        Dim DefaultData As Boolean
        CurScen = 0
        Dim TempScenario As clsScenario
        For Each TempScenario In Scenarios
            ' The counter is one-based. It is compared with Scenarios.Current and used as the
            ' ScenData index.
            CurScen = CurScen + 1
            OneSrc = New clsSourceData
            DefaultData = False
            If IsNothing(ScenData) Then
                DefaultData = True
            ElseIf ScenData Is Nothing Then
                DefaultData = True
            End If

            If DefaultData Then
                OneSrc.Copy(Me.SourceData)
                OneSrc.itemName = itemName
            Else
                OneSrc.Copy(ScenData.Item(CurScen))
                OneSrc.itemName = itemName
            End If
            TempScenario.SourceData.Add(OneSrc)

            ' Repointing here makes the valve work on the same object the current scenario holds.
            If CurScen = Scenarios.Current Then
                lclSourceData = Nothing
                lclSourceData = OneSrc
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns False as soon as a connected pipe has no pressure (NullD) at the end this valve is
    ''' attached to. A free slot keeps the result True, and so does a connected object that is not a
    ''' pipe, because the failed cast is skipped and pipe stays Nothing.
    ''' </summary>
    Public Function AllPresKnown() As Boolean
        On Error Resume Next
        Dim i As Integer
        Dim pipe As clsPipe
        AllPresKnown = True
        For i = 0 To Me.ConCount - 1
            pipe = CType(lclConnections(i).Con, clsPipe)
            If pipe IsNot Nothing Then
                If pipe.SegRes.PresProp(CShort(lclConnections(i).Idx)) = NullD Then
                    AllPresKnown = False
                    Exit For
                End If
            End If
        Next i
    End Function
    ''' <summary>
    ''' Delegates to the shared source test routine.
    ''' </summary>
    Public Function TestBalanceLoop() As Short
        On Error Resume Next
        TestBalanceLoop = SourceTestBalanceLoop(Me)
    End Function
    ''' <summary>
    ''' Delegates to SourceBalance, which also receives LoopSys by reference.
    ''' </summary>
    Public Function Balance(ByRef LoopSys As Boolean) As Short
        Balance = SourceBalance(Me, LoopSys)
    End Function
    ''' <summary>
    ''' Returns False with SPL left at NullD when an input needed for the formula is missing.
    ''' Returns True once SPL holds either a level or -255, the value marking a source that makes no
    ''' noise or is excluded.
    ''' </summary>
    Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL
        ' Cleared first, so a False return never leaves a level from an earlier call.
        SourceData.SPL = NullD

        'if ignored flag is set (ignored compeletly)
        '  then set SPL to -255
        If SourceData.Ignored Then
            SourceData.SPL = -255
            Return True
        End If

        'Don't Crash, Use Rated Flow Option if necessary
        Dim WorkingFlow As Double
        ' The solver option picks between rated flow and actual mass flow as the basis for the
        ' noise calculation.
        If Solver.AIVFlowBasis = AIVFlowBasisType.Rated Then
            WorkingFlow = SourceData.RatedFlow
        Else
            WorkingFlow = SourceData.MassFlow
        End If

        If WorkingFlow = NullD Then Return False
        If SourceData.PresIn = NullD Then Return (False)
        If SourceData.PresCalc = NullD Then Return (False)
        If SourceData.TempIn = NullD Then Return (False)
        If SourceData.QualityMass = NullD Then Return (False)

        ' Under IgnoreAll, any source that is not all vapour by mass is excluded.
        If SourceData.QualityMass < 1 AndAlso
            Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.IgnoreAll Then
            SourceData.SPL = -255
            Return True
        End If

        'No need to check for liquid fraction, because use Qm, a weight quantity, don't change definition
        If SourceData.QualityMass = 0 AndAlso
            Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then
            SourceData.SPL = -255
            Return True
        End If

        'Check Higher Threshold
        Dim massFlowVapor As Double
        ' Under IgnoreByVaporFraction, the vapour fraction on the chosen basis is compared with
        ' the limit. Below the limit gives -255, and an unknown basis returns False.
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.IgnoreByVaporFraction Then
            Select Case Solver.AIVVaporFractionOption
                Case clsSolver.AIVVaporFractionEnum.Mass
                    If SourceData.QualityMass < Solver.AIVVaporFractionLimit Then
                        SourceData.SPL = -255
                        Return True
                    End If
                Case clsSolver.AIVVaporFractionEnum.Mole
                    If SourceData.Quality = NullD Then Return False
                    If SourceData.Quality < Solver.AIVVaporFractionLimit Then
                        SourceData.SPL = -255
                        Return True
                    End If
                ' The volume basis multiplies QualityMass / VapDens by InletDensity. For example,
                ' QualityMass 0.5, VapDens 10 and InletDensity 2 give 0.05 / 0.5 = 0.1, which a
                ' limit of 0.2 excludes.
                Case clsSolver.AIVVaporFractionEnum.Volume
                    If SourceData.InletDensity = NullD OrElse SourceData.VapDens = NullD Then Return False
                    Dim liqDensity As Double = 1 / SourceData.InletDensity
                    Dim vapGamma As Double = SourceData.QualityMass / SourceData.VapDens
                    Dim onePhaseVolumeFraction As Double = vapGamma / liqDensity
                    If onePhaseVolumeFraction < Solver.AIVVaporFractionLimit Then
                        SourceData.SPL = -255
                        Return True
                    End If
                Case Else
                    Return False
            End Select

        End If


        ' Flow per hour becomes flow per second. For example, 36000 becomes 10.
        massFlowVapor = WorkingFlow / 3600

        ' Only the vapour share of the flow counts. For example, 10 × QualityMass 0.4 gives 4.
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then
            massFlowVapor *= SourceData.QualityMass
        End If

        Dim pd As Double
        Dim ps As Double
        Dim ts As Double
        Dim den As Double
        Dim MolWeight As Double
        Dim Sounds As Double
        Dim Pw As Double
        ' Both pressures are scaled by 100 into the kPa that the formula uses. Temperature goes
        ' from Celsius to Kelvin.
        pd = SourceData.PresIn * 100 'kPa
        ps = SourceData.PresCalc * 100 'kPa
        ts = SourceData.TempInCalc + 273.15 'K
        MolWeight = NullD
        ' Vapour-only runs recalculate the source data to get the vapour molecular weight. Other
        ' options use the molecular weight of the whole composition. If either is missing, the
        ' result is False.
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then
            Call SourceData.Calculate(False, True, True)
            If SourceData.Vapour Is Nothing OrElse SourceData.Vapour.MolWt = NullD Then Return False
            MolWeight = SourceData.Vapour.MolWt
        Else
            If SourceData.Composition Is Nothing OrElse SourceData.Composition.MolWt() = NullD Then Return False
            MolWeight = SourceData.Composition.MolWt()
        End If

        ' Acoustic sound power from flow, pressure drop and temperature over molecular weight. For
        ' example, 36000/3600 = 10 kg/s, pd 1000 kPa, ps 500 kPa, 400 K and MolWt 20 give Pw = 100
        ' * 0.0825 * 36.4 ≈ 300, so the SPL line gives SPL ≈ 24.8 + 126 ≈ 150.8. A Pw that is not
        ' positive, as with no flow or no pressure drop, makes no noise and gives -255.
        Pw = massFlowVapor ^ 2 * ((pd - ps) / pd) ^ 3.6 * (ts / MolWeight) ^ 1.2
        If Not (Pw > 0) Then SourceData.SPL = -255 : Return True
        SourceData.SPL = 10 * Log10(Pw) + 126
        'SPL CORRECTION FACTOR + 0.1 dBA FOR IPIECE USED IN IME AIV ANALYSIS
        If Solver.IsEnergyInstituteAIV Then SourceData.SPL += 0.1
        'user can replace default spl attenuation (-6 dBA) % of
        'by the amount of db in the user entered value
        'if customAIVAttenuation is indicated, then adjust SPL thereof
        'this entry may be used for both US & API/LPSEN analysis
        If CustomAIVAttenuation <> NullD Then SourceData.SPL -= CustomAIVAttenuation


        Return True

    End Function
    ''' <summary>
    ''' Removes this source by name from every scenario. If removal raises an error, it retries with
    ''' the upper-case name. Errors are otherwise ignored.
    ''' </summary>
    Public Sub DeleteFromScenarios()
        On Error Resume Next
        Dim ns As String
        Dim TempScenario As clsScenario
        ns = lclItemName
        For Each TempScenario In Scenarios
            TempScenario.SourceRemove(ns)
            If Err().Number Then
                TempScenario.SourceRemove(UCase(ns))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Frees the first connection whose object's name matches ObjectName, ignoring case through
    ''' CompareMethod.Text. Free slots are skipped before their Con is read.
    ''' </summary>
    Public Sub ConClear(ByRef ObjectName As String)
        On Error Resume Next
        Dim idx As Integer
        For idx = 0 To Me.ConCount - 1
            If lclConnections(idx).Idx <> NullI Then
                If StrComp(lclConnections(idx).Con.itemName, ObjectName, CompareMethod.Text) = 0 Then
                    lclConnections(idx).Idx = NullI
                    lclConnections(idx).Con = Nothing
                    Exit For
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Fixed at one slot, the outlet. Every loop over the connections uses this count.
    ''' </summary>
    Public ReadOnly Property ConCount() As Integer
        Get
            On Error Resume Next
            ConCount = 1
        End Get
    End Property
    ''' <summary>
    ''' True once slot 0 has an end index assigned.
    ''' </summary>
    Public ReadOnly Property ConFull() As Boolean
        Get
            On Error Resume Next
            ConFull = True
            If lclConnections(0).Idx = NullI Then
                ConFull = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Error trapping means an index other than 0 is swallowed. The getter then returns 0 and the
    ''' setter changes nothing.
    ''' </summary>
    Default Public Property ConIndex(Index As Integer) As Integer
        Get
            On Error Resume Next
            ConIndex = lclConnections(Index).Idx
        End Get
        Set(value As Integer)
            On Error Resume Next
            lclConnections(Index).Idx = value
        End Set
    End Property
    ''' <summary>
    ''' Only index 0 has a name. Any other index returns Nothing, because the property exits before
    ''' assigning.
    ''' </summary>
    Public ReadOnly Property ConName(ByVal Index As Integer) As String
        Get
            On Error Resume Next
            If Index <> 0 Then Exit Property
            ConName = "Outlet"
        End Get
    End Property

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

    ''' <summary>
    ''' Returns 0 when the outlet is free and NullI when it is taken.
    ''' </summary>
    Public ReadOnly Property ConFirstFree() As Short
        Get
            On Error Resume Next
            ConFirstFree = NullI
            If lclConnections(0).Idx = NullI Then
                ConFirstFree = 0
            End If
        End Get
    End Property
    Public ReadOnly Property ConUsed(ByVal Index As Integer) As Boolean
        Get
            On Error Resume Next
            ConUsed = True
            If lclConnections(Index).Idx = NullI Then
                ConUsed = False
            End If
        End Get
    End Property
    Public Property Diameter() As Double
        Get
            On Error Resume Next
            Diameter = lclDiameter
        End Get
        Set(ByVal Value As Double)
            On Error Resume Next
            lclDiameter = Value
        End Set
    End Property
    Public ReadOnly Property ItemDescription() As String
        Get
            On Error Resume Next
            ItemDescription = "Relief Valve"
        End Get
    End Property
    ''' <summary>
    ''' Setting the name also refreshes lclKey, so Key follows every rename.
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
    Public Property MAWP() As Double
        Get
            On Error Resume Next
            MAWP = lclMAWP
        End Get
        Set(ByVal Value As Double)
            On Error Resume Next
            lclMAWP = Value
        End Set
    End Property
    Public Property SourceData() As clsSourceData
        Get
            On Error Resume Next
            SourceData = lclSourceData
        End Get
        Set(ByVal Value As clsSourceData)
            On Error Resume Next
            lclSourceData = Value
        End Set
    End Property
    Public Property ValveArea() As Double
        Get
            On Error Resume Next
            ValveArea = lclValveArea
        End Get
        Set(ByVal Value As Double)
            On Error Resume Next
            lclValveArea = Value
        End Set
    End Property
    Public Property ValveCount() As Short
        Get
            On Error Resume Next
            ValveCount = lclValveCount
        End Get
        Set(ByVal Value As Short)
            On Error Resume Next
            lclValveCount = Value
        End Set
    End Property
    Public Property ValveType() As Short
        Get
            On Error Resume Next
            ValveType = lclValveType
        End Get
        Set(ByVal Value As Short)
            On Error Resume Next
            lclValveType = Value
        End Set
    End Property
    ''' <summary>
    ''' The trimmed form of the name, which Pressure uses as the key for the choke tracker.
    ''' </summary>
    Public ReadOnly Property ViewName() As String
        Get
            On Error Resume Next
            ViewName = TrimKey(lclItemName)
        End Get
    End Property

#Region "IUnitOps"
#Region "Properties"
    ''' <summary>
    ''' The explicit IUnitOp implementations below forward to the public members or fields. Callers
    ''' holding the interface and callers holding clsPsv therefore read and write the same state.
    ''' </summary>
    Private Property Analysed2 As Boolean Implements IUnitOp.Analysed
        Get
            Return Analysed
        End Get
        Set(value As Boolean)
            Analysed = value
        End Set
    End Property
    Private ReadOnly Property ConCount2 As Integer Implements IUnitOp.ConCount
        Get
            Return Me.ConCount
        End Get
    End Property

    ''' <summary>
    ''' Unlike ConIndex, the setter writes the array directly without error trapping, so an index
    ''' other than 0 throws here.
    ''' </summary>
    Private Property ConIndex2(Index As Integer) As Integer Implements IUnitOp.ConIndex
        Get
            Return Me.ConIndex(Index)
        End Get
        Set(value As Integer)
            lclConnections(Index).Idx = value
        End Set
    End Property

    Private ReadOnly Property ConFirstFree2 As Short Implements IUnitOp.ConFirstFree
        Get
            Return Me.ConFirstFree
        End Get
    End Property

    Private ReadOnly Property ConFull2 As Boolean Implements IUnitOp.ConFull
        Get
            Return Me.ConFull
        End Get
    End Property

    Private ReadOnly Property ConName2(Index As Integer) As String
        Get
            Return Me.ConName(Index)
        End Get
    End Property

    Private Property ConObject2(Index As Integer) As IUnitOp Implements IUnitOp.ConObject
        Get
            Return Me.ConObject(Index)
        End Get
        Set(value As IUnitOp)
            lclConnections(Index).Con = value
        End Set
    End Property

    Private ReadOnly Property ConUsed2(Index As Integer) As Boolean
        Get
            Return ConUsed(Index)
        End Get
    End Property


    Private ReadOnly Property ItemDescription2 As String Implements IUnitOp.ItemDescription
        Get
            Return ItemDescription
        End Get
    End Property


    ''' <summary>
    ''' Sets the name fields directly, with the same upper-case key update as the public setter.
    ''' </summary>
    Private Property itemName2 As String Implements IUnitOp.itemName
        Get
            Return itemName
        End Get
        Set(value As String)
            lclItemName = value
            lclKey = UCase(value)
        End Set
    End Property


    Private Property Location2 As String Implements IUnitOp.Location
        Get
            Return Location
        End Get
        Set(value As String)
            lclLocation = value
        End Set
    End Property


    Private ReadOnly Property ViewName2 As String Implements IUnitOp.ViewName
        Get
            Return ViewName
        End Get
    End Property


    Private Property TestDone2 As Boolean Implements IUnitOp.TestDone
        Get
            Return TestDone
        End Get
        Set(value As Boolean)
            TestDone = value
        End Set
    End Property


    Private Property CanCalc2 As Boolean Implements IUnitOp.CanCalc
        Get
            Return CanCalc
        End Get
        Set(value As Boolean)
            CanCalc = value
        End Set
    End Property


    ''' <summary>
    ''' Through IUnitOp the getter returns False and the setter keeps nothing. The public IsTear
    ''' field is not reached this way.
    ''' </summary>
    Private Property IsTear2 As Boolean Implements IUnitOp.IsTear
        Get

        End Get
        Set(value As Boolean)

        End Set
    End Property


    ''' <summary>
    ''' This empty accessor and the others like it below return the type's default (False, 0 or
    ''' Nothing) and discard any value written.
    ''' </summary>
    Public Property DoneIter As Boolean Implements IUnitOp.DoneIter
        Get

        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property TearIndex As Integer Implements IUnitOp.TearIndex
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property


    ''' <summary>
    ''' Through IUnitOp this reads 0 and stores nothing. The public BalEnd field is separate.
    ''' </summary>
    Private Property BalEnd2 As Integer Implements IUnitOp.BalEnd
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Property InEnd As Integer Implements IUnitOp.InEnd
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Property TearEnd As Integer Implements IUnitOp.TearEnd
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Property Error_Renamed As Double Implements IUnitOp.Error_Renamed
        Get

        End Get
        Set(value As Double)

        End Set
    End Property


    Public Property TearFactor As Double Implements IUnitOp.TearFactor
        Get

        End Get
        Set(value As Double)

        End Set
    End Property


    Public Property PresBody() As Double Implements IUnitOp.PresBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property


    Public Property DenBody As Double Implements IUnitOp.DenBody
        Get

        End Get
        Set(Value As Double)

        End Set
    End Property


    Public Property VelBody As Double Implements IUnitOp.VelBody
        Get

        End Get
        Set(Value As Double)

        End Set
    End Property


    Public Property SonicBody As Double Implements IUnitOp.SonicBody
        Get

        End Get
        Set(Value As Double)

        End Set
    End Property


    Private Property AnalysisDir2 As Short Implements IUnitOp.AnalysisDir
        Get
            Return AnalysisDir
        End Get
        Set(value As Short)
            AnalysisDir = value
        End Set
    End Property


    Public Property CannotTear As Short Implements IUnitOp.CannotTear
        Get

        End Get
        Set(value As Short)

        End Set
    End Property


    Public Property MechPres As Double
        Get
            MechPres = lclMechPres
        End Get
        Set(ByVal Value As Double)
            lclMechPres = Value
        End Set
    End Property

    Public Property Orifice As String
        Get
            Orifice = lclOrifice
        End Get
        Set(ByVal Value As String)
            lclOrifice = Value
        End Set
    End Property


    Public ReadOnly Property Key() As String
        Get
            Key = lclKey
        End Get
    End Property
    Private ReadOnly Property Key2() As String Implements IUnitOp.Key
        Get
            On Error Resume Next
            Return lclKey
        End Get
    End Property

    Private Property HasPressure2 As Boolean Implements IUnitOp.HasPressure
        Get
            On Error Resume Next
            Return HasPressure
        End Get
        Set(value As Boolean)
            On Error Resume Next
            HasPressure = value
        End Set
    End Property


    Private Property Seq2 As Integer Implements IUnitOp.Seq
        Get
            On Error Resume Next
            Return Seq
        End Get
        Set(value As Integer)
            On Error Resume Next
            Seq = value
        End Set
    End Property

    Public Property TempConName(Index As Integer) As String
        Get
            Return lclConnections(Index).TempName
        End Get
        Set(value As String)
            lclConnections(Index).TempName = value
        End Set
    End Property
    Private Property TempConName2(Index As Integer) As String Implements IUnitOp.TempConName
        Get
            Return lclConnections(Index).TempName
        End Get
        Set(value As String)
            lclConnections(Index).TempName = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing through IUnitOp, and a value written here is discarded.
    ''' </summary>
    Public Property SegRes As clsSegRes Implements IUnitOp.SegRes
        Get

        End Get
        Set(value As clsSegRes)

        End Set
    End Property

    Private Property SeqNode2 As Integer Implements IUnitOp.SeqNode
        Get
            On Error Resume Next
            Return SeqNode
        End Get
        Set(value As Integer)
            On Error Resume Next
            SeqNode = value
        End Set
    End Property

    ''' <summary>
    ''' Reads from the current scenario's source data. The setter keeps nothing.
    ''' </summary>
    Public Property VleMethod As Integer Implements IUnitOp.VleMethod
        Get
            Return SourceData.VleMethod
        End Get
        Set(value As Integer)

        End Set
    End Property


    Private Property FlowPath2 As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath
        Get
            Return FlowPath
        End Get
        Set(value As Dictionary(Of String, IUnitOp))
            FlowPath = value
        End Set
    End Property


    Private Property SourceData2 As clsSourceData Implements IUnitOp.SourceData
        Get
            Return SourceData
        End Get
        Set(value As clsSourceData)
            SourceData = value
        End Set
    End Property

    ''' <summary>
    ''' This valve takes no pipe-geometry data of its own. Reading or writing UseClass or any of the
    ''' pipe properties below throws, and inlet-pipe data is read through GetInletPipe instead.
    ''' </summary>
    Public Property UseClass As Short Implements IUnitOp.UseClass
        Get
            Throw New NotImplementedException("Relief Valve do not implement UseClass Property")
        End Get
        Set(value As Short)
            Throw New NotImplementedException("Relief Valve do not implement UseClass Property")
        End Set
    End Property

    Public Property Elevation As Double Implements IUnitOp.Elevation
        Get
            Throw New NotImplementedException("Relief Valve do not implement Elevation Property")
        End Get
        Set(value As Double)
            Throw New NotImplementedException("Relief Valve do not implement Elevation Property")
        End Set
    End Property

    Public Property Internal As Double Implements IUnitOp.Internal
        Get
            Throw New NotImplementedException("Relief Valve do not implement Internal Property")
        End Get
        Set(value As Double)
            Throw New NotImplementedException("Relief Valve do not implement Internal Property")
        End Set
    End Property

    Public Property Thickness As Double Implements IUnitOp.Thickness
        Get
            Throw New NotImplementedException("Relief Valve do not implement Thickness Property")
        End Get
        Set(value As Double)
            Throw New NotImplementedException("Relief Valve do not implement Thickness Property")
        End Set
    End Property

    Public Property Kmultiply As Double Implements IUnitOp.Kmultiply
        Get
            Throw New NotImplementedException("Relief Valve do not implement Kmultiply Property")
        End Get
        Set(value As Double)
            Throw New NotImplementedException("Relief Valve do not implement Kmultiply Property")
        End Set
    End Property

    Public Property Koffset As Double Implements IUnitOp.Koffset
        Get
            Throw New NotImplementedException("Relief Valve do not implement Koffset Property")
        End Get
        Set(value As Double)
            Throw New NotImplementedException("Relief Valve do not implement Koffset Property")
        End Set
    End Property

    Public Property Length As Double Implements IUnitOp.Length
        Get
            Throw New NotImplementedException("Relief Valve do not implement Length Property")
        End Get
        Set(value As Double)
            Throw New NotImplementedException("Relief Valve do not implement Length Property")
        End Set
    End Property

    Public Property Roughness As Double Implements IUnitOp.Roughness
        Get
            Throw New NotImplementedException("Relief Valve do not implement Roughness Property")
        End Get
        Set(value As Double)
            Throw New NotImplementedException("Relief Valve do not implement Roughness Property")
        End Set
    End Property

    Public Property Material As Short Implements IUnitOp.Material
        Get
            Throw New NotImplementedException("Relief Valve do not implement Material Property")
        End Get
        Set(value As Short)
            Throw New NotImplementedException("Relief Valve do not implement Material Property")
        End Set
    End Property

    Public Property Nominal As String Implements IUnitOp.Nominal
        Get
            Throw New NotImplementedException("Relief Valve do not implement Nominal Property")
        End Get
        Set(value As String)
            Throw New NotImplementedException("Relief Valve do not implement Nominal Property")
        End Set
    End Property

    Public Property Schedule As String Implements IUnitOp.Schedule
        Get
            Throw New NotImplementedException("Relief Valve do not implement Schedule Property")
        End Get
        Set(value As String)
            Throw New NotImplementedException("Relief Valve do not implement Schedule Property")
        End Set
    End Property

    Private Property Diameter2 As Double Implements IUnitOp.Diameter
        Get
            Return Diameter
        End Get
        Set(value As Double)
            Diameter = value
        End Set
    End Property

    Private Property ValveArea2 As Double Implements IUnitOp.ValveArea
        Get
            Return ValveArea
        End Get
        Set(value As Double)
            ValveArea = value
        End Set
    End Property

    Private Property ValveCount2 As Short Implements IUnitOp.ValveCount
        Get
            Return ValveCount
        End Get
        Set(value As Short)
            ValveCount = value
        End Set
    End Property

    Private Property Orifice2 As String Implements IUnitOp.Orifice
        Get
            Return Orifice
        End Get
        Set(value As String)
            Orifice = value
        End Set
    End Property

    Private Property MechPres2 As Double Implements IUnitOp.MechPres
        Get
            Return MechPres
        End Get
        Set(value As Double)
            MechPres = value
        End Set
    End Property

    Private Property MAWP2 As Double Implements IUnitOp.MAWP
        Get
            Return MAWP
        End Get
        Set(value As Double)
            MAWP = value
        End Set
    End Property

    Private Property ValveType2 As Short Implements IUnitOp.ValveType
        Get
            Return ValveType
        End Get
        Set(value As Short)
            ValveType = value
        End Set
    End Property

    Private Property SeqList2 As Short Implements IUnitOp.SeqList
        Get
            Return SeqList
        End Get
        Set(value As Short)
            SeqList = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by lclSPLDone.
    ''' </summary>
    Public Property SPLDone As Boolean Implements IUnitOp.SPLDone
        Get
            Return lclSPLDone
        End Get
        Set(ByVal Value As Boolean)
            lclSPLDone = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a Boolean. Reading gives -1 for True and 0 for False, and writing any non-zero
    ''' value sets it to True.
    ''' </summary>
    Public Property BalanceLoopDone As Short Implements IUnitOp.BalanceLoopDone
        Get
            Return CType(BlDone, Short)
        End Get
        Set(ByVal Value As Short)
            BlDone = CType(Value, Boolean)
        End Set
    End Property

    Private Property CanSize2 As Boolean Implements IUnitOp.CanSize
        Get
            Return CanSize
        End Get
        Set(value As Boolean)
            CanSize = value
        End Set
    End Property

#End Region
#Region "Methods"

    ''' <summary>
    ''' Delegates to the shared routine, which receives this valve and its connection array.
    ''' </summary>
    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    ''' <summary>
    ''' Delegates to the shared routine with the single-slot count and the connection array.
    ''' </summary>
    Public Sub ConKill(ByRef Name As String)
        On Error Resume Next
        modIface.ConKill(Name, Me.ConCount, lclConnections)
    End Sub

    ''' <summary>
    ''' Both branches store obj in the slot. An index other than 0 raises an error that is ignored.
    ''' </summary>
    Public Sub ConSetObject(idx As Integer, ByRef obj As IUnitOp)
        On Error Resume Next
        If obj Is Nothing Then
            lclConnections(idx).Con = Nothing
        Else
            lclConnections(idx).Con = obj
        End If
    End Sub

    ''' <summary>
    ''' Copies the valve data, the source data, the outlet link and the inlet pipes from From. The
    ''' name goes through the property so the key is refreshed. Errors skip only the failing
    ''' statement.
    ''' </summary>
    Public Sub Copy(ByRef From As clsPsv)
        On Error GoTo Err0
        Dim CopyFrom As clsPsv
        Dim NumInPipes As Integer
        Dim NewPipe As clsInletPipe
        CopyFrom = From
        Me.itemName = CopyFrom.itemName
        lclLocation = CopyFrom.Location
        ' Fills this valve's existing source-data object rather than taking From's reference.
        lclSourceData.Copy(From.SourceData)
        lclMAWP = CopyFrom.MAWP
        lclDiameter = CopyFrom.Diameter
        lclValveArea = CopyFrom.ValveArea
        lclValveCount = CopyFrom.ValveCount
        lclValveType = CopyFrom.ValveType
        lclMechPres = CopyFrom.MechPres
        lclOrifice = CopyFrom.Orifice
        IsentropicCalc = CopyFrom.IsentropicCalc
        'CONS
        lclConnections(0).Con = CopyFrom.ConObject(0)
        lclConnections(0).Idx = CopyFrom.ConIndex(0)
        ' Pipes already present, including the one added by the constructor, are cleared first.
        ' Anything beyond three is dropped by AddInletPipe.
        Me.ClearInletPipes()
        NumInPipes = From.InletPipesCount()
        For i As Integer = 0 To NumInPipes - 1
            ' Each inlet pipe is rebuilt as a new object field by field, so changes to one valve's
            ' pipes do not reach the other's.
            NewPipe = New clsInletPipe
            NewPipe.Length = From.GetInletPipe(i).Length
            NewPipe.Elevation = From.GetInletPipe(i).Elevation
            NewPipe.Material = From.GetInletPipe(i).Material
            NewPipe.Roughness = From.GetInletPipe(i).Roughness
            NewPipe.Nominal = From.GetInletPipe(i).Nominal
            NewPipe.Schedule = From.GetInletPipe(i).Schedule
            NewPipe.Internal = From.GetInletPipe(i).Internal
            NewPipe.Thickness = From.GetInletPipe(i).Thickness
            NewPipe.Koffset = From.GetInletPipe(i).Koffset
            NewPipe.Kmultiply = From.GetInletPipe(i).Kmultiply
            Me.AddInletPipe(NewPipe)
        Next
        CopyFrom = Nothing
        Exit Sub
Err0:
        Resume Next
    End Sub


    ''' <summary>
    ''' Delegates teardown to the shared routine and ignores errors.
    ''' </summary>
    Public Sub Destroy()
        On Error Resume Next
        modIface.DestroyObject(Me)
    End Sub

    Public Function ItemType() As Integer
        On Error Resume Next
        ItemType = ObjectTypeConstants.objReliefValve
    End Function


    ''' <summary>
    ''' Clears this valve's choke flag before the source pressure calculation runs, so no earlier
    ''' value carries into this pass. The valve count goes to that calculation.
    ''' </summary>
    Public Function Pressure() As Boolean
        Solver.GetChokeStatusTracker().SetChoke(ViewName, False)
        Return SourcePressure(Me, lclValveCount)
    End Function

    Public Function TestBalanceConvergant() As Boolean
        On Error Resume Next
        TestBalanceConvergant = SourceTestBalanceConvergant(Me)
    End Function

    Public Sub TestPressure()
        On Error Resume Next
    End Sub

    ''' <summary>
    ''' The Analysed guard and the flag being set before the walk continues into the outlet pipe
    ''' stop the walk if it comes back to this valve. The valve joins the sequence list and leaves
    ''' the candidate list by name. If the outlet is not a pipe, the cast and the call fail, and
    ''' both errors are ignored.
    ''' </summary>
    Public Sub AddToAnalysis(ByRef AllowTee As Boolean)
        On Error Resume Next
        Dim Pipe As clsPipe
        If Analysed Then Exit Sub
        Pipe = CType(lclConnections(0).Con, clsPipe)
        Analysed = True
        Solver.AllSeq.Add(Me, vbNullString)
        Solver.posnodes.Remove(Me.itemName)
        Pipe.AddToAnalysis(AllowTee)
    End Sub


    'MODEL THE PSV WITH A NODE BETWEEN THE PIPE AND PSV AND ADD IN THE RELIEFTHROUGH LINK:
    '  NEEDS WORK IF APPLICABLE
    Public Sub SetNoTouch()
        'USED TO DETERMINE IF THE PRESSURE OF S PSV BECOMES KNOWN BEFORE
        'IT IS ACTUALLY BALANCED. WE DON'T WANT THIS.
        ' THIS IS NOT USED SO FAR SO JUST PASS THRU
    End Sub

    Public Sub clsUnitOp_AddToAnalysis(ByRef AllowTee As Boolean) Implements IUnitOp.AddToAnalysis
        AddToAnalysis(AllowTee)
    End Sub

    Public Function clsUnitOp_AllPresKnown() As Boolean Implements IUnitOp.AllPresKnown
        Return AllPresKnown()
    End Function

    Public Sub clsUnitOp_ConClear(ByRef ObjectName As String) Implements IUnitOp.ConClear
        ConClear(ObjectName)
    End Sub

    Public Sub clsUnitOp_ConKill(ByRef Name As String) Implements IUnitOp.ConKill
        ConKill(Name)
    End Sub

    Public Sub clsUnitOp_ConSet(Index As Integer, ByRef Item As IUnitOp, ItemIndex As Integer) Implements IUnitOp.ConSet
        ConSet(Index, Item, ItemIndex)
    End Sub

    Public Sub clsUnitOp_ConSetObject(idx As Integer, ByRef obj As IUnitOp) Implements IUnitOp.ConSetObject
        ConSetObject(idx, obj)
    End Sub

    Public Sub clsUnitOp_Destroy() Implements IUnitOp.Destroy
        Destroy()
    End Sub

    ''' <summary>
    ''' A source reports no flow relation through this call and returns NullI.
    ''' </summary>
    Private Function clsUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
        Return NullI
    End Function

    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        Return ItemType()
    End Function

    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        Return Pressure()
    End Function

    ''' <summary>
    ''' A source is never a tear point here, so this returns False.
    ''' </summary>
    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
        Return False
    End Function

    'added an unused public function to satisfy polymorphic calls in clssolver.vb -> SetUnitOps() (7/1/14)
    Public Function clsUnitOp_TestBalanceConvergant() As Boolean Implements IUnitOp.TestBalanceConvergant
        Return TestBalanceConvergant()
    End Function


    Public Function clsUnitOp_TestBalanceLoop() As Short Implements IUnitOp.TestBalanceLoop
        Return TestBalanceLoop()
    End Function

    Public Sub clsUnitOp_TestPressure() Implements IUnitOp.TestPressure
        TestPressure()
    End Sub

    ''' <summary>
    ''' Reports the current scenario's Ignored value.
    ''' </summary>
    Public Function Ignored() As Short Implements IUnitOp.Ignored
        Return SourceData.Ignored
    End Function

    ''' <summary>
    ''' A source has no inputs: the first call after BalanceLoopDone is reset writes the attached
    ''' pipe end as Balance does and returns True. Later calls return False.
    ''' </summary>
    Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop
        If BlDone Then Return False
        ' Only a SourceBalance result of 1 counts as done. Any other result leaves BlDone False,
        ' so a later call tries again.
        If SourceBalance(Me, True) <> 1 Then Return False
        BlDone = True
        Return True
    End Function
    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        Return Balance(LoopFlag)
    End Function


    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetEquationCoefficients
        On Error Resume Next
        SetEquationCoefficients(NZ, a, b)

    End Sub

    ''' <summary>
    ''' Writes one coefficient in row Seq, on the connected object's Seq variable: +1 when attached
    ''' at end 0, otherwise -1. NZ advances past it. The right-hand side is the molar flow plus
    ''' ZeroSourceKludge. For example, MassFlow 3600, MolWt 18 and HeaderVapourFraction 0.5 give 0.5
    ''' × 3600 / 18 = 100, plus the kludge term. The row number itself does not advance here.
    ''' </summary>
    Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)

        'this is a junction point which operates differently than pipe and node.
        'the first segment of the pipe or node at the junction point has the same
        'info in it as the junction point. both have the same pressure,enthalpy,
        'comp. However, since they are the same, we don't want to define equations for
        'both points, just for one, specifically, the one with a sequence number
        '(1st seg of pipe). Both will show up as possible junction points BUT ONLY ONE OF THE
        ' has a sequence number.
        On Error Resume Next
        Dim direction As Double

        ' End index 0 on the connected object counts as flow in. Any other end counts as flow out.
        If lclConnections(0).Idx = 0 Then
            direction = 1 'IN
        Else
            direction = -1 'OUT
        End If
        With a(NZ)
            .equation = Seq '(pipe eqn=seq) means at segment = 0
            'Use the CONNECTED PIPE/NODE INDICE SINCE THE ITEM AND THED CONNECTED
            'PIPE ARE CONSTRAINED TO HAVE THE SAME PRESSURE:
            .Variable = lclConnections(0).Con.Seq
            .value = direction
        End With
        NZ += 1S
        ' An ignored source is still solved when the solver includes ignored sources, but it
        ' contributes only the kludge term.
        If Solver.CalcIgnoredSources = 1 And SourceData.Ignored = 1 Then
            b(Seq) = Solver.ZeroSourceKludge
        ElseIf SourceData.HeaderVapourFraction = NullD Or Solver.vle = 0 Then
            b(Seq) = SourceData.MassFlow / SourceData.MolWt + Solver.ZeroSourceKludge
        Else
            b(Seq) = SourceData.HeaderVapourFraction * SourceData.MassFlow / SourceData.MolWt + Solver.ZeroSourceKludge
        End If
    End Sub


    ''' <summary>
    ''' Writes a coefficient of 1 in row ne, on the connected object's SeqNode variable, with the
    ''' source molecular weight as the right-hand side. The header vapour value is used when it is
    ''' known and the vle setting is on. Unlike the flow equation, this routine advances both NZ and
    ''' ne.
    ''' </summary>
    Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
        On Error GoTo Err0
        With a(NZ)
            .equation = ne
            .Variable = lclConnections(0).Con.SeqNode
            .value = 1.0#
        End With
        NZ += 1S
        If SourceData.HeaderVapourMolWt = NullD Or Solver.vle = 0 Then
            b(ne) = SourceData.MolWt
        Else
            b(ne) = SourceData.HeaderVapourMolWt
        End If
        ne += 1S
        Exit Sub
Err0:
        Resume Next
    End Sub

    Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next
        SetMwEquationCoefficients(ne, NZ, a, b)
    End Sub


    ''' <summary>
    ''' A source adds no partial equations, so NZ and ne are returned unchanged.
    ''' </summary>
    Public Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetPartialEquationCoefficients
    End Sub

    ''' <summary>
    ''' Delegates to the shared routine with this valve.
    ''' </summary>
    Public Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        modIface.PropagatePressureFlag(Me)
    End Sub

#End Region
#End Region

End Class
