''' <summary>
''' Declares the plain record types that carry preference, component, solver and element inputs,
''' plus two option enums and a callback interface for status and message output. The structures
''' hold only public fields and no behaviour. SourceCommon copies FnetActXInletPipeData into a
''' clsInletPipe in NewInletPipe and FNetActXSourceInputData onto clsSourceData in SetSourceData,
''' renaming most fields on the way. Array fields are Nothing until sized, which SetSourceData
''' checks for CompValues. ICallBack's StatusUpdate and MessageUpdate take the same argument shapes
''' as the calls of those names in SourceCommon.
''' </summary>
Public Enum AIVFlowBasisType
    Rated = 0
    Required = 1
End Enum

''' <summary>
''' -1 is kept for an unknown location, so the four named locations take 0 to 3.
''' </summary>
Public Enum ChokeType
    UnknownChokeType = -1
    ExternalPipeEndChoke = 0
    InternalBodyChoke = 1
    InletLineChoke = 2
    SourceChoke = 3
End Enum

''' <summary>
''' Dim inside a structure declares a public field; nothing here validates values, so zero and
''' Nothing defaults stand until a writer sets them.
''' </summary>
Public Structure FNetActXPrefInputData
    Dim DefaultMaterial As Short
    Dim DefaultSsRoughness As Double
    Dim DefaultCsRoughness As Double
    Dim ShowTotalPressure As Short
    Dim ViewPhaseProperties As Short
    Dim AutoFlashSources As Short
    Dim BadMillerK As Double
    Dim MillerMode As Short
End Structure

Public Structure FNetActXComponentInputData
    '.dat file structure for component data import
    Dim Type As String
    Dim MolWt As Double
    Dim StdDensity As Double
    Dim Nbp As Double
    Dim pcrit As Double
    Dim Tcrit As Double
    Dim Vcrit As Double
    Dim Vchar As Double
    Dim Ha As Double
    Dim Hb As Double
    Dim Hc As Double
    Dim Hd As Double
    Dim He As Double
    Dim Hf As Double
    Dim S As Double
    Dim Omega As Double
    Dim OmegaSrk As Double
    Dim WatsonK As Double
    Dim ViscA As Double
    Dim ViscB As Double
End Structure

