Imports Xunit
Imports ZenviDex
Imports ZenviDex.Enums

''' <summary>
''' Rating a looped network with each loop method, rating two-phase flow through a knock-out drum,
''' and what an unsolved loop leaves behind. Runs start through modGlobal.Solver.StartMe, the code
''' behind ISolver.Start, so the licence check stays in force.
''' </summary>
Public Class LoopTests

    Private Const Scenario As String = "Default Scenario"

    Private Shared Sub Rate(app As ZenviDex.Application, settings As FNetActXSolverInputData)
        app.Solver.SetInputData(settings)
        modGlobal.Solver.StartMe(False, True)
    End Sub

    ''' <summary>Mass flow (kg/h) and the static pressures (bar) at ends 0 and 1 of a pipe.</summary>
    Private Shared Function Read(app As ZenviDex.Application, pipe As String) As Double()
        Dim p = app.Pipes.Item(pipe)
        p.PreGetResultInitialize(Scenario)
        Read = {p.MassFlow, p.PresStatic(0), p.PresStatic(1)}
        p.PostGetResultCleanUp()
    End Function

    ''' <summary>
    ''' PSV1 and PSV2 meet at tee T1; P3 takes the flow to tee T2, where the parallel headers P4 (run)
    ''' and P5 (branch, longer and narrower) leave and meet again at tee T3; P6 ends at the tip. T2 and
    ''' T3 take no loss, so the pressure drop between them along each header is that header's own.
    ''' </summary>
    Private Shared Function TwoHeaderLoop(host As ICallBack) As ZenviDex.Application
        Dim app As New ZenviDex.Application
        app.SetSolverCallback(host)
        AddHydrocarbons(app)
        For i = 1 To 6
            app.Pipes.Add("P" & i)
        Next
        app.ReliefValves.Add("PSV1") : app.ReliefValves.Add("PSV2") : app.Tips.Add("TIP")
        app.Tees.Add("T1") : app.Tees.Add("T2") : app.Tees.Add("T3")
        Dim P = Function(n As Integer) app.Pipes.Item("P" & n)
        Const Up = fntNodeEnd.fntUpstream, Down = fntNodeEnd.fntDownstream, Branch = fntNodeEnd.fntBranch
        Const In0 = fntPipeEnd.fntUpstream, Out1 = fntPipeEnd.fntDownstream
        app.ReliefValves.Item("PSV1").Connect(Up, P(1), In0)
        app.ReliefValves.Item("PSV2").Connect(Up, P(2), In0)
        app.Tees.Item("T1").Connect(Up, P(1), Out1)
        app.Tees.Item("T1").Connect(Branch, P(2), Out1)
        app.Tees.Item("T1").Connect(Down, P(3), In0)
        app.Tees.Item("T2").Connect(Up, P(3), Out1)
        app.Tees.Item("T2").Connect(Down, P(4), In0)
        app.Tees.Item("T2").Connect(Branch, P(5), In0)
        app.Tees.Item("T3").Connect(Up, P(4), Out1)
        app.Tees.Item("T3").Connect(Branch, P(5), Out1)
        app.Tees.Item("T3").Connect(Down, P(6), In0)
        app.Tips.Item("TIP").Connect(Up, P(6), Out1)
        SetPipe(app, "P1", 50, 154.05) : SetPipe(app, "P2", 50, 154.05) : SetPipe(app, "P3", 50, 254.51)
        SetPipe(app, "P4", 100, 254.51) : SetPipe(app, "P5", 150, 202.74) : SetPipe(app, "P6", 200, 254.51)
        For Each t In {"T2", "T3"}
            app.Tees.Item(t).SetInputData(New FNetActXTeeInputData With {
                .Name = t, .Angle = fntTeeAngle.fntTee90, .Body = 1, .LossMethod = 0, .SwageTwoPhase = 1, .SwageMethod = 1,
                .SwageCompTransition = 10, .CustomAIVAttenuation = Unknown})
        Next
        app.Tips.Item("TIP").SetInputData(New FNetActXTipInputData With {
            .Name = "TIP", .Diameter = 254.51, .LossCoefficient = 1, .ReferenceTemp = Unknown, .ExtrapolatePressureCorrect = 1})
        SetReliefValve(app, "PSV1", 154.05, InletPipe(2, 102.26))
        SetReliefValve(app, "PSV2", 154.05, InletPipe(3, 102.26))
        app.ReliefValves.Item("PSV1").SetInputData(Source(20000, 12, 60, 0.85, 0.1, 0.05, 0))
        app.ReliefValves.Item("PSV2").SetInputData(Source(10000, 10, 40, 0.9, 0.1, 0, 0))
        Return app
    End Function

    <Fact>
    Public Sub EveryLoopMethodSplitsTheFlowSoThatBothHeadersDropTheSamePressure()
        Dim host As New RecordingCallBack
        Dim app = TwoHeaderLoop(host)
        For Each method In {fntLoopSolver.fntNewton, fntLoopSolver.fntBroyden, fntLoopSolver.fntConvergent,
                            fntLoopSolver.fntConjugateGradient, fntLoopSolver.fntQuasiNewton, fntLoopSolver.fntOneStep}
            Dim s = Networks.Settings()
            s.LoopMethod = method
            ' One step only checks the tear flows it starts from: the run before it stores its own.
            If method = fntLoopSolver.fntQuasiNewton Then s.UpdateEstimates = 1
            host.Messages.Clear()
            Rate(app, s)
            Assert.DoesNotContain(host.Messages, Function(m) m.StartsWith("0 "))
            Assert.False(app.Scenarios.Active.ScenarioRef.Dirty)

            Dim P = Function(n As Integer) Read(app, "P" & n)
            Assert.Equal(1, (P(1)(0) + P(2)(0)) / P(3)(0), 6)
            Assert.Equal(1, (P(4)(0) + P(5)(0)) / P(3)(0), 6)
            Assert.Equal(1, (P(4)(0) + P(5)(0)) / P(6)(0), 6)
            Assert.True(P(4)(0) > 0 And P(5)(0) > 0)
            Dim runDrop = P(4)(1) - P(4)(2), branchDrop = P(5)(1) - P(5)(2)
            Assert.InRange(Math.Abs(runDrop - branchDrop), 0, s.PressureTolLoop / 100 * P(4)(1))
        Next
    End Sub

    ''' <summary>PSV, the two-phase header P1, the drum HS and the vapour header P2 to the tip.</summary>
    Private Shared Function DrumNetwork(host As ICallBack) As ZenviDex.Application
        Dim app As New ZenviDex.Application
        app.SetSolverCallback(host)
        app.PreferencesRef.SetInputData(New FNetActXPrefInputData With {
            .ViewPhaseProperties = 1, .DefaultCsRoughness = 0.0457, .DefaultSsRoughness = 0.0457, .AutoFlashSources = 1})
        AddHydrocarbons(app)
        app.Pipes.Add("P1") : app.Pipes.Add("P2")
        app.ReliefValves.Add("PSV") : app.HorizontalSeparators.Add("HS") : app.Tips.Add("TIP")
        app.ReliefValves.Item("PSV").Connect(fntNodeEnd.fntUpstream, app.Pipes.Item("P1"), fntPipeEnd.fntUpstream)
        app.HorizontalSeparators.Item("HS").Connect(fntNodeEnd.fntUpstream, app.Pipes.Item("P1"), fntPipeEnd.fntDownstream)
        app.HorizontalSeparators.Item("HS").Connect(fntNodeEnd.fntDownstream, app.Pipes.Item("P2"), fntPipeEnd.fntUpstream)
        app.Tips.Item("TIP").Connect(fntNodeEnd.fntUpstream, app.Pipes.Item("P2"), fntPipeEnd.fntDownstream)
        SetPipe(app, "P1", 100, 154.05) : SetPipe(app, "P2", 100, 254.51)
        app.Tips.Item("TIP").SetInputData(New FNetActXTipInputData With {
            .Name = "TIP", .Diameter = 254.51, .LossCoefficient = 1, .ReferenceTemp = Unknown, .ExtrapolatePressureCorrect = 1})
        SetReliefValve(app, "PSV", 154.05, InletPipe(2, 102.26))
        Return app
    End Function

    <Fact>
    Public Sub TwoPhaseFlowDropsMorePressureThanItsVapourAloneAndTheDrumPassesOnOnlyVapour()
        Const Overall = fntFluidPhase.fntOverall, Vapour = fntFluidPhase.fntVapour, Liquid = fntFluidPhase.fntLightLiquid
        For Each m In {(fntVleMethod.fntPengRobinson, fntEnthMethod.fntPengRobinson, fntPresDropMethod.fntBeggsAndBrill),
                       (fntVleMethod.fntSRK, fntEnthMethod.fntSRK, fntPresDropMethod.fntDukler)}
            Dim host As New RecordingCallBack
            Dim app = DrumNetwork(host)
            Dim s = Networks.Settings()
            s.VLEMeth = m.Item1 : s.EnthalpyMethod = m.Item2
            s.HorizontalCalcMethod = m.Item3 : s.InclinedCalcMethod = m.Item3 : s.VerticalCalcMethod = m.Item3
            ' n-hexane in light gas: partly liquid from the valve on.
            app.ReliefValves.Item("PSV").SetInputData(Source(20000, 12, 30, 0.5, 0.1, 0.1, 0.3))
            Rate(app, s)

            Dim twoPhaseDrop, vapourFlow As Double
            Dim vapourMoles() As Double
            With app.Pipes.Item("P1")
                .PreGetResultInitialize(Scenario)
                For e = 0 To 1
                    Assert.True(.Fraction(e, Vapour) > 0 And .Fraction(e, Vapour) < 1)
                    Assert.True(.hasPhaseResult(e, Vapour) And .hasPhaseResult(e, Liquid))
                    Assert.InRange(.DensityOverAll(e), .density(e, Vapour), .density(e, Liquid))
                    Assert.True(.density(e, Vapour) < .density(e, Liquid))
                Next
                twoPhaseDrop = .PresStatic(0) - .PresStatic(1)
                With app.Pipes.Item("P2")
                    .PreGetResultInitialize(Scenario)
                    Assert.Equal(1, .Fraction(0, Vapour), 9) : Assert.Equal(1, .Fraction(1, Vapour), 9)
                    vapourFlow = .MassFlow
                    vapourMoles = .PhaseComposition(0, Overall)
                    .PostGetResultCleanUp()
                End With
                Assert.True(vapourFlow > 0 And vapourFlow < .MassFlow)
                .PostGetResultCleanUp()
            End With

            ' The vapour the drum sent on, alone in the same header at its own mass flow.
            app.ReliefValves.Item("PSV").SetInputData(Source(vapourFlow, 12, 30, vapourMoles))
            Rate(app, s)
            Dim vapourDrop = Read(app, "P1")(1) - Read(app, "P1")(2)
            Assert.True(vapourDrop > 0 And vapourDrop < twoPhaseDrop)
            Assert.DoesNotContain(host.Messages, Function(x) x.StartsWith("0 "))
        Next
    End Sub

    <Fact>
    Public Sub ALoopLeftUnsolvedIsReportedAndItsScenarioStaysDirty()
        Dim host As New RecordingCallBack
        Dim app = TwoHeaderLoop(host)
        Dim s = Networks.Settings()
        ' No outer iteration after the first estimate: the loop cannot close.
        s.LoopIterationLimit = 1
        Rate(app, s)
        Assert.Contains(host.Messages, Function(m) m.StartsWith("0 ") And m.Contains("Failed To Converge"))
        Assert.True(app.Scenarios.Active.ScenarioRef.Dirty)
    End Sub

End Class
