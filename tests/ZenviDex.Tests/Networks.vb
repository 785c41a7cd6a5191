Imports ZenviDex
Imports ZenviDex.Enums

''' <summary>
''' Fills in components, pipes and sources through the public objects, as a client does, for the
''' tests that rate networks.
''' </summary>
Public Module Networks

    ''' <summary>
    ''' Sentinel for every input field the tests leave unset. After a run, a result the engine did
    ''' not compute reads back as this same value, so tests compare results against it; P2's mass
    ''' flow is one example, when an ignored source is not calculated.
    ''' </summary>
    Public Const Unknown As Double = -32767

    ''' <summary>Adds a component from its basic data; the engine estimates the rest.</summary>
    Public Sub AddComponent(app As ZenviDex.Application, id As Integer, name As String, molWt As Double, nbp As Double,
                            stdDensity As Double, tc As Double, pc As Double, omega As Double)
        ' The component is registered under both an id and a name, but the two calls below fetch
        ' it back by name, so the name passed here is the key for the rest of this method.
        app.Components.Add(id, name, False)
        ' Only the type and the seven arguments are filled in; every other property is set to
        ' Unknown so that EstimateUnknown has something to fill.
        Dim d As New FNetActXComponentInputData With {
            .Type = "HC", .MolWt = molWt, .Nbp = nbp, .StdDensity = stdDensity, .Tcrit = tc, .pcrit = pc, .Omega = omega,
            .Vcrit = Unknown, .Vchar = Unknown, .Ha = Unknown, .Hb = Unknown, .Hc = Unknown, .Hd = Unknown, .He = Unknown,
            .Hf = Unknown, .S = Unknown, .OmegaSrk = Unknown, .WatsonK = Unknown, .ViscA = Unknown, .ViscB = Unknown}
        app.Components.Item(name).SetInputData(d)
        ' Estimation runs after SetInputData, so it works on the record just stored, with its
        ' Unknown fields.
        app.Components.Item(name).EstimateUnknown()
    End Sub

    ''' <summary>Methane, ethane, propane and n-hexane.</summary>
    Public Sub AddHydrocarbons(app As ZenviDex.Application)
        ' Each Source call in these tests passes four mole values, one for each of the four
        ' components added here.
        AddComponent(app, 1, "Methane", 16.043, 111.66, 300, 190.56, 45.99, 0.011)
        AddComponent(app, 2, "Ethane", 30.07, 184.55, 356, 305.32, 48.72, 0.099)
        AddComponent(app, 3, "Propane", 44.097, 231.02, 507, 369.83, 42.48, 0.152)
        AddComponent(app, 4, "n-Hexane", 86.18, 341.88, 664, 507.6, 30.25, 0.301)
    End Sub

    ''' <summary>
    ''' The pipe must already be in app.Pipes, because it is fetched with Item and never added here;
    ''' GasTree adds P1 to P9 before calling this. tailPipe is passed through unchanged as
    ''' IsTailpipe.
    ''' </summary>
    Public Sub SetPipe(app As ZenviDex.Application, name As String, length As Double, internalDiameter As Double, Optional tailPipe As Short = 0)
        ' Roughness, wall thickness, emissivity and insulation are the same for every pipe, and
        ' the roughness matches the defaults GasTree sets in the preferences. Only the length, the
        ' internal diameter and the tail-pipe flag vary.
        Dim d As New FNetActXPipeInputData With {
            .Name = name, .IsTailpipe = tailPipe, .Length = length, .Roughness = 0.0457, .ThermalConductivity = 45, .NominalDiameter = "",
            .Schedule = "", .InternalDiameter = internalDiameter, .WallThickness = 7.11, .CustomAIVAttenuation = Unknown,
            .LengthMultiplier = Unknown, .FittingRoughness = 0.0457, .AmbientTemperature = Unknown,
            .ExternalMediumVelocity = Unknown, .Emissivity = 0.9, .InsulationDescription = "", .InsulationThermCond = 0.04,
            .OutletTemperature = Unknown, .VLEMethodForPipe = -1, .Horizontal = -1, .Inclined = -1, .Vertical = -1,
            .Elements = Unknown, .FrictionFactor = -1, .DampingFactor = Unknown, .Estimate = Unknown, .MaxStep = Unknown,
            .MaxFlow = Unknown, .MinFlow = Unknown}
        ' The whole record is replaced. A second call for the same pipe, as the tail-pipe test
        ' makes for P1, therefore resets every field to these values, not just the flag.
        app.Pipes.Item(name).SetInputData(d)
    End Sub

    ''' <summary>Solver settings as the engine starts with them; a test changes what it needs.</summary>
    Public Function Settings() As FNetActXSolverInputData
        ' A new object is built on each call, so a test that changes CalcIgnoredSources,
        ' UseRatedFlow or CalculationMode on its copy leaves other tests untouched. Fields not
        ' named here keep what the type gives them by default.
        Return New FNetActXSolverInputData With {
            .AmbientTemperature = 15, .AtmosphericPressure = 1.01325, .WindSpeed = 10, .MaxSystemVelocity = 1000,
            .IgnoreSepKineticEnergy = 1, .CheckChokedFlow = 1, .VLESourceOutletTemp = 1, .EnthalpySourceOutletTemp = 1,
            .Elements = 10, .FrictionFactorMethod = 1, .PressureTolProperty = 0.0001, .PressureTolUnitOp = 0.001,
            .PressureTolLoop = 0.01, .LoopMassTolerance = 1, .PropIterationLimit = 25, .LoopIterationLimit = 500,
            .DamperProps = 1, .DamperLoops = 1, .StructuralAnalyser = 1, .InitialPressure = 1.01325,
            .LengthMultiplier = 1, .IterationsInitVel = 10}
    End Function

    ''' <summary>A source record: mass flow (kg/h), relief pressure (bar), temperature (C), moles.</summary>
    Public Function Source(massFlow As Double, reliefPressure As Double, temperature As Double, ParamArray moles() As Double) As FNetActXSourceInputData
        ' MABP is taken as half the relief pressure: 12 bar gives 6. RatedMassFlow starts equal to
        ' MassFlow; a caller that wants them to differ overwrites it afterwards, as the tail-pipe
        ' test does with 30000.
        Return New FNetActXSourceInputData With {
            .CompBasis = fntCompBasis.fntMoles, .CompValues = moles, .ReliefPressure = reliefPressure,
            .TemperatureSpec = temperature, .MABP = reliefPressure / 2, .OutTemperatureSpec = temperature,
            .MassFlow = massFlow, .RatedMassFlow = massFlow, .VLEMeth = -1, .LossMethod = 1, .CompressibleTransition = 10,
            .HemCd = Unknown, .HemCdLiq = Unknown, .Kb = Unknown, .HdrVapFraction = Unknown, .HdrVapMolWt = Unknown,
            .IsenTropicEfficiency = Unknown, .SizingBackPressure = Unknown}
    End Function

    ''' <summary>An inlet line section: length (m) and internal diameter (mm).</summary>
    Public Function InletPipe(length As Double, internalDiameter As Double) As FnetActXInletPipeData
        ' Inlet sections use the same roughness as the network pipes.
        Return New FnetActXInletPipeData With {
            .PipeLength = length, .PipeIntDiameter = internalDiameter, .PipeRoughness = 0.0457,
            .PipeNominalDiameter = "", .PipeSchedule = ""}
    End Function

    ''' <summary>
    ''' The valve must already exist in app.ReliefValves. The section count is taken from the
    ''' ParamArray, so PSV1's two sections (2 m at 102.26 mm, then 1 m at 154.05 mm) give
    ''' InletPipesCount 2.
    ''' </summary>
    Public Sub SetReliefValve(app As ZenviDex.Application, name As String, flangeDiameter As Double, ParamArray inlet() As FnetActXInletPipeData)
        Dim d As New FNetActXReliefVlvInputData With {
            .Name = name, .MAWP = Unknown, .FlangeDiameter = flangeDiameter, .Orifice = "J", .ValveCount = 1,
            .MechanicalPressure = Unknown, .CustomAIVAttenuation = Unknown, .InletPipesCount = CShort(inlet.Length),
            .InletPipes = inlet}
        ' The same valve object later takes a source record through another SetInputData call.
        ' Geometry and source are therefore set separately, and neither record replaces the other.
        app.ReliefValves.Item(name).SetInputData(d)
    End Sub

    ''' <summary>
    ''' Works like SetReliefValve, but the control-valve record carries no orifice letter, valve
    ''' count or pressure fields.
    ''' </summary>
    Public Sub SetControlValve(app As ZenviDex.Application, name As String, flangeDiameter As Double, ParamArray inlet() As FnetActXInletPipeData)
        Dim d As New FNetActXControlVlvInputData With {
            .Name = name, .FlangeDiameter = flangeDiameter, .CustomAIVAttenuation = Unknown,
            .InletPipesCount = CShort(inlet.Length), .InletPipes = inlet}
        app.ControlValves.Item(name).SetInputData(d)
    End Sub

    ''' <summary>
    ''' A gas tree: PSV1 and PSV2 meet at tee T, then connector C, orifice OP, bleed B, drum VS and
    ''' drum HS, where control valve CV joins, and the header P9 ends at the tip. Every pipe runs
    ''' from its end 0 to its end 1 in the direction of flow.
    ''' </summary>
    Public Function GasTree(host As ICallBack) As ZenviDex.Application
        Dim app As New ZenviDex.Application
        ' The host is registered before any other setup, so anything the engine reports during the
        ' later runs reaches it; the tests read its Messages and hook its OnStatus.
        app.SetSolverCallback(host)
        ' ViewPhaseProperties 1 is what lets the result tests read per-phase density and
        ' composition.
        app.PreferencesRef.SetInputData(New FNetActXPrefInputData With {
            .ViewPhaseProperties = 1, .DefaultCsRoughness = 0.0457, .DefaultSsRoughness = 0.0457, .AutoFlashSources = 1})
        ' Components come first, so the four mole values in each source record refer to them.
        AddHydrocarbons(app)
        ' P1 to P9 are created empty; their geometry is set by SetPipe only after all the
        ' connections are made.
        For i = 1 To 9
            app.Pipes.Add("P" & i)
        Next
        app.ReliefValves.Add("PSV1") : app.ReliefValves.Add("PSV2") : app.ControlValves.Add("CV")
        app.Tees.Add("T") : app.Connectors.Add("C") : app.OrificePlates.Add("OP") : app.Bleeds.Add("B")
        app.VerticalSeparators.Add("VS") : app.HorizontalSeparators.Add("HS") : app.Tips.Add("TIP")
        ' Shorthand that returns pipe "P" & n, so P(3) is app.Pipes.Item("P3").
        Dim P = Function(n As Integer) app.Pipes.Item("P" & n)
        ' Node ends and pipe ends use separate enums. Each Connect call names the node's end, then
        ' the pipe, then which end of that pipe it meets.
        Const Up = fntNodeEnd.fntUpstream, Down = fntNodeEnd.fntDownstream, Branch = fntNodeEnd.fntBranch
        Const In0 = fntPipeEnd.fntUpstream, Out1 = fntPipeEnd.fntDownstream
        app.ReliefValves.Item("PSV1").Connect(Up, P(1), In0)
        app.ReliefValves.Item("PSV2").Connect(Up, P(2), In0)
        ' At the tee, P1 arrives on the run and P2 on the branch, and both leave through P3. The
        ' tests check this as mass(P1) + mass(P2) = mass(P3).
        app.Tees.Item("T").Connect(Up, P(1), Out1)
        app.Tees.Item("T").Connect(Branch, P(2), Out1)
        app.Tees.Item("T").Connect(Down, P(3), In0)
        app.Connectors.Item("C").Connect(Up, P(3), Out1)
        app.Connectors.Item("C").Connect(Down, P(4), In0)
        app.OrificePlates.Item("OP").Connect(Up, P(4), Out1)
        app.OrificePlates.Item("OP").Connect(Down, P(5), In0)
        app.Bleeds.Item("B").Connect(Up, P(5), Out1)
        app.Bleeds.Item("B").Connect(Down, P(6), In0)
        app.VerticalSeparators.Item("VS").Connect(Up, P(6), Out1)
        app.VerticalSeparators.Item("VS").Connect(Down, P(7), In0)
        app.HorizontalSeparators.Item("HS").Connect(Up, P(7), Out1)
        ' CV feeds P8, which enters HS at its branch, so HS mixes P7 and P8 into the header P9.
        app.ControlValves.Item("CV").Connect(Up, P(8), In0)
        app.HorizontalSeparators.Item("HS").Connect(Branch, P(8), Out1)
        app.HorizontalSeparators.Item("HS").Connect(Down, P(9), In0)
        app.Tips.Item("TIP").Connect(Up, P(9), Out1)
        For i = 1 To 9
            ' P9 is 200 m long and every other pipe 50 m. P1 and P2 have a 154.05 mm bore and P3
            ' to P9 a 254.51 mm bore; for example, i = 2 gives 50 m at 154.05 mm, and i = 9 gives
            ' 200 m at 254.51 mm.
            SetPipe(app, "P" & i, If(i = 9, 200, 50), If(i >= 3, 254.51, 154.05))
        Next
        ' The tip's diameter matches the header bore it closes.
        app.Tips.Item("TIP").SetInputData(New FNetActXTipInputData With {
            .Name = "TIP", .Diameter = 254.51, .LossCoefficient = 1, .ReferenceTemp = Unknown, .ExtrapolatePressureCorrect = 1})
        ' A 180 mm orifice in a 254.51 mm line; the choke test swaps this for 90 mm.
        app.OrificePlates.Item("OP").SetInputData(New FNetActXOrificeInputData With {
            .Name = "OP", .Diameter = 180, .UpstreamDiameterRatio = Unknown, .DownstreamDiameterRatio = Unknown,
            .LossMethod = 1, .SwageTwoPhase = 1, .SwageMethod = 1, .SwageCompressibleTrans = 10, .CustomAIVAttenuation = Unknown})
        ' With multiplier 0.1 and offset 0 the bleed takes a tenth of the flow, which the tree
        ' test checks as P6 carrying 0.9 times P5.
        app.Bleeds.Item("B").SetInputData(New FNetActXBleedInputData With {
            .Name = "B", .OfftakeMultiplier = 0.1, .OfftakeOffset = 0, .OfftakeMinimum = Unknown, .OfftakeMaximum = Unknown,
            .BleedPressureDrop = 0.01, .CustomAIVAttenuation = Unknown})
        SetReliefValve(app, "PSV1", 154.05, InletPipe(2, 102.26), InletPipe(1, 154.05))
        SetReliefValve(app, "PSV2", 154.05, InletPipe(3, 102.26))
        SetControlValve(app, "CV", 154.05, InletPipe(2, 102.26))
        app.ReliefValves.Item("PSV1").SetInputData(Source(20000, 12, 60, 0.85, 0.1, 0.05, 0))
        app.ReliefValves.Item("PSV2").SetInputData(Source(10000, 10, 40, 0.9, 0.1, 0, 0))
        ' Default flows give 20000 + 10000 = 30000 kg/h into P3, 0.9 × 30000 = 27000 after the
        ' bleed, and 27000 + 5000 = 32000 kg/h in P9, the figure the restart test expects.
        app.ControlValves.Item("CV").SetInputData(Source(5000, 8, 30, 1, 0, 0, 0))
        ' The network is returned with no solver settings applied and no run made; callers do
        ' both.
        Return app
    End Function

End Module