''' <summary>
''' Switches are held as Short or Integer codes, except the AIV enable flags, which are Boolean.
''' AIVFlowBasis is a plain Integer, so it accepts any value, not only the two AIVFlowBasisType
''' members.
''' </summary>
Public Structure FNetActXSolverInputData
    Dim AmbientTemperature As Double
    Dim AtmosphericPressure As Double
    Dim WindSpeed As Double
    Dim EnableHeatTransfer As Short
    Dim RadiativeExternal As Short
    Dim MaxSystemVelocity As Double
    Dim UseKineticEnergy As Short
    Dim IgnoreSepKineticEnergy As Short
    Dim KineticEnergyBasis As Short
    Dim CalculationMode As Short
    Dim FunctionalMode As Short
    Dim CalcIgnoredSources As Short
    Dim MABPForInactiveValves As Short
    Dim CheckChokedFlow As Short
    Dim UseRatedFlow As Short
    Dim UseRatedFlowForNodes As Short
    Dim UseRatedFlowForInlet As Short
    Dim WarnPressureBasis As Integer
    Dim VLEMeth As Integer
    Dim EnthalpyMethod As Integer
    Dim VLESourceOutletTemp As Integer
    Dim EnthalpySourceOutletTemp As Integer
    Dim HorizontalCalcMethod As Integer
    Dim InclinedCalcMethod As Integer
    Dim VerticalCalcMethod As Integer
    Dim Elements As Integer
    Dim FrictionFactorMethod As Integer
    Dim PayneCorrForBB As Integer
    Dim WarnPresDropFailure As Short
    Dim WarnHeatBalanceFailure As Short
    Dim WarnPhysPropFailure As Short
    Dim PressureTolProperty As Double
    Dim PressureTolUnitOp As Double
    Dim PressureTolLoop As Double
    Dim LoopMassTolerance As Double
    Dim PropIterationLimit As Short
    Dim LoopIterationLimit As Short
    Dim DamperProps As Double
    Dim DamperLoops As Double
    Dim LoopMethod As Short
    Dim StructuralAnalyser As Integer
    Dim EchoLoops As Short
    Dim KeepBad As Short
    Dim UpdateEstimates As Short
    Dim IgnoreZeroLengthPipe As Short
    Dim InitialPressure As Double
    Dim LengthMultiplier As Double
    Dim IgnoreKEforVelInit As Short
    Dim IterationsInitVel As Integer
    Dim EnableAIVCalculation As Boolean
    Dim IsEnergyInstituteAIV As Boolean
    Dim AIVMixedPhaseSourceOption As Short
    Dim AIVVaporFractionOption As Short
    Dim AIVVaporFractionLimit As Double
    Dim AIVFlowBasis As Integer 'AIVFlowBasisType option Rated (== 0) ,AIVFlowBasisType option Required (== 1)
End Structure

''' <summary>
''' NewInletPipe reads each field once, renaming PipeIntDiameter to Internal and the fitting loss
''' fields to Kmultiply and Koffset.
''' </summary>
Public Structure FnetActXInletPipeData
    Dim PipeLength As Double
    Dim PipeElevation As Double
    Dim PipeNominalDiameter As String
    Dim PipeSchedule As String
    Dim PipeIntDiameter As Double
    Dim PipeMaterial As Short
    Dim PipeRoughness As Double
    Dim PipeFittingLossMult As Double
    Dim PipeFittingLossOff As Double
End Structure

Public Structure FNetActXConnectorInputData
    Dim Name As String
    Dim Location As String
    Dim Ignored As Short
    Dim Angle As Double
    Dim Length As Double
    Dim LossMethod As Short
    Dim Isothermal As Short
    Dim TwoPhase As Short
    Dim SwageMethod As Short
    Dim CompressibleTransition As Double
    Dim CustomAIVAttenuation As Double
End Structure

Public Structure FNetActXPipeInputData
    Dim Name As String
    Dim Location As String
    Dim Ignored As Short
    Dim IsTailpipe As Short
    Dim Length As Double
    Dim Elevation As Double
    Dim Material As Short
    Dim Roughness As Double
    Dim ThermalConductivity As Double
    Dim NominalDiameter As String
    Dim Schedule As String
    Dim InternalDiameter As Double
    Dim WallThickness As Double
    Dim CustomAIVAttenuation As Double
    Dim LengthMultiplier As Double
    Dim FittingLossMultiply As Double
    Dim FittingLossConstant As Double
    Dim FittingRoughness As Double
    Dim ExternalMedium As Short
    Dim AmbientTemperature As Double
    Dim ExternalMediumVelocity As Double
    Dim HeatTransferEnabled As Short
    Dim ExtRadiativeHTC As Short
    Dim Emissivity As Double
    Dim ElementsForQ As Short
    Dim InsulationDescription As String
    Dim InsulationThickness As Double
    Dim InsulationThermCond As Double
    Dim OutletTemperature As Double
    Dim ExternalDuty As Double
    Dim VLEMethodForPipe As Integer
    Dim Horizontal As Integer
    Dim Inclined As Integer
    Dim Vertical As Integer
    Dim Elements As Short
    Dim FrictionFactor As Integer
    Dim StaticHeadContribution As Short
    Dim DampingFactor As Double
    Dim PayneCorrForBB As Integer
    Dim CannotTear As Short
    Dim Estimate As Double
    Dim MaxStep As Double
    Dim MaxFlow As Double
    Dim MinFlow As Double
End Structure

''' <summary>
''' SetSourceData reads every field; assigning this structure copies CompValues as a reference, so
''' two copies share one array.
''' </summary>
Public Structure FNetActXSourceInputData
    Dim Ignored As Short
    Dim CompBasis As Short
    ''' <summary>
    ''' Left Nothing, SetSourceData keeps the existing composition, basis and MolWt; otherwise
    ''' CompBasis is shifted by fntCompBasis.fntMoles to the engine basis before loading.
    ''' </summary>
    Dim CompValues() As Double
    Dim Contingency As Short
    Dim ReliefPressure As Double
    Dim TemperatureSpec As Double
    Dim TemperatureSpecType As Short
    ''' <summary>
    ''' Stored as PresAllow, which SourcePressure compares with the static or total flange pressure
    ''' to flag over-pressure.
    ''' </summary>
    Dim MABP As Double
    Dim OutTemperatureSpec As Double
    ''' <summary>
    ''' Divided by the composition MolWt to give the molar flow SourceBalance writes to the pipe
    ''' end.
    ''' </summary>
    Dim MassFlow As Double
    ''' <summary>
    ''' Left at NOT_DEFINED_VALUE, SourceBalance uses the pipe end's own mass flow as its rated
    ''' flow.
    ''' </summary>
    Dim RatedMassFlow As Double
    Dim VLEMeth As Short
    Dim LossMethod As Short
    Dim IsothermalPressDrop As Short
    Dim TwoPhaseCorrection As Short
    ''' <summary>
    ''' Stored as Incomp; SourcePressure takes the ideal inlet model only when this equals
    ''' EnumVLEIncomp_SourceSizeChange under size-change loss.
    ''' </summary>
    Dim SwageMethod As Short
    Dim CompressibleTransition As Double
    Dim SizingMethod As Short
    Dim SizingBackPressure As Double
    Dim HemCd As Double
    Dim HemCdLiq As Double
    Dim Kb As Double
    Dim RuptureDisk As Boolean
    ''' <summary>
    ''' Left at NullD, SourceBalance sends the whole mass flow; otherwise only this fraction of it.
    ''' </summary>
    Dim HdrVapFraction As Double
    ''' <summary>
    ''' Used as the pipe-end molecular weight only when set and VLE is on.
    ''' </summary>
    Dim HdrVapMolWt As Double
    Dim IsenTropicEfficiency As Double
    Dim IsChoked As Boolean
End Structure

Public Structure FNetActXTipInputData
    Dim Name As String
    Dim Location As String
    Dim Ignored As Short
    Dim Diameter As Double
    Dim UseCurves As Short
    Dim LossCoefficient As Double
    Dim CoefficientBasis As Short
    Dim Isothermal As Short
    Dim ReferenceTemp As Double
    Dim ExtrapolatePressureCorrect As Short
    Dim ExtrapolateMolWt As Short
    Dim ExtrapolateFlow As Short
End Structure

Public Structure FNetActXTeeInputData
    Dim Name As String
    Dim Location As String
    Dim Ignored As Short
    Dim Angle As Short
    Dim Body As Integer
    Dim LossMethod As Short
    Dim MillerChartExtrapolate As Short
    Dim ConnectorIfIncomplete As Short
    Dim IsothermalPressureDrop As Short
    Dim SwageTwoPhase As Short
    Dim SwageMethod As Short
    Dim SwageCompTransition As Double
    Dim SwageBodyDimension As Short
    Dim CustomAIVAttenuation As Double
End Structure

Public Structure FNetActXHorSepInputData
    Dim Name As String
    Dim Location As String
    Dim Ignored As Short
    Dim Diameter As Double
    Dim LiquidLevel As Double
    Dim LossMethod As Short
    Dim Isothermal As Short
    Dim SwageTwoPhase As Short
    Dim SwageMethod As Short
    Dim SwageCompressibleTransition As Double
    Dim BodyDimension As Short
    Dim NoVapCompBasis As Short
    ''' <summary>
    ''' Array field, Nothing until a writer sizes it.
    ''' </summary>
    Dim NoVapCompValues() As Double
