''' <summary>
''' Wraps a clsSolver attached through SolverRef, so callers can copy input settings onto it, start
''' or halt a calculation, run topology analysis and read back status and choke results. SolverRef
''' must be set before the other members are used. Without it, the members guarded by On Error
''' Resume Next quietly do nothing, while SetInputData, EngineStatus, GetAllInvisibleChokeResults
''' and the ambient override raise. Start and RefreshTopologyAnalysis run only when valid() passes
''' and the solver is not already active, so a call made during a run is ignored.
''' </summary>
Public Class ISolver
        Private mySolver As clsSolver

        ''' <summary>
        ''' The engine calculating state flag
        ''' </summary>
    Public ReadOnly Property IsActive() As Boolean
            Get
                On Error Resume Next
                ' If mySolver is Nothing or reading Active fails, Resume Next skips the assignment
                ' and the property returns its default, False.
                IsActive = mySolver.Active
            End Get
        End Property

        ''' <summary>
        ''' Start Runs the solver attached to the solver activex
        ''' </summary>
        Public Sub Start(Optional ByRef Topology As Boolean = False)
            On Error Resume Next
            If valid() Then
                ' The Active check keeps a running calculation from being restarted; True and the
                ' ByRef Topology flag are passed straight to StartMe.
                If Not mySolver.Active Then
                    mySolver.StartMe(True, Topology)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Friend setter that attaches the solver; every other member except ClearProps and
        ''' SetScenarioBackPres reads mySolver, so this must run first.
        ''' </summary>
        Friend WriteOnly Property SolverRef() As clsSolver
            Set(ByVal Value As clsSolver)
                mySolver = Value
            End Set
        End Property

        ''' <summary>
        ''' Runs the topology analysis (for loops actribute in Flarenet network)
        ''' </summary>
        Public Sub RefreshTopologyAnalysis()
            On Error Resume Next
            If valid() Then
                If Not mySolver.Active Then Call mySolver.RefreshTopologyAnalysis()
            End If
        End Sub

        ''' <summary>
        ''' Stop halts a busy activex solver
        ''' </summary>
        Public Sub Halt()
            On Error Resume Next
            ' Halt has no valid() check; if no solver is attached, Resume Next makes the call do
            ' nothing.
            If mySolver.Active Then
                mySolver.StopMe()
            End If
        End Sub

        ''' <summary>
        ''' ClearProps causes all the current property information to be discarded
        ''' </summary>
        Public Sub ClearProps()
            On Error Resume Next
            ' Acts on modPhysProp rather than on mySolver, so it does not depend on SolverRef
            ' having been set; any error is ignored.
            Call modPhysProp.Terminate()
        End Sub

        Private Sub Class_Terminate_Renamed()
            mySolver = Nothing
        End Sub

        ''' <summary>
        ''' Copies the input fields onto the solver one at a time with no error handler, so a
        ''' failing assignment stops the copy part way and leaves the earlier fields applied.
        ''' </summary>
        Public Sub SetInputData(ByRef solverData As FNetActXSolverInputData)
            mySolver.AmbientTemperature = solverData.AmbientTemperature
            mySolver.AtmosphericPressure = solverData.AtmosphericPressure
            mySolver.WindSpeed = solverData.WindSpeed
            mySolver.HeatTransfer = solverData.EnableHeatTransfer
            mySolver.RadiativeExternal = solverData.RadiativeExternal
            mySolver.MaxVelPossible = solverData.MaxSystemVelocity
            mySolver.UseKineticEnergy = solverData.UseKineticEnergy
            mySolver.IgnoreSepKineticEnergy = solverData.IgnoreSepKineticEnergy
            mySolver.KineticEnergyBasis = solverData.KineticEnergyBasis
            mySolver.Mode = solverData.CalculationMode
            mySolver.FunctionMode = solverData.FunctionalMode
            mySolver.CalcIgnoredSources = solverData.CalcIgnoredSources
            mySolver.MABPForInactiveValves = solverData.MABPForInactiveValves
            mySolver.CheckChoke = solverData.CheckChokedFlow
            mySolver.RatedFlow = solverData.UseRatedFlow
            mySolver.RatedFlowNodes = solverData.UseRatedFlowForNodes
            mySolver.RatedFlowInlet = solverData.UseRatedFlowForInlet
            ' These two lines keep the rated-flow settings consistent after the copy. A RatedFlow
            ' of 0 clears RatedFlowNodes first, so the next check cannot switch RatedFlow back on.
            ' Otherwise a RatedFlowNodes of 1 sets RatedFlow to 1.
            If mySolver.RatedFlow = 0 Then mySolver.RatedFlowNodes = False
            If mySolver.RatedFlowNodes = 1 Then mySolver.RatedFlow = 1
            mySolver.WarnPressureBasis = solverData.WarnPressureBasis
            mySolver.vle = solverData.VLEMeth
            mySolver.Enthalpy = solverData.EnthalpyMethod
            mySolver.VLESourceOutletTemp = solverData.VLESourceOutletTemp
            mySolver.EnthalpySourceOutletTemp = solverData.EnthalpySourceOutletTemp
            mySolver.Horizontal = solverData.HorizontalCalcMethod
            mySolver.Inclined = solverData.InclinedCalcMethod
            mySolver.Vertical = solverData.VerticalCalcMethod
            mySolver.Elements = solverData.Elements
            mySolver.FrictionFactor = solverData.FrictionFactorMethod
            mySolver.PayneCorrForBB = solverData.PayneCorrForBB
            ' The three warning flags are stored by index into the solver's Warning property, one
            ' fntSolverWarning member each.
            mySolver.Warning(fntSolverWarning.fnwDeltaPInput) = solverData.WarnPresDropFailure
            mySolver.Warning(fntSolverWarning.fnwHeatBalanceFailure) = solverData.WarnHeatBalanceFailure
            mySolver.Warning(fntSolverWarning.fnwPhysPropFailure) = solverData.WarnPhysPropFailure
            mySolver.PresTolProperties = solverData.PressureTolProperty
            mySolver.PresTolUnitOps = solverData.PressureTolUnitOp
            mySolver.PresTolLoops = solverData.PressureTolLoop
            mySolver.MassTol = solverData.LoopMassTolerance
            mySolver.IterationsProperties = solverData.PropIterationLimit
            mySolver.IterationsLoops = solverData.LoopIterationLimit
            mySolver.DamperProperties = solverData.DamperProps
            mySolver.DamperLoops = solverData.DamperLoops
            mySolver.LoopMethod = solverData.LoopMethod
            mySolver.LoopAnalyser = solverData.StructuralAnalyser
            mySolver.EchoLoops = solverData.EchoLoops
            mySolver.KeepBad = solverData.KeepBad
            mySolver.UpdateEstimates = solverData.UpdateEstimates
            mySolver.IgnoreZeroLengthPipe = solverData.IgnoreZeroLengthPipe
            mySolver.InitPres = solverData.InitialPressure
            mySolver.LengthMultiplier = solverData.LengthMultiplier
            mySolver.IgnoreKEforVelInit = solverData.IgnoreKEforVelInit
            mySolver.IterationsInitVel = solverData.IterationsInitVel
            mySolver.IsAIVCalculationEnabled = solverData.EnableAIVCalculation
            mySolver.IsEnergyInstituteAIV = solverData.IsEnergyInstituteAIV
            mySolver.AIVMixedPhaseSourceOption = solverData.AIVMixedPhaseSourceOption
            mySolver.AIVVaporFractionOption = solverData.AIVVaporFractionOption
            mySolver.AIVVaporFractionLimit = solverData.AIVVaporFractionLimit
            mySolver.AIVFlowBasis = solverData.AIVFlowBasis
        End Sub

    ''' <summary>
    ''' Sets the pressure of the scenario named "Default Scenario" in the global Scenarios
    ''' collection, whichever scenario is active; mySolver is not touched.
    ''' </summary>
    Public Sub SetScenarioBackPres(ByVal scenBackPres As Double)
        Scenarios("Default Scenario").Pressure = scenBackPres
    End Sub

    Public Sub SetScenarioAmbientTemperatureOverride(ByVal scenAmbTemp As Double)
        ' Overwrites the same AmbientTemperature that SetInputData sets, so whichever call runs
        ' last decides the value.
        mySolver.AmbientTemperature = scenAmbTemp
    End Sub

    Public Function EngineStatus() As Enums.fntEngineStatus
        EngineStatus = mySolver.EngineStatus
    End Function

    Public Function GetAllInvisibleChokeResults() As List(Of ChokeResult)
        Return mySolver.GetChokeStatusTracker().getAllInvisibleChokes()
    End Function

End Class
