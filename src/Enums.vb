Option Explicit On

''' <summary>
''' The class holds only nested enumerations and no state of its own, so callers always qualify
''' them, as in Enums.fntCalcMode.fntDesign.
''' </summary>
Public Class Enums

    ''' <summary>
    ''' Members from sbCurrentAction to sbSizingStatus form a contiguous range from 0 to 3, while
    ''' sbStatus and sbMode sit below it at -2 and -1.
    ''' </summary>
    Public Enum StatusPanelIndex
        sbStatus = -2
        sbMode = -1
        sbCurrentAction = 0
        sbInnerLoopStatus = 1
        sbOuterLoopStatus = 2
        sbSizingStatus = 3
    End Enum

    Public Enum fntCalcMode
        fntRate = 0
        fntDesign = 1
        fntDebottleneck = 2
    End Enum

    ''' <summary>
    ''' fmtMolWt keeps its fmt prefix, unlike the other members, and takes 0, the first value of the
    ''' set.
    ''' </summary>
    Public Enum fntCompBasis
        fmtMolWt = 0
        fntMoles = 1
        fntMass = 2
    End Enum

    Public Enum fntContingency
        fntOperating = 0
        fntFire = 1
    End Enum

    Public Enum fntEngineStatus
        fntHasNoError = 0
        fntHasError = 1
    End Enum

    ''' <summary>
    ''' fntPengRobinson and fntSRK are 1 and 2 here and also in fntVleMethod, so those two methods
    ''' carry the same numbers in both enums, while 0 and 3 name different methods in each.
    ''' </summary>
    Public Enum fntEnthMethod
        fntIdealGas = 0
        fntPengRobinson = 1
        fntSRK = 2
        fntLeeKesler = 3
    End Enum

    ''' <summary>
    ''' fntUnknown is 0, so a variable of this type left at its default value reads as unknown
    ''' rather than as any real regime.
    ''' </summary>
    Public Enum fntFlowRegime
        fntUnknown = 0
        fntSinglePhase = 1
        fntDispersed = 2
        fntBubble = 3
        fntSlug = 4
        fntStartified = 5
        fntWave = 6
        fntAnnular = 7
        fntSegregated = 8
        fntDistributed = 9
        fntIntermittent = 10
        fntTransition = 11
        fntMist = 12
    End Enum

    ''' <summary>
    ''' fntOverall is 0, so an unassigned phase variable defaults to the overall fluid.
    ''' </summary>
    Public Enum fntFluidPhase
        fntOverall = 0
        fntVapour = 1
        fntLightLiquid = 2
        fntHeavyLiquid = 3
        fntMixedLiquid = 4
    End Enum

    ''' <summary>
    ''' Here total pressure is 0 and static pressure is 1, the reverse of NodeStatisPressureBasis,
    ''' so converting between the two enums by numeric value swaps their meaning.
    ''' </summary>
    Public Enum fntKbasis
        fntTotalPressure = 0
        fntStaticPressure = 1
    End Enum

    ''' <summary>
    ''' Values 0 and 1 match fntEnergyKineticVelocity and fntEnergyKineticZero; fntEnergyKinetic
    ''' adds a third basis at 2.
    ''' </summary>
    Public Enum fntKeBasis
        fntInletVelocity = 0
        fntZeroVelocity = 1
    End Enum

    Public Enum fntLoopSolver
        fntNewton = 0
        fntBroyden = 1
        fntConvergent = 2
        fntConjugateGradient = 3
        fntQuasiNewton = 4
        fntOneStep = 5
    End Enum

    Public Enum fntMsgType
        fntError = 0
        fntWarning = 1
        fntMessage = 2
    End Enum

    ''' <summary>
    ''' fntBranch, fntExtraInlet and fntExtraOutlet all equal 2. They name the same third connector,
    ''' so code that branches on this value cannot tell them apart.
    ''' </summary>
    Public Enum fntNodeEnd
        fntUpstream = 0
        fntDownstream = 1
        fntBranch = 2
        fntExtraInlet = 2
        fntExtraOutlet = 2
    End Enum

    ''' <summary>
    ''' These values match fntUpstream and fntDownstream in fntNodeEnd, so pipe ends and node ends
    ''' can be compared by value.
    ''' </summary>
    Public Enum fntPipeEnd
        fntUpstream = 0
        fntDownstream = 1
    End Enum

    Public Enum fntPipeMaterial
        fntCarbonSteel = 0
        fntStainlessSteel = 1
    End Enum

    Public Enum fntPresDropMethod
        fntIsothermalGas = 0
        fntAdiabaticGas = 1
        fntBeggsAndBrill = 2
        fntDukler = 3
        fntOrkisewski = 4
        fntLockhart = 5
        fntBeggsNoAcc = 6
        fntBeggsHomogeneous = 7
    End Enum

    Public Enum fntPsvType
        fntBalanced = 0
        fntConventional = 1
        fntPilot = 2
    End Enum

    Public Enum fntScenarioMode
        fntCurrent = 0
        fntAll = 1
        fntSelected = 2
    End Enum

    Public Enum fntTeeAngle
        fntTee30 = 0
        fntTee45 = 1
        fntTee60 = 2
        fntTee90 = 3
    End Enum

    ''' <summary>
    ''' These values match the first three members of fntNodeEnd.
    ''' </summary>
    Public Enum fntTeeEnd
        fntUpstream = 0
        fntDownstream = 1
        fntBranch = 2
    End Enum

    Public Enum fntTempSpec
        fntActual = 0
        fntSuperHeat = 1
        fntSubCool = 2
    End Enum

    ''' <summary>
    ''' The 22 members run from 0 to 21 with no gaps, so a value can index an array of 22 entries
    ''' directly.
    ''' </summary>
    Public Enum fntUnitType
        fntDimensionless = 0
        fntLength = 1
        fntMass = 2
        fntTime = 3
        fntTemperature = 4
        fntSmallLength = 5
        fntMassFlow = 6
        fntVolumeFlow = 7
        fntPressure = 8
        fntDensity = 9
        fntVelocity = 10
        fntEnergy = 11
        fntEnthalpy = 12
        fntConductivity = 13
        fntEntropy = 14
        fntHeatCapacity = 15
        fntArea = 16
        fntVolume = 17
        fntNoise = 18
        fntHtc = 19
        fntMolarFlow = 20
        fntHTRate = 21
    End Enum

    ''' <summary>
    ''' -32767 is the marker used throughout for an unset value, including connector indices,
    ''' component properties and curve points. Tests compare against it exactly, so any other value
    ''' counts as set.
    ''' </summary>
    Public Enum fntVariableStatus
        fntUnknownValue = -32767
    End Enum

    Public Enum fntVleMethod
        fntCompressibleGas = 0
        fntPengRobinson = 1
        fntSRK = 2
        fntVapourPressure = 3
    End Enum

    ''' <summary>
    ''' fntNo is 0, so the default value of this type reads as No.
    ''' </summary>
    Public Enum fntYesNo
        fntNo = 0
        fntYes = 1
    End Enum

    ''' <summary>
    ''' Values start at 10, not 0.
    ''' </summary>
    Public Enum fntSolverWarning
        fnwDeltaPInput = 10
        fnwHeatBalanceFailure = 11
        fnwPhysPropFailure = 12
    End Enum

    Public Enum fntEnergyKinetic
        fntEnergyKineticVelocity = 0
        fntEnergyKineticZero = 1
        fntEnergyKineticDiameter = 2
    End Enum

    Public Enum NodeStatisPressureBasis
        StaticPressure = 0
        TotalPressure = 1
    End Enum

    ''' <summary>
    ''' EntStdInputNo, EntStaticPressure and EntIgnNo all equal 0, and EntIgnYes and
    ''' EnumPipeLoss_SizeChangeLoss both equal 1, so a stored value cannot show which of these
    ''' members produced it.
    ''' </summary>
    Public Enum EnterpriseConstants
        EntStdInputNo = 0
        EntStaticPressure = 0
        EntIgnNo = 0
        EntIgnYes = 1
        EnumPipeLoss_SizeChangeLoss = 1
        EnumVLEIncomp_SourceSizeChange = 4
    End Enum

    ''' <summary>
    ''' StoppedState and CantSolve share -2, and NoLoop and BadStartState share -3. ConvergedState
    ''' is the only non-negative value, so a test for less than zero matches every other state.
    ''' </summary>
    Public Enum SolverStates
        ConvergedState = 0
        IterateState = -1
        StoppedState = -2
        CantSolve = -2
        NoLoop = -3
        BadStartState = -3
        LocalMinState = -4
    End Enum

    ''' <summary>
    ''' StandardSolver is 0 and is therefore the default mode.
    ''' </summary>
    Public Enum SolutionModes
        StandardSolver = 0
        ExtendedSolver = 1
    End Enum

End Class