End Structure

Public Structure FNetActXVertSepInputData
    Dim Name As String
    Dim Location As String
    Dim Ignored As Short
    Dim Diameter As Double
    Dim LossMethod As Short
    Dim Isothermal As Short
    Dim SwageTwoPhase As Short
    Dim SwageMethod As Short
    Dim SwageCompressibleTransition As Double
    Dim NoVapCompBasis As Short
    Dim NoVapCompValues() As Double
End Structure


Public Structure FNetActXOrificeInputData
    Dim Name As String
    Dim Location As String
    Dim Ignored As Short
    Dim Diameter As Double
    Dim UpstreamDiameterRatio As Double
    Dim DownstreamDiameterRatio As Double
    Dim LossMethod As Short
    Dim Isothermal As Short
    Dim SwageTwoPhase As Short
    Dim SwageMethod As Short
    Dim SwageCompressibleTrans As Double
    Dim CustomAIVAttenuation As Double
End Structure

Public Structure FNetActXControlVlvInputData
    Dim Name As String
    Dim Location As String
    Dim FlangeDiameter As Double
    Dim CustomAIVAttenuation As Double
    ''' <summary>
    ''' The count is stored apart from the InletPipes array, so a writer sets both; NewInletPipe
    ''' turns one entry into a clsInletPipe.
    ''' </summary>
    Dim InletPipesCount As Short
    Dim InletPipes() As FnetActXInletPipeData
End Structure

Public Structure FNetActXReliefVlvInputData
    Dim Name As String
    Dim Location As String
    Dim MAWP As Double
    Dim FlangeDiameter As Double
    Dim Orifice As String
    Dim ValveCount As Short
    Dim ValveType As Short
    Dim MechanicalPressure As Double
    Dim CustomAIVAttenuation As Double
    Dim UseIsenTropic As Short
    ''' <summary>
    ''' Same count-and-array pair as in the control valve record.
    ''' </summary>
    Dim InletPipesCount As Short
    Dim InletPipes() As FnetActXInletPipeData
End Structure

Public Structure FNetActXBleedInputData
    Dim Name As String
    Dim Location As String
    Dim Ignored As Short
    Dim OfftakeMultiplier As Double
    Dim OfftakeOffset As Double
    Dim OfftakeMinimum As Double
    Dim OfftakeMaximum As Double
    Dim BleedPressureDrop As Double
    Dim CustomAIVAttenuation As Double
End Structure


'Defined Callback from ZenviDex to Process to allow ZenviDex to update Process UI panels
Public Interface ICallBack
    Sub StatusUpdate(ByRef Panel As Short, ByRef Msg As String)
    Sub MessageUpdate(ByRef MsgType As Short, ByRef MsgCategory As String, ByRef Msg As String)
    Sub TraceUpdate(ByRef Msg As String)
    Function GetFrameworkCurrentScenarioName() As String
End Interface
