Imports Xunit
Imports ZenviDex
Imports ZenviDex.Enums

''' <summary>
''' Rating a tree network behind the licence check: runs start through modGlobal.Solver.StartMe,
''' the code behind ISolver.Start.
''' </summary>
Public Class SolverTests

    ''' <summary>
    ''' Success is judged by the active scenario not being left Dirty, so a failed or halted run
    ''' returns False.
    ''' </summary>
    Private Shared Function Rate(app As ZenviDex.Application, scenario As String) As Boolean
        app.Scenarios.ActiveByName = scenario
        modGlobal.Solver.StartMe(False, True)
        Return Not app.Scenarios.Active.ScenarioRef.Dirty
    End Function

    ''' <summary>A gas tree in two scenarios, the second with twice the flow from PSV1.</summary>
    Private Shared Function RatedTree(host As RecordingCallBack) As ZenviDex.Application
        Dim app = GasTree(host)
        ' "Fire" is made active before PSV1 is changed, so only Fire gets the 40000 kg/h record,
        ' while the default scenario keeps 20000.
        app.Scenarios.Add("Fire")
        app.Scenarios.ActiveByName = "Fire"
        app.ReliefValves.Item("PSV1").SetInputData(Source(40000, 12, 60, 0.85, 0.1, 0.05, 0))
        ' Both scenarios are rated before the tree is handed back, Fire last.
        Assert.True(Rate(app, "Default Scenario"))
        Assert.True(Rate(app, "Fire"))
        Return app
    End Function

    Private Class PipeEnds
        Public Mass, P0, P1 As Double
    End Class

    ''' <summary>
    ''' Copies each pipe's end values before PostGetResultCleanUp; after the cleanup they read
    ''' Unknown.
    ''' </summary>
    Private Shared Function Read(app As ZenviDex.Application, scenario As String) As Dictionary(Of Integer, PipeEnds)
        Dim d As New Dictionary(Of Integer, PipeEnds)
        For i = 1 To 9
            Dim p = app.Pipes.Item("P" & i)
            p.PreGetResultInitialize(scenario)
            d(i) = New PipeEnds With {.Mass = p.MassFlow, .P0 = p.PresStatic(0), .P1 = p.PresStatic(1)}
            For e = 0 To 1
                Dim sonic = p.PipeRef.SegRes.SpeedOfSound(e)
                ' Every end must carry a gas sound speed in this band.
                Assert.InRange(sonic, 300, 600)
                ' The reported Mach number must agree with velocity divided by sound speed to
                ' within 2 %.
                Assert.InRange(p.MachNo(e) / (p.Velocity(e) / sonic), 0.98, 1.02)
                ' RhoV2 must equal overall density times velocity squared, to 3 decimals.
                Assert.Equal(p.DensityOverAll(e) * p.Velocity(e) ^ 2, p.RhoV2(e), 3)
            Next
            p.PostGetResultCleanUp()
        Next
        Return d
    End Function

    <Fact>
    Public Sub RatesAGasTreeConservingFlowAndLosingPressureAlongTheFlow()
        Dim host As New RecordingCallBack
        Dim app = RatedTree(host)
        Dim before As Dictionary(Of Integer, PipeEnds) = Nothing
        For Each scenario In {"Default Scenario", "Fire"}
            Dim r = Read(app, scenario)
            ' Mass at the tee, the connector, the orifice, the bleed (10 % taken off) and the drum HS.
            Assert.Equal(r(1).Mass + r(2).Mass, r(3).Mass, 3)
            Assert.Equal(r(3).Mass, r(4).Mass, 3)
            Assert.Equal(r(4).Mass, r(5).Mass, 3)
            ' The bleed removes 10 %: for example, 30000 into P5 leaves 27000 in P6.
            Assert.Equal(0.9 * r(5).Mass, r(6).Mass, 3)
            Assert.Equal(r(6).Mass, r(7).Mass, 3)
            Assert.Equal(r(7).Mass + r(8).Mass, r(9).Mass, 3)
            ' Pressure falls along each pipe and across each node to the tip's back pressure.
            For i = 1 To 9
                Assert.True(r(i).P0 > r(i).P1, "pipe P" & i)
            Next
            ' Each pair is (pipe in, pipe out) at one node. Using >= lets a node pass pressure on
            ' without loss.
            For Each link In {({1, 3}), ({2, 3}), ({3, 4}), ({4, 5}), ({5, 6}), ({6, 7}), ({7, 9}), ({8, 9})}
                Assert.True(r(link(0)).P1 >= r(link(1)).P0, "node after P" & link(0))
            Next
            ' The tip outlet may sit below atmospheric pressure only by rounding, within 1e-6.
            Assert.True(r(9).P1 >= modGlobal.Solver.AtmosphericPressure - 0.000001)
            ' On the Fire pass, before holds the default results, and the doubled PSV1 flow must
            ' raise both P1's flow and its inlet pressure.
            If before IsNot Nothing Then
                Assert.True(r(1).Mass > before(1).Mass)
                Assert.True(r(1).P0 > before(1).P0)
            End If
            before = r

            ' The valves report the conditions at their outlet flange.
            Dim psv = app.ReliefValves.Item("PSV1")
            ' The PSV's outlet flange is P1's end 0, so the two pressures must match.
            psv.PreGetResultInitialize(scenario)
            Assert.Equal(r(1).P0, psv.PsvResult().PresStaticOutLet, 3)
            Assert.InRange(psv.PsvResult().TempOutLet, 0, 60)
            Dim cv = app.ControlValves.Item("CV")
            cv.PreGetResultInitialize(scenario)
            ' The CV outlet need only lie within 0.1 of P8's inlet pressure.
            Assert.InRange(cv.VlvResult().PresStaticOutLet, r(8).P0 - 0.1, r(8).P0 + 0.1)
            If scenario = "Fire" Then
                ' The drums hold the body conditions of the last run.
                Assert.InRange(app.VerticalSeparators.Item("VS").VsepResult().BodyPressure, r(7).P0, r(6).P1)
                ' These result calls take no scenario. They are checked only on the Fire pass,
                ' because Fire was rated last in RatedTree, and each body must lie between its
                ' inlet-pipe outlet pressure and its outlet-pipe inlet pressure.
                Assert.InRange(app.HorizontalSeparators.Item("HS").HsepResult().BodyPressure, r(9).P0, r(7).P1)
            End If
        Next
        Assert.Equal(fntEngineStatus.fntHasNoError, app.Solver.EngineStatus())
    End Sub

    <Fact>
    Public Sub ResultsAreReadPerScenarioThroughTheResultObjects()
        Dim host As New RecordingCallBack
        Dim app = RatedTree(host)
        ' One pipe object is reloaded for each scenario in turn.
        Dim pipe = app.Pipes.Item("P3")
        Dim flows As New List(Of Double)
        For Each scenario In {"Default Scenario", "Fire"}
            pipe.PreGetResultInitialize(scenario)
            Assert.True(pipe.hasResult())
            Dim rec = pipe.PipeResult()
            flows.Add(rec.MassFlow)
            Assert.Equal(pipe.MassFlow, rec.MassFlow)
            Assert.Equal(pipe.dpF, rec.dpF)
            Assert.True(rec.dpF > 0)
            For e = 0 To 1
                Assert.Equal(pipe.PresStatic(e), rec.EndResults(e).PresStatic)
                Assert.Equal(pipe.Velocity(e), rec.EndResults(e).Velocity)
                Assert.Equal(pipe.Temperature(e), rec.EndResults(e).Temperature)
                ' The tree carries gas only, so every end is all vapour.
                Assert.Equal(1.0, rec.EndResults(e).VapourFraction)
                ' With ViewPhaseProperties 1 the vapour phase is kept, with its own composition.
                Assert.True(pipe.hasPhaseResult(e, 1))
                ' With vapour the only phase, the phase density equals the overall density.
                Assert.Equal(pipe.DensityOverAll(e), pipe.density(e, 1), 6)
                Assert.Equal(1.0, pipe.PhaseComposition(e, 1).Sum(), 6)
                Assert.Equal(pipe.MolWtOverAll, pipe.MolWt(e, 1), 3)
            Next
            pipe.PostGetResultCleanUp()
            ' Cleanup drops the loaded results, so they read as the sentinel until the next
            ' PreGetResultInitialize.
            Assert.False(pipe.hasResult())
            Assert.Equal(Unknown, pipe.PresStatic(0))

            Dim psv = app.ReliefValves.Item("PSV2")
            psv.PreGetResultInitialize(scenario)
            Assert.Equal(psv.PresStaticOutLet, psv.PsvResult().PresStaticOutLet)
            Assert.Equal(psv.VelocityOutlet, psv.PsvResult().VelocityOutlet)
            Assert.True(psv.PsvResult().SonicVelocityOutlet > psv.PsvResult().VelocityOutlet)
        Next
        ' Fire's doubled PSV1 flow reaches P3.
        Assert.True(flows(1) > flows(0))
        Dim hs = app.HorizontalSeparators.Item("HS")
        ' HS is read without a scenario call, so it gives the last run's values.
        Assert.Equal(hs.BodyTemperature, hs.HsepResult().BodyTemperature)
        Assert.True(hs.HsepResult().BodyDensity > 0)
        ' The equal-size tee mixes well inside the Miller chart.
        Dim tee = app.Tees.Item("T")
        Assert.False(tee.BadMiller Or tee.SuspectMiller)
        Assert.Equal(fntEngineStatus.fntHasNoError, app.Solver.EngineStatus())
    End Sub

    <Fact>
    Public Sub ReportsAChokeInsideANodeAndTheSoundPowerDownstream()
        Dim host As New RecordingCallBack
        Dim app = GasTree(host)
        Dim settings = Networks.Settings()
        ' These settings are stored before the orifice changes and stay in force for both runs in
        ' this test.
        settings.CheckChokedFlow = 1
        settings.EnableAIVCalculation = True
        app.Solver.SetInputData(settings)
        ' An orifice far smaller than its pipes chokes the whole flow.
        app.OrificePlates.Item("OP").SetInputData(New FNetActXOrificeInputData With {
            .Name = "OP", .Diameter = 90, .UpstreamDiameterRatio = Unknown, .DownstreamDiameterRatio = Unknown,
            .LossMethod = 1, .SwageTwoPhase = 1, .SwageMethod = 1, .SwageCompressibleTrans = 10, .CustomAIVAttenuation = Unknown})
        Assert.True(Rate(app, "Default Scenario"))
        ' Exactly one choke hidden inside a node is expected, and it must be the orifice.
        Dim choke = Assert.Single(app.Solver.GetAllInvisibleChokeResults())
        Assert.Equal("OP", choke.ChokeUnitOp)
        Assert.Contains(host.Messages, Function(m) m.Contains("Choked Flow detected inside the following node: OP"))
        Dim p4 = app.Pipes.Item("P4"), p5 = app.Pipes.Item("P5")
        p4.PreGetResultInitialize("Default Scenario")
        p5.PreGetResultInitialize("Default Scenario")
        ' The flow through the orifice is held at the speed of sound, and the pressure falls across it.
        Assert.InRange(choke.ChokeVelocity / p5.PipeRef.SegRes.SpeedOfSound(0), 0.9, 1.1)
        ' The choke pressure lies between the pressure leaving P4 and the pressure entering P5.
        Assert.InRange(choke.ChokePressure, p5.PresStatic(0), p4.PresStatic(1))
        ' The choked orifice is the loudest source: the sound power after it exceeds that before it and
        ' decays along the pipe.
        Dim spl = p5.PipeResult().EndResults
        ' The band only checks that a real sound power was computed, as opposed to the -255
        ' no-noise value.
        Assert.InRange(spl(0).SPL, 100, 200)
        Assert.True(spl(1).SPL < spl(0).SPL)
        Assert.True(p4.PipeResult().EndResults(1).SPL < spl(0).SPL)

        ' A valve that relieves nothing makes no noise (-255), and its pipe carries none on.
        app.ReliefValves.Item("PSV2").SetInputData(Source(0, 10, 40, 0.9, 0.1, 0, 0))
        ' The same network is rated again, with the AIV settings still on.
        Assert.True(Rate(app, "Default Scenario"))
        Dim psv2 = app.ReliefValves.Item("PSV2")
        psv2.PreGetResultInitialize("Default Scenario")
        Assert.Equal(-255, psv2.PsvResult().SPL)
        app.Pipes.Item("P2").PreGetResultInitialize("Default Scenario")
        Assert.Equal(-255, app.Pipes.Item("P2").PipeResult().EndResults(1).SPL)
    End Sub

    <Fact>
    Public Sub DesignAndDebottleneckModesRunOnlyThePipePreAndPostCalculation()
        Dim host As New RecordingCallBack
        Dim app = GasTree(host)
        Dim settings = Networks.Settings()
        Dim pipe = app.Pipes.Item("P1")
        ' Rate comes last, so the final pass leaves the pipes with rating results.
        For Each mode In {fntCalcMode.fntDesign, fntCalcMode.fntDebottleneck, fntCalcMode.fntRate}
            settings.CalculationMode = mode
            app.Solver.SetInputData(settings)
            Dim rated = Rate(app, "Default Scenario")
            pipe.PreGetResultInitialize("Default Scenario")
            Dim design = pipe.PipeResultForDesign()
            ' The sources are flashed in every mode; only rating gives the pipes their results.
            Assert.NotEqual(Unknown, app.ReliefValves.Item("PSV1").PsvRef.SourceData.Enthalpy)
            ' Rate returns True only in rating mode; in the other modes the scenario stays Dirty.
            Assert.Equal(mode = fntCalcMode.fntRate, rated)
            If mode = fntCalcMode.fntRate Then
                ' In rating mode the design record shows P1 carrying PSV1's 20000 kg/h.
                Assert.Equal(20000, design.MassFlow, 3)
                Assert.Equal(pipe.PresStatic(0), design.EndResults(0).PresStatic)
            Else
                Assert.Equal(Unknown, design.MassFlow)
                Assert.Equal(Unknown, design.EndResults(0).PresStatic)
            End If
            Assert.False(app.Solver.IsActive)
        Next
    End Sub

    <Fact>
    Public Sub ARunIsWatchedHaltedAndRestartedAfterClearingTheProperties()
        Dim host As New RecordingCallBack
        Dim app = GasTree(host)
        Dim seenActive = False
        ' seenActive latches True if any status callback arrives while the solver is running.
        host.OnStatus = Sub(m) seenActive = seenActive Or app.Solver.IsActive
        Assert.True(Rate(app, "Default Scenario"))
        Assert.True(seenActive)
        Assert.False(app.Solver.IsActive)

        ' The user stops the run when it reaches the first pressure calculation.
        app.DirtyAllScenarios()
        ' The scenarios were all set dirty first, so this run starts from dirty scenarios. The
        ' solver is halted on the first status message that begins "P :".
        host.OnStatus = Sub(m) If m.StartsWith("P :") Then app.Solver.Halt()
        Assert.False(Rate(app, "Default Scenario"))
        Assert.False(app.Solver.IsActive)
        Assert.Equal(fntEngineStatus.fntHasError, app.Solver.EngineStatus())
        Assert.Contains(host.Messages, Function(m) m.Contains("Calculation Aborted By User"))

        ' The hook is removed, otherwise the next run would halt again at the same message.
        host.OnStatus = Nothing
        app.Solver.ClearProps()
        Assert.True(Rate(app, "Default Scenario"))
        Assert.Equal(fntEngineStatus.fntHasNoError, app.Solver.EngineStatus())
        Dim pipe = app.Pipes.Item("P9")
        pipe.PreGetResultInitialize("Default Scenario")
        ' P9 carries 0.9 × (20000 + 10000) + 5000 = 32000 kg/h.
        Assert.Equal(32000, pipe.MassFlow, 3)
    End Sub

End Class
