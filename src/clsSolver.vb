Option Strict Off
Option Explicit On

Imports ZenviDex.Enums

Partial Public Class clsSolver

    ' #Region " Module level Analyses "
    Public Sanity As Collection 'to hold any data problem identified
    Public SolverEquations As Collection
    Public SolverVariables As Collection


    'Misc setup data:
    Public AllScenarios As Short 'Flag: 0 = Disabled; 1 = Enabled

    'Global property data:
    Public AmbientTemperature As Double 'Degrees C
    Public AtmosphericPressure As Double 'bar Abs
    'Engine global flags:
    Public CheckChoke As Short 'Flag: 0 = Disabled; 1 = Enabled
    Public Choke As Integer 'Identifies type of properties required for gas phase.
    'Principal subsetts: (Can't be changed while the engine is running.)
    Public EchoLoops As Short  'Whether summary info on loop analyses written to Sanity.
    Public HeatTransfer As Short 'Heat Transfer Options Available
    Public RadiativeExternal As Short 'Flag for radiative external
    Public Mode As Short 'Specify if running in rating or sizing mode
    Public FunctionMode As Short 'Flag: 0 = Sizing; 1 = Rating
    Public RatedFlow As Short 'Flag identifying if rated flow is being used
    'Uses BaseFlow & HoldFlow data to replace the measured mass flow of the rating scenarios
    'If available. Slightly different in that source nodes can be set to take their flow.
    Public RatedFlowNodes As Short 'Flag: 0 = Disabled; 1 = Enabled
    Public RatedFlowInlet As Short 'Flag: 0 = Disabled; 1 = Enabled
    Public InletFlowCheck As Double 'Percentage above which overrides RatedFlowInlet
    Public vle As Integer
    Public VLESourceOutletTemp As Integer 'Flash Calc or Same as Source
    Public Enthalpy As Integer 'Global data for Calculate Gas Enthalpy and Bubble Point
    Public EnthalpySourceOutletTemp As Integer 'Flash Calc or Same as Source
    Public Horizontal As Integer 'Calculates default outlet temperature to include heat transfer.
    Public Inclined As Integer
    Public Vertical As Integer
    Public Elements As Integer 'Default number of elemnts for pipe subdivisions
    Public FrictionFactor As Integer 'Identifies method used for calculating friction factor
    Public PayneCorrForBB As Integer
    ''' <summary>
    ''' Holds indices 0 to 17, matching the loops in Class_Initialize_Renamed and Copy. Warning
    ''' throws for any other index.
    ''' </summary>
    Private lclWarning(17) As Short
    Private lclMinTemp(1) As Double
    Private lclMaxTemp(1) As Double
    ''' <summary>
    ''' mat must be 0 or 1, the bounds of lclMinTemp and lclMaxTemp.
    ''' </summary>
    Public Property MinTemp(ByVal mat As Short) As Double 'Minimum temperature for gas PVT calculations
        Get
            Return lclMinTemp(mat)
        End Get
        Set(ByVal Value As Double)
            lclMinTemp(mat) = Value
        End Set
    End Property
    ''' <summary>
    ''' As the default property, solver(0) reads MaxTemp(0).
    ''' </summary>
    Default Public Property MaxTemp(ByVal mat As Short) As Double 'Maximum temperature for gas PVT calculations
        Get
            Return lclMaxTemp(mat)
        End Get
        Set(ByVal Value As Double)
            lclMaxTemp(mat) = Value
        End Set
    End Property
    Public Property Warning(ByVal Index As Integer) As Short
        Get
            Return lclWarning(Index)
        End Get
        Set(ByVal Value As Short)
            lclWarning(Index) = Value
        End Set
    End Property
    'Linepack calcualtions:
    Public WindSpeed As Double
    'PHA 2 calcs:
    Public LengthMultiplier As Double
    'Engine variables:
    Public ReadOnly Property EngineStatus() As fntEngineStatus
        Get
            Return mEngineStatus
        End Get
    End Property

    Public Active As Boolean 'Set to true while any analyses or calculations are being performed.

    Public LoopMethod As Short
    Public InitPres As Double 'Starting pressure used for pressure profile estimations in rating
    Public HeatBalIter As Integer 'Number of iterations spent carrying out heat balances within one properties iteration.
    Public AllowIt As Boolean 'Flag if can carry out properties calculations while...
    'Insisting on convergence of an inner loop.
    Public UpdateEstimates As Short 'Will update any scenario if the flow changes during calculations.
    Public IgnoreZeroLengthPipe As Short 'Use to sort out calculation order problnms. Default = NO
    Public TighterChoke As Integer
    Public LoopAnalyser As Integer 'Used to perform pressure balance in a loop:
    Public CalcIgnoredSources As Short 'Flag: 1 = True;  0 = False. Updates ignored source with properties.
    Public MABPForInactiveValves As Short 'Flag: 0 = Disabled; 1 = Enabled.
    Public IgnoreSourceSizeChangeWhenSizing As Short  'Flag: 0 = Disabled; 1 = Enabled.
    Public InitSizeMethod As Short 'Flag: 0 = Users Description; 1=Fixed; 2 = Calc
    Public PresTolProperties As Double         'Convergence tolerance in Pascal (Pa)
    Public PresTolUnitOps As Double
    Public PresTolLoops As Double
    Public MassTol As Double   '1 kg/hr //Mass error tolerance
    Public IterationsProperties As Short         'When calculating properties, dont ever perform more than this number of iterations
    Public IterationsLoops As Short
    Public DamperProperties As Double         'Relaxation factor of 1 = True Newton-Raphson
    Public DamperLoops As Double
    Public ZeroSourceKludge As Double 'Force single source system and zero source pressures to slowly transition into a linepack calculation
    '                                  'Rather than reliant upon the transfer from dump to pressure specified sources.
    Public DumbUser As Boolean
    Public UseKineticEnergy As Short
    Public KineticEnergyBasis As Short
    Public IgnoreSepKineticEnergy As Short
    Public KeepBad As Short
    Public IsRunning As Boolean
    Public GaugeInletCheck As Short
    Public Bouncer As Short
    Public SourceFlag As Boolean
    Public WarnPressureBasis As Integer
    Public MaxVelPossible As Double
    Public IgnoreKEforVelInit As Short
    Public IterationsInitVel As Integer

    'Setup Data Held in the Solver

    Public AIVVaporFractionOption As AIVVaporFractionEnum
    Public PropIter As Short
    Public PresIter As Short

    Public AllSeq As Collection 'New sequence order of program.

    Public Algorithm As Short

    Public pospipes As Collection
    Public posnodes As clsUnitOps '                   'Possible calculation path.

    Public DidRecycle As Boolean  'Used by stage 2 to tell if stage one iterated, as a recycle.

    Public PenaltyCurrent As Double                  'Used to help move to choke solution in properties solution.

    Private Minimisation As Boolean
    Private NoPoint() As Boolean
    Private IsLoopCalc() As Boolean
    Private BadSepCount() As Short
    Private LoopCount() As Short

    Private CalcSeqs() As Collection
    Private PresSeqs() As Collection
    Private TearNodess() As Collection
    Private TearPipess() As Collection
    Private InEnds() As clsNumericCollection
    Private TearEnds() As clsNumericCollection
    Private BalEnds() As clsNumericCollection

    Private BalanceError As Double      'Used to detect when the newton-raphson algorithm is at a minimum. (Local or global?)
    Public InJacobian As Boolean 'Flag to qualify when and how the source pressures can change.
    Private NastyJacobian As Boolean 'Flag if are having to deal with a messed up jacobian.
    Private GradCalc As Boolean  'Set to stop energy recalculations while doing Jacobians

    Public Solver As ISolver 'This identifies which solver to use for any given calculation.

    Public TearNodeList As Collection
    Public TearNodes As Collection 'Collection of all nodes which are tear points.
    Private NewTearNodes As Collection 'Temorary tear nodes for when are performing minimisations.
    Private OldTearNodes As Collection        'Accepted tear nodes.
    Private TearPipes As Collection ' Collection of all tear pipes in the system.
    Private CalcSeq As Collection 'Address of unit operations in current solution order.
    Private NewSeq As Collection 'Used for loop resolution
    Private PresSeq As Collection 'Sequence for calculating pressure profile.
    Private CompletedPressures As Boolean
    Public LoopWithSeparators As Boolean
    Private TotalSeps As Integer

    Private Fvec() As Double          'Objective Function
    Private NN As Integer 'Dimension of newton-raphson matrix
    Private CausedRecycle As Boolean       'Was a recycle in the system
    Private Const Ver As Integer = 22

    Private mDisposed As Boolean
    Private mHasRecycle As Boolean
    Private mEngineStatus As fntEngineStatus
    Private mChokeStatusTracker As ChokeStatusTracker
    Private mAIVFlowBasis As AIVFlowBasisType

    Public IsAIVCalculationEnabled As Boolean
    Public IsEnergyInstituteAIV As Boolean
    Public AIVMixedPhaseSourceOption As AIVMixedPhaseSourceEnum
    Public AIVVaporFractionLimit As Double

    'End Region

    Private Sub Class_Initialize_Renamed()

        'Default solver setup data.
        On Error Resume Next

        ' The solver keeps a back reference to this object.
        Solver = New ISolver
        Solver.SolverRef = Me

        'Misc setup data:
        AllScenarios = 0
        EchoLoops = 0
        CheckChoke = 1
        InitPres = 1.01325

        ' Each tighter tolerance is derived from the one before, so the order matters: 0.01, then
        ' 0.001 for unit ops, then 0.0001 for properties. Copy transfers all three separately, so
        ' this 10:1 ratio only holds for the defaults.
        PresTolLoops = 0.01
        PresTolUnitOps = 0.1 * PresTolLoops
        PresTolProperties = 0.1 * PresTolUnitOps
        MassTol = 1

        IterationsProperties = 25
        IterationsLoops = 500
        DamperProperties = 1
        DamperLoops = 1

        'Global property data:
        AtmosphericPressure = 1.01325
        AmbientTemperature = 15

        'Engine global flags:
        Mode = 0
        RatedFlow = 0
        RatedFlowNodes = 0
        RatedFlowInlet = 0
        InletFlowCheck = 3
        HeatTransfer = 0
        RadiativeExternal = 0
        vle = 0
        VLESourceOutletTemp = 1
        Enthalpy = 0
        EnthalpySourceOutletTemp = 1
        Horizontal = 0
        Inclined = 0
        Vertical = 0
        Elements = 10
        FrictionFactor = 1
        Choke = 0

        ' Index 0 and index 1 are the two temperature ranges read through MinTemp and MaxTemp: -29
        ' to 400 and -69 to 500.
        lclMinTemp(0) = -29
        lclMaxTemp(0) = 400
        lclMinTemp(1) = -69
        lclMaxTemp(1) = 500

        WindSpeed = 10
        LengthMultiplier = 1

        Dim i As Integer
        For i = 0 To 17
            lclWarning(i) = 0
        Next

        Active = False
        LoopMethod = 0
        UpdateEstimates = 0
        LoopAnalyser = 1
        CalcIgnoredSources = 0
        IgnoreSourceSizeChangeWhenSizing = 1
        InitSizeMethod = 0
        MABPForInactiveValves = 0
        UseKineticEnergy = 0
        KineticEnergyBasis = 0
        IgnoreSepKineticEnergy = 1
        KeepBad = 0
        GaugeInletCheck = 0
        WarnPressureBasis = 0

        mChokeStatusTracker = New ChokeStatusTracker
        mAIVFlowBasis = AIVFlowBasisType.Rated
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Settings not listed here, such as Algorithm, Bouncer, MaxVelPossible, IterationsInitVel and
    ''' the AIV vapour-fraction options, keep their current values. If From is Nothing, every line
    ''' fails and is skipped, so nothing changes.
    ''' </summary>
    Public Sub Copy(ByRef From As clsSolver)

        'A routine to allow users to change solver setup data within an open case.

        On Error Resume Next

        With From
            'Misc setup data:
            Me.AllScenarios = .AllScenarios

            'Local variables:
            Me.EchoLoops = .EchoLoops
            Me.CheckChoke = .CheckChoke
            Me.LoopMethod = .LoopMethod

            Me.PresTolLoops = .PresTolLoops
            Me.PresTolUnitOps = .PresTolUnitOps
            Me.PresTolProperties = .PresTolProperties
            Me.MassTol = .MassTol

            Me.CalcIgnoredSources = .CalcIgnoredSources
            Me.IgnoreSourceSizeChangeWhenSizing = .IgnoreSourceSizeChangeWhenSizing
            Me.InitSizeMethod = .InitSizeMethod
            Me.MABPForInactiveValves = .MABPForInactiveValves
            Me.LoopAnalyser = .LoopAnalyser

            Me.IterationsProperties = .IterationsProperties
            Me.IterationsLoops = .IterationsLoops
            Me.DamperProperties = .DamperProperties
            Me.DamperLoops = .DamperLoops

            'Global property data:
            Me.AmbientTemperature = .AmbientTemperature
            Me.AtmosphericPressure = .AtmosphericPressure
            Me.WindSpeed = .WindSpeed
            Me.LengthMultiplier = .LengthMultiplier

            'Engine global flags:
            Me.Mode = .Mode
            Me.RatedFlow = .RatedFlow
            Me.RatedFlowNodes = .RatedFlowNodes
            Me.RatedFlowInlet = .RatedFlowInlet
            Me.InletFlowCheck = .InletFlowCheck
            Me.HeatTransfer = .HeatTransfer
            Me.RadiativeExternal = .RadiativeExternal
            Me.vle = .vle
            Me.VLESourceOutletTemp = .VLESourceOutletTemp
            Me.Enthalpy = .Enthalpy
            Me.EnthalpySourceOutletTemp = .EnthalpySourceOutletTemp
            Me.Horizontal = .Horizontal
            Me.Inclined = .Inclined
            Me.Vertical = .Vertical
            Me.Elements = .Elements
            Me.FrictionFactor = .FrictionFactor
            Me.Choke = .Choke

            Me.lclMinTemp(0) = .MinTemp(0)
            Me.lclMaxTemp(0) = .MaxTemp(0)
            Me.lclMinTemp(1) = .MinTemp(1)
            Me.lclMaxTemp(1) = .MaxTemp(1)
            Dim i As Integer
            For i = 0 To 17
                Me.lclWarning(i) = .Warning(i)
            Next
            Me.InitPres = .InitPres
            Me.UpdateEstimates = .UpdateEstimates
            Me.UseKineticEnergy = .UseKineticEnergy
            Me.KineticEnergyBasis = .KineticEnergyBasis
            Me.IgnoreSepKineticEnergy = .IgnoreSepKineticEnergy
            Me.KeepBad = .KeepBad
            Me.GaugeInletCheck = .GaugeInletCheck
            Me.WarnPressureBasis = .WarnPressureBasis

            ' AIV related
            Me.IsAIVCalculationEnabled = .IsAIVCalculationEnabled
            Me.IsEnergyInstituteAIV = .IsEnergyInstituteAIV

        End With
    End Sub
    ''' <summary>
    ''' pospipes, posnodes and postears are replaced with new collections. The parameters share
    ''' names with the class fields, so only the caller's variables receive them.
    ''' </summary>
    Public Sub EliminateDeadObjects(ByRef pospipes As Collection, ByRef posnodes As clsUnitOps, ByRef postears As clsUnitOps, ByRef badops As Collection)
        On Error Resume Next

        'This efficient (?) procedure takes a flowsheet which was probably created in C++ style and
        'deals with unit operations and pipes which do not influence the calculations.

        'It also needs to deal with ignored objects.
        Dim j As Integer
        Dim conobj As Object
        Dim k As Integer
        Dim i As Integer
        Dim l As Integer
        ' Nodes take indices 0 to Nodes.Count-1 and pipes follow. With no nodes and no pipes the
        ' array is empty and every loop is skipped.
        Dim ObjectUniverse As Integer = (Nodes.Count + Pipes.Count)
        Dim ConMet As Integer
        Dim ConCut As Integer
        Dim SrcNo As Integer
        Dim ob As clsPipe
        Dim SeeProcess As Integer
        Dim op As IUnitOp
        Dim objUniverse() As ObjectAnalysisStatus = New ObjectAnalysisStatus(ObjectUniverse - 1) {}
        Dim PressureKounter As Integer
        Dim ODData As String

        'Set the navigating elements to inital conditions:
        For j = 0 To ObjectUniverse - 1
            objUniverse(j).Initialize()
        Next

        'Create object universe collection
        For j = 0 To Nodes.Count - 1
            objUniverse(j).Excluded = False
            ' An ignored source counts as ignored only while CalcIgnoredSources is disabled, so
            ' neighbours are not cut for touching it when ignored sources are being calculated.
            If (Nodes(j + 1).ItemType() = ObjectTypeConstants.objReliefValve) Or (Nodes(j + 1).ItemType() = ObjectTypeConstants.objControlValve) Then
                If CalcIgnoredSources = Enums.fntYesNo.fntNo Then
                    objUniverse(j).Ignored = Nodes((j + 1)).SourceData.Ignored
                Else
                    objUniverse(j).Ignored = False
                End If
            Else
                objUniverse(j).Ignored = Nodes((j + 1)).Ignored
            End If
            objUniverse(j).obj = Nodes((j + 1))
            objUniverse(j).ObjType = Nodes((j + 1)).ItemType()
            objUniverse(j).ConCount = Nodes((j + 1)).ConCount
            objUniverse(j).SeePressure = False
        Next
        For j = Nodes.Count To ObjectUniverse - 1
            ' Zero-based pipe index. The collection itself is one-based, hence the +1.
            SrcNo = CInt(j - Nodes.Count)
            objUniverse(j).Excluded = False
            objUniverse(j).Ignored = Pipes(SrcNo + 1).Ignored
            objUniverse(j).obj = Pipes(SrcNo + 1)
            ' fntunknownType marks pipes, and the result loops use it to tell pipes from nodes.
            objUniverse(j).ObjType = ObjectTypeConstants.ObjPipe
            ' A pipe always has two ends.
            objUniverse(j).ConCount = 2
            objUniverse(j).SeePressure = False
        Next

        ' ConMade counts only the connections that are not Nothing. Where it ends up below
        ' ConCount, an end is unconnected, and the sweep below uses that to cut the object.
        For j = 0 To ObjectUniverse - 1
            objUniverse(j).ConMade = 0
            For k = 0 To objUniverse(j).ConCount - 1
                conobj = objUniverse(j).obj.ConObject(k)
                If conobj IsNot Nothing Then
                    For l = 0 To ObjectUniverse - 1
                        If conobj Is objUniverse(l).obj Then
                            objUniverse(j).ConArray(objUniverse(j).ConMade) = l
                            GoTo a3
                        End If
                    Next
a3:
                    objUniverse(j).ConMade = objUniverse(j).ConMade + 1
                End If
            Next
        Next

        If badops.Count > 0 Then
            For j = 0 To ObjectUniverse - 1
                ODData = vbNullString
                ' A name missing from badops raises an error that On Error Resume Next skips,
                ' leaving ODData as set on the line above. Only objects whose itemName is a key in
                ' badops are excluded.
                ODData = badops(objUniverse(j).obj.itemName).itemName
                If Len(ODData) <> 0 Then
                    objUniverse(j).Excluded = True
                End If
            Next
        End If

        ' Exclusions spread along chains, so the sweep repeats until a full pass cuts nothing.
        ' Excluded objects are never revisited, so every repeat cuts at least one object and the
        ' loop ends within ObjectUniverse + 1 passes.
        Do
            ConCut = 0
            For j = 0 To ObjectUniverse - 1

                If Not objUniverse(j).Excluded Then        'Ignore it

                    If (objUniverse(j).ObjType = ObjectTypeConstants.objReliefValve) Or (objUniverse(j).ObjType = ObjectTypeConstants.objControlValve) Then

                        ' Same rule as when Ignored was filled: an ignored source stays in while
                        ' CalcIgnoredSources is enabled.
                        If (objUniverse(j).obj.SourceData.Ignored = Enums.fntYesNo.fntYes And CalcIgnoredSources = Enums.fntYesNo.fntNo) Then
                            objUniverse(j).Excluded = True
                            ConCut = ConCut + 1
                            GoTo a6
                        End If
                    Else
                        If (objUniverse(j).obj.Ignored = Enums.fntYesNo.fntYes) Then
                            objUniverse(j).Excluded = True
                            ConCut = ConCut + 1
                            GoTo a6
                        End If
                    End If

                    ' Objects with exactly three connections are junctions and survive while at
                    ' most one neighbour is cut. With ConMade = 3, one excluded branch leaves
                    ' ConMet = 1, which is not above 1, so the object is kept; two excluded
                    ' branches (2 > 1) cut it. Every other object needs all its slots connected
                    ' and no excluded or ignored neighbour.
                    If objUniverse(j).ConCount <> 3 Then
                        If objUniverse(j).ConCount <> objUniverse(j).ConMade Then
                            objUniverse(j).Excluded = True
                            ConCut = ConCut + 1
                        Else
                            For k = 0 To objUniverse(j).ConMade - 1
                                If objUniverse(objUniverse(j).ConArray(k)).Excluded Then
                                    objUniverse(j).Excluded = True
                                    ConCut = ConCut + 1
                                    GoTo a6
                                End If
                            Next
                            For k = 0 To objUniverse(j).ConMade - 1
                                If objUniverse(objUniverse(j).ConArray(k)).Ignored Then
                                    objUniverse(j).Excluded = True
                                    ConCut = ConCut + 1
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        If objUniverse(j).ConMade < 2 Then
                            objUniverse(j).Excluded = True
                            ConCut = ConCut + 1
                        Else
                            ConMet = 0
                            For k = 0 To objUniverse(j).ConMade - 1
                                If objUniverse(objUniverse(j).ConArray(k)).Excluded Then
                                    ConMet = ConMet + 1
                                End If
                            Next
                            If ConMet > objUniverse(j).ConMade - 2 Then
                                objUniverse(j).Excluded = True
                                ConCut = ConCut + 1
                            Else
                                ConMet = 0
                                For k = 0 To objUniverse(j).ConMade - 1
                                    If objUniverse(objUniverse(j).ConArray(k)).Ignored Then
                                        ConMet = ConMet + 1
                                    End If
                                Next
                                If ConMet > objUniverse(j).ConMade - 2 Then
                                    objUniverse(j).Excluded = True
                                    ConCut = ConCut + 1
                                End If
                            End If
                        End If
                    End If
                    'Source nodes should be excluded
                End If
a6:
            Next
        Loop While ConCut > 0

        For i = 0 To ObjectUniverse - 1

            ' Only plain nodes that are still included seed the pressure analysis. Anything not
            ' reachable from one of them is dropped from the result below.
            If objUniverse(i).ObjType = ObjectTypeConstants.objTip And Not objUniverse(i).Excluded Then
                objUniverse(i).SeePressure = True
            End If
        Next

        'Eliminating objects which do not see pressures.
        'Have the starting points for pressure analysis.
        'look to see if objects see pressures
        Do
            SeeProcess = CInt(0)
            For i = 0 To ObjectUniverse - 1
                If Not objUniverse(i).SeePressure Then
                    If Not objUniverse(i).Excluded Then
                        For j = 0 To objUniverse(i).ConMade - 1
                            If objUniverse(objUniverse(i).ConArray(j)).SeePressure Then
                                objUniverse(i).SeePressure = True
                                SeeProcess = SeeProcess + 1
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Loop While SeeProcess > 0  'System is NOT circular.

        ' Only included objects that see pressure get CanCalc set here. Objects that are left out
        ' keep their previous CanCalc.
        posnodes = Nothing
        posnodes = New clsUnitOps
        For i = 0 To ObjectUniverse - 1
            If Not objUniverse(i).Excluded And objUniverse(i).SeePressure And objUniverse(i).ObjType <> ObjectTypeConstants.ObjPipe Then
                op = objUniverse(i).obj
                op.CanCalc = True
                posnodes.Add(op, op.itemName)
            End If
        Next

        pospipes = Nothing
        pospipes = New Collection
        ' The itemName is the key. A second pipe with the same name makes Add fail, the error is
        ' skipped, and that pipe is left out.
        For i = 0 To ObjectUniverse - 1
            If Not objUniverse(i).Excluded And objUniverse(i).SeePressure And objUniverse(i).ObjType = ObjectTypeConstants.ObjPipe Then
                ob = objUniverse(i).obj
                ob.CanCalc = True
                pospipes.Add(ob, ob.itemName)
            End If

        Next

        postears = Nothing
        postears = New clsUnitOps
        ' Only the node range is scanned. An add/delete or transmit node becomes a tear point only
        ' when all three of its neighbours see pressure.
        For i = 0 To Nodes.Count - 1
            If Not objUniverse(i).Excluded And objUniverse(i).SeePressure And _
                (objUniverse(i).ObjType = ObjectTypeConstants.objTee Or objUniverse(i).ObjType = ObjectTypeConstants.objHsep) Then
                PressureKounter = 0
                For j = 0 To objUniverse(i).ConMade - 1
                    If objUniverse(objUniverse(i).ConArray(j)).SeePressure Then
                        PressureKounter = PressureKounter + 1
                    End If
                Next
                If PressureKounter = 3 Then
                    postears.Add(objUniverse(i).obj, objUniverse(i).obj.itemName)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the source property calculations and then the rating calculation of each selected scenario.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartMe(Optional ByRef DonePrompt As Boolean = True, Optional ByRef RefreshTopology As Boolean = True)

        Dim tim2 As Double
        Dim tim1 As Double
        Dim msg As String
        Dim psd As Boolean
        Dim p As clsPipe
        'Start the show.

        On Error Resume Next

        ' OLE Automation dates are in days, and the date is added so a run that spans midnight
        ' still gives a positive duration. A difference of 0.0005 days is 0.0005 × 86400 = 43.2 s.
        tim1 = TimeOfDay.ToOADate + Today.ToOADate
        ' Re-entry guard: nothing runs while the filer or this solver is already active.
        If Filer.Active Or Active Then

        Else

            IsRunning = True
            Cooperate()

            Dim Scen As clsScenario
            Active = True

            If Active = True Then
                PreProcess()
                'True Initializations:
                Dim i As Short
                Dim Prcy As clsSourceData
                ' When enabled, the sources of every selected scenario are recalculated. Otherwise
                ' only the sources on the current nodes are.
                If AllScenarios >= Enums.fntYesNo.fntYes Then
                    Dim PEFError As Boolean
                    ' Each Initialise that returns True is matched by exactly one Terminate, which
                    ' is why psd is checked before terminating.
                    psd = modPhysProp.Initialise(False)
                    For Each Scen In Scenarios
                        If Scen.DoMe Then
                            'Get initial properties
                            i = 0
                            StatusUpdate(i, Trim(Scen.itemName))

                            For Each Prcy In Scen.SourceData
                                Dim src As clsSourceData = Prcy
                                PEFError = False
                                Dim ErrorLogs As Boolean = False
                                src.Calculate(ErrorLogs, False, PEFError)
                                ' Fittings are initialised and terminated around each inlet
                                ' pressure-drop calculation.
                                modFittings.Initialise()
                                ErrorLogs = False
                                src.CalculateInletPresDrop(ErrorLogs, Nodes.OnKey(Prcy.Key), False)
                                modFittings.Terminate()
                                src = Nothing
                            Next Prcy
                        End If
                    Next Scen
                    If psd Then Call modPhysProp.Terminate()
                Else
                    Dim PEFError As Boolean
                    psd = modPhysProp.Initialise(False)
                    For Each Src As clsSource In Nodes.Sources
                        Prcy = Src.NodeObject.SourceData
                        With Prcy
                            Dim ys As Boolean = False
                            Dim ps As Boolean = False
                            PEFError = False
                            .Calculate(PEFError, ys, ps)
                        End With
                        modFittings.Initialise()
                        PEFError = False
                        Prcy.CalculateInletPresDrop(PEFError, Nodes.OnKey(Prcy.Key), False)
                        modFittings.Terminate()
                    Next
                    If psd Then Call modPhysProp.Terminate()
                End If


                'Then do calculations.
                psd = modPhysProp.Initialise(False)

                'Can I 'still' kill it here i.e. should I check for convergence?
                If RefreshTopology Then SetAllAnalyses()
                ' StopMe clears Active, so an abort during topology setup skips all calculations
                ' but still reaches the cleanup at ii.
                If Active = False Then GoTo ii

                ' Initialise fittings calcs
                modFittings.Initialise()

                'pre calculate in the order pspecified by user? / hydraulicly / or by whatever.
                For Each p In Pipes
                    p.PreCalculate()
                Next

                Dim Z As Integer, Sc As Integer
                ' Scenarios are rated only in Mode 0. In any other mode, only the pipe pre- and
                ' post-calculation passes run.
                If Mode = 0 Then

                    ' The current scenario is saved so it can be restored after the loop and on
                    ' abort.
                    Sc = Scenarios.Current
                    Z = 0
                    Dim bn As Boolean
                    Dim ConvergenceState As Boolean
                    Dim ConvergenceResult As Boolean
                    For Each Scen In Scenarios
                        If Scen.DoMe Then

                            'Solve one of the scenarios which are part of the case.
                            'Get the index FROM the selected scenario.
                            'Which scenario index because run B connects to run AT AND C connects to run AS.
                            ConvergenceState = True
                            ConvergenceResult = True
                            bn = RateIndexedScenario(Z, ConvergenceState, ConvergenceResult)
                            ' Dirty is cleared only when RateIndexedScenario returns True, so a
                            ' failed scenario stays marked for another run.
                            If bn Then Scen.Dirty = False
                            ' On abort, the current scenario is restored before the jump so the
                            ' selection is left as it was.
                            If Not Active Then Scenarios.Current = Sc : modFittings.Terminate() : GoTo ii
                        End If
                        ' Z follows each scenario's zero-based position, including the skipped
                        ' ones, so results line up with their scenario.
                        Z = Z + 1 'Increment this regardless. Useful for inserting results.
                    Next Scen

                    Scenarios.Current = Sc
                End If


                'Post calculate inverse in the same order.
                For Each p In Pipes
                    p.PostCalculate()
                Next

                'Terminate fittings calcs
                modFittings.Terminate()

                tim2 = TimeOfDay.ToOADate + Today.ToOADate()

                msg = "Calculation Time = " & ((tim2 - tim1) * 86400#) & " s"
                If DonePrompt Then TraceUpdate(msg)
            End If

ii:
            If psd Then Call modPhysProp.Terminate()

            ' Matches the SetAllAnalyses call made under the same flag.
            If RefreshTopology = True Then
                FreeAllAnalyses()
            End If

            ' Both the normal and the aborted paths clear these flags here. The guarded branch
            ' above leaves them untouched.
            Active = False
            IsRunning = False
        End If
    End Sub
    Public Sub StopMe()

        'Stop all solver(s) dead.
        On Error Resume Next

        ' StartMe checks this flag between steps and between scenarios, so the stop takes effect
        ' at its next check rather than at once.
        Active = False
        'Crash out any messy stuff (locks). Not worried about the numbers at the moment.
        mEngineStatus = fntEngineStatus.fntHasError

        InJacobian = False
        GradCalc = False

        CompletedPressures = False

        ' IsRunning is not cleared here. StartMe clears it when it unwinds.
        MessageUpdate(0, "Solver", "Calculation Aborted By User")

    End Sub

End Class
