Option Strict On

Imports ZenviDex
Imports ZenviDex.Enums

''' <summary>
''' An example host of ZenviDex: creates the engine by its ProgId, hands in its callback and its
''' licence checker, builds a small gas network, rates one valve's inlet line and starts the solver.
''' </summary>
Module Program

    ''' <summary>
    ''' -32767 is the marker for an unknown value. It is passed for every input field left to the
    ''' engine, and results are compared with it to tell whether a rating ran.
    ''' </summary>
    Const Unknown As Double = -32767
    ''' <summary>
    ''' Results are read for this scenario name. It matches the name the callback returns from
    ''' GetFrameworkCurrentScenarioName, so the host and the engine refer to the same scenario.
    ''' </summary>
    Const Scenario As String = "Default Scenario"

    ''' <summary>
    ''' Returns 0 when every step completes and 1 when any step throws. A failure anywhere skips all
    ''' later steps, including the result cleanup calls.
    ''' </summary>
    Function Main() As Integer
        Try
            ' Late-bound creation through the ProgId, then a cast to the typed class. If the class
            ' is not registered, CreateObject throws and control goes straight to the Catch.
            Dim app = CType(CreateObject("ZenviDex.Application"), ZenviDex.Application)
            Console.WriteLine("Created ZenviDex.Application; scenarios: " & app.Scenarios.Count)
            Dim host As New ConsoleCallBack
            ' The callback is handed in before any solver work, so status, message and trace
            ' output from Solver.Start reach the console and are counted in host.Lines.
            app.SetSolverCallback(CType(host, ICallBack))
            app.SetInitialisationCallback(New Initialisation.LicenceChecker)
            Console.WriteLine("Handed in the callback and the licence checker (the stand-in refuses every query)")

            ' The arguments follow AddComponent's order: id, name, molecular weight, normal
            ' boiling point, standard density, critical temperature, critical pressure and
            ' acentric factor.
            AddComponent(app, 1, "Methane", 16.043, 111.66, 300, 190.56, 45.99, 0.011)
            AddComponent(app, 2, "Ethane", 30.07, 184.55, 356, 305.32, 48.72, 0.099)
            AddComponent(app, 3, "Propane", 44.097, 231.02, 507, 369.83, 42.48, 0.152)
            Console.WriteLine("Components: " & app.Components.Count)

            ' PSV1 -> P1 -> tee T (run), PSV2 -> P2 -> T (branch), T -> P3 -> TIP; every pipe runs
            ' from its end 0 to its end 1 in the direction of flow.
            AddPipe(app, "P1", 50, 154.05) : AddPipe(app, "P2", 50, 154.05) : AddPipe(app, "P3", 200, 254.51)
            ' PSV1 relieves 20000 kg/h at 12 bar and 60 C through two inlet sections of 2 m and 1
            ' m. Its mole fractions 0.85 + 0.1 + 0.05 sum to 1, in component order.
            AddReliefValve(app, "PSV1", 20000, 12, 60, {0.85, 0.1, 0.05}, InletPipe(2, 102.26), InletPipe(1, 102.26))
            ' PSV2 has a single 3 m inlet section and no propane. Its fractions 0.9 + 0.1 + 0 also
            ' sum to 1.
            AddReliefValve(app, "PSV2", 10000, 10, 40, {0.9, 0.1, 0}, InletPipe(3, 102.26))
            app.Tees.Add("T") : app.Tips.Add("TIP")
            ' The node slots are Up for a valve, the tip and the tee's run inlet, Branch for the
            ' tee's side inlet, and Down for the tee's outlet.
            Const Up = fntNodeEnd.fntUpstream, Down = fntNodeEnd.fntDownstream, Branch = fntNodeEnd.fntBranch
            Const End0 = fntPipeEnd.fntUpstream, End1 = fntPipeEnd.fntDownstream
            ' ITip.Connect raises an error when either the node slot or the pipe end is already
            ' taken, so each pipe end may be used only once. Here it is P1 and P2 from the valves
            ' to the tee, and P3 from the tee to the tip.
            app.ReliefValves.Item("PSV1").Connect(Up, app.Pipes.Item("P1"), End0)
            app.ReliefValves.Item("PSV2").Connect(Up, app.Pipes.Item("P2"), End0)
            app.Tees.Item("T").Connect(Up, app.Pipes.Item("P1"), End1)
            app.Tees.Item("T").Connect(Branch, app.Pipes.Item("P2"), End1)
            app.Tees.Item("T").Connect(Down, app.Pipes.Item("P3"), End0)
            app.Tips.Item("TIP").Connect(Up, app.Pipes.Item("P3"), End1)
            app.Tees.Item("T").SetInputData(New FNetActXTeeInputData With {
                .Name = "T", .Angle = CShort(fntTeeAngle.fntTee90), .LossMethod = 2, .SwageTwoPhase = 1, .SwageMethod = 1,
                .SwageCompTransition = 10, .CustomAIVAttenuation = Unknown})
            ' Tip SetInputData re-keys the tip by .Name and raises error 2504 when another node
            ' holds that name. Passing its own name "TIP" passes that check and keeps its place in
            ' the node order.
            app.Tips.Item("TIP").SetInputData(New FNetActXTipInputData With {
                .Name = "TIP", .Diameter = 254.51, .LossCoefficient = 1, .ReferenceTemp = Unknown, .ExtrapolatePressureCorrect = 1})
            ' These network-wide settings include 15 C ambient and 1.01325 bar, which is used for
            ' both atmospheric and initial pressure. The iteration limits are 25 for properties
            ' and 500 for loops, with pressure tolerances tightening from loop to unit operation
            ' to property.
            app.Solver.SetInputData(New FNetActXSolverInputData With {
                .AmbientTemperature = 15, .AtmosphericPressure = 1.01325, .WindSpeed = 10, .MaxSystemVelocity = 1000,
                .IgnoreSepKineticEnergy = 1, .CheckChokedFlow = 1, .VLESourceOutletTemp = 1, .EnthalpySourceOutletTemp = 1,
                .Elements = 10, .FrictionFactorMethod = 1, .PressureTolProperty = 0.0001, .PressureTolUnitOp = 0.001,
                .PressureTolLoop = 0.01, .LoopMassTolerance = 1, .PropIterationLimit = 25, .LoopIterationLimit = 500,
                .DamperProps = 1, .DamperLoops = 1, .StructuralAnalyser = 1, .InitialPressure = 1.01325,
                .LengthMultiplier = 1, .IterationsInitVel = 10})
            ' With the network above this prints 3 pipes, 2 relief valves, 1 tee and 1 tip.
            Console.WriteLine("Network: {0} pipes, {1} relief valves, {2} tee, {3} tip; solver settings set",
                              app.Pipes.Count, app.ReliefValves.Count, app.Tees.Count, app.Tips.Count)

            ' Rating an inlet line is not licence-gated. -32767 would mean the rating failed.
            Dim psv = app.ReliefValves.Item("PSV1")
            ' Only PSV1's inlet line is rated, from its two sections and its source data.
            psv.RateInletLine()
            ' Results are read between PreGetResultInitialize and PostGetResultCleanUp for the
            ' named scenario. The cleanup follows immediately after the read.
            psv.PreGetResultInitialize(Scenario)
            Dim dp = psv.InletLineResult()
            psv.PostGetResultCleanUp()
            ' An exact comparison works because -32767 is a whole number, which a Double holds
            ' exactly.
            If dp.TotalInletPipePresDrop = Unknown Then
                Console.WriteLine("PSV1 inlet line: the rating failed")
            Else
                Console.WriteLine("PSV1 inlet line: static dP {0:0.0000} bar, total dP {1:0.0000} bar, non-recoverable dP {2:0.0000} bar",
                                  dp.StaticInletPipePresDrop, dp.TotalInletPipePresDrop, dp.NonRecoverPresDrop)
            End If

            ' The network rating is behind the licence check, which the stand-in always refuses.
            app.Solver.Start(True)
            ' host.Lines counts all three callback kinds together, so it shows how much the engine
            ' reported during Start.
            Console.WriteLine("Solver.Start(True) returned; active: {0}; lines from the engine so far: {1}",
                              app.Solver.IsActive, host.Lines)
            ' A pipe's result record exists before any rating; its values stay -32767 until one runs.
            Dim pipe = app.Pipes.Item("P3")
            ' This uses the same initialise, read and clean-up bracket as the valve. The matching
            ' cleanup runs after either branch below.
            pipe.PreGetResultInitialize(Scenario)
            ' AndAlso reads MassFlow only when a result exists. PresStatic(1) is end 1, the outlet
            ' of P3, because pipes run from end 0 to end 1 in the flow direction.
            If pipe.hasResult() AndAlso pipe.MassFlow <> Unknown Then
                Console.WriteLine("P3: mass flow {0:0} kg/h, outlet pressure {1:0.0000} bar", pipe.MassFlow, pipe.PresStatic(1))
            Else
                Console.WriteLine("P3 has no computed result: no network rating ran (the licence was refused)")
            End If
            pipe.PostGetResultCleanUp()
            Return 0
        Catch ex As Exception
            ' In a Catch, Err.Number holds the caught exception's code, such as a
            ' vbObjectError-based code raised by the engine.
            Console.WriteLine("Error {0}: {1}", Err.Number, ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>A component from its basic data; the engine estimates the rest.</summary>
    Sub AddComponent(app As ZenviDex.Application, id As Integer, name As String, molWt As Double, nbp As Double,
                     stdDensity As Double, tc As Double, pc As Double, omega As Double)
        ' The component is added by id and name, then fetched by name, so names must be unique.
        app.Components.Add(id, name, False)
        Dim component = app.Components.Item(name)
        ' Only the seven basic properties are given. Every other field is the unknown marker,
        ' which EstimateUnknown then fills in.
        component.SetInputData(New FNetActXComponentInputData With {
            .Type = "HC", .MolWt = molWt, .Nbp = nbp, .StdDensity = stdDensity, .Tcrit = tc, .pcrit = pc, .Omega = omega,
            .Vcrit = Unknown, .Vchar = Unknown, .Ha = Unknown, .Hb = Unknown, .Hc = Unknown, .Hd = Unknown, .He = Unknown,
            .Hf = Unknown, .S = Unknown, .OmegaSrk = Unknown, .WatsonK = Unknown, .ViscA = Unknown, .ViscB = Unknown})
        ' This must follow SetInputData, because it estimates from the values just set.
        component.EstimateUnknown()
    End Sub

    ''' <summary>A carbon steel pipe: length (m) and internal diameter (mm).</summary>
    Sub AddPipe(app As ZenviDex.Application, name As String, length As Double, internalDiameter As Double)
        app.Pipes.Add(name)
        ' Roughness (0.0457 mm), wall thickness (7.11 mm) and insulation are fixed for every pipe.
        ' The nominal diameter and schedule are left empty, and the explicit internal diameter is
        ' given instead.
        app.Pipes.Item(name).SetInputData(New FNetActXPipeInputData With {
            .Name = name, .Length = length, .Roughness = 0.0457, .ThermalConductivity = 45, .NominalDiameter = "",
            .Schedule = "", .InternalDiameter = internalDiameter, .WallThickness = 7.11, .CustomAIVAttenuation = Unknown,
            .LengthMultiplier = Unknown, .FittingRoughness = 0.0457, .AmbientTemperature = Unknown,
            .ExternalMediumVelocity = Unknown, .Emissivity = 0.9, .InsulationDescription = "", .InsulationThermCond = 0.04,
            .OutletTemperature = Unknown, .VLEMethodForPipe = -1, .Horizontal = -1, .Inclined = -1, .Vertical = -1,
            .Elements = CShort(Unknown), .FrictionFactor = -1, .DampingFactor = Unknown, .Estimate = Unknown,
            .MaxStep = Unknown, .MaxFlow = Unknown, .MinFlow = Unknown})
    End Sub

    ''' <summary>An inlet line section: length (m) and internal diameter (mm).</summary>
    Function InletPipe(length As Double, internalDiameter As Double) As FnetActXInletPipeData
        ' This uses the same roughness as AddPipe, with an empty nominal diameter and schedule.
        Return New FnetActXInletPipeData With {
            .PipeLength = length, .PipeIntDiameter = internalDiameter, .PipeRoughness = 0.0457,
            .PipeNominalDiameter = "", .PipeSchedule = ""}
    End Function

    ''' <summary>
    ''' A J-orifice relief valve with its inlet line, and its source in the active scenario: mass flow
    ''' (kg/h), relief pressure (bar), temperature (C) and mole fractions.
    ''' </summary>
    Sub AddReliefValve(app As ZenviDex.Application, name As String, massFlow As Double, reliefPressure As Double,
                       temperature As Double, moles As Double(), ParamArray inlet() As FnetActXInletPipeData)
        app.ReliefValves.Add(name)
        Dim valve = app.ReliefValves.Item(name)
        ' InletPipesCount comes from the ParamArray length, so it always matches the array: 2 for
        ' PSV1 and 1 for PSV2.
        valve.SetInputData(New FNetActXReliefVlvInputData With {
            .Name = name, .MAWP = Unknown, .FlangeDiameter = 154.05, .Orifice = "J", .ValveCount = 1,
            .MechanicalPressure = Unknown, .CustomAIVAttenuation = Unknown, .InletPipesCount = CShort(inlet.Length),
            .InletPipes = inlet})
        ' A second SetInputData overload on the same valve sets its source data. MABP is half the
        ' relief pressure (12 bar gives 6). MassFlow and RatedMassFlow both take the given flow,
        ' and the outlet temperature spec equals the inlet one.
        valve.SetInputData(New FNetActXSourceInputData With {
            .CompBasis = CShort(fntCompBasis.fntMoles), .CompValues = moles, .ReliefPressure = reliefPressure,
            .TemperatureSpec = temperature, .MABP = reliefPressure / 2, .OutTemperatureSpec = temperature,
            .MassFlow = massFlow, .RatedMassFlow = massFlow, .VLEMeth = -1, .LossMethod = 1, .CompressibleTransition = 10,
            .HemCd = Unknown, .HemCdLiq = Unknown, .Kb = Unknown, .HdrVapFraction = Unknown, .HdrVapMolWt = Unknown,
            .IsenTropicEfficiency = Unknown, .SizingBackPressure = Unknown})
    End Sub

End Module

''' <summary>The host's callback: prints what the engine reports and counts the lines.</summary>
Class ConsoleCallBack
    Implements ICallBack

    ''' <summary>
    ''' Every callback increments this field, and Main reads it after Solver.Start.
    ''' </summary>
    Public Lines As Integer

    ''' <summary>
    ''' The ByRef parameters follow the interface signature. The handlers only read them.
    ''' </summary>
    Public Sub StatusUpdate(ByRef Panel As Short, ByRef Msg As String) Implements ICallBack.StatusUpdate
        Lines += 1 : Console.WriteLine("  [status {0}] {1}", Panel, Msg)
    End Sub

    Public Sub MessageUpdate(ByRef MsgType As Short, ByRef MsgCategory As String, ByRef Msg As String) Implements ICallBack.MessageUpdate
        Lines += 1 : Console.WriteLine("  [message {0} {1}] {2}", MsgType, MsgCategory, Msg)
    End Sub

    Public Sub TraceUpdate(ByRef Msg As String) Implements ICallBack.TraceUpdate
        Lines += 1 : Console.WriteLine("  [trace] " & Msg)
    End Sub

    Public Function GetFrameworkCurrentScenarioName() As String Implements ICallBack.GetFrameworkCurrentScenarioName
        ' This returns the same name as Program.Scenario, and the two must be kept in step.
        Return "Default Scenario"
    End Function
End Class
