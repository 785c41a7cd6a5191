Imports Xunit
Imports ZenviDex
Imports ZenviDex.Enums

''' <summary>
''' The rules a rating rests on: ignored sources, rated flow in tail pipes, and a scenario that
''' cannot be rated.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' PreGetResultInitialize must come before MassFlow is read, because it loads the named
    ''' scenario's results into the pipe.
    ''' </summary>
    Private Shared Function Mass(app As ZenviDex.Application, pipe As String) As Double
        app.Pipes.Item(pipe).PreGetResultInitialize("Default Scenario")
        Return app.Pipes.Item(pipe).MassFlow
    End Function

    Private Shared Function Drop(app As ZenviDex.Application, pipe As String) As Double
        With app.Pipes.Item(pipe)
            .PreGetResultInitialize("Default Scenario")
            ' End 0 minus end 1, so the value is positive when pressure falls in the direction of
            ' flow.
            Return .PresStatic(0) - .PresStatic(1)
        End With
    End Function

    <Fact>
    Public Sub AnIgnoredSourceAddsNoFlowUnlessIgnoredSourcesAreCalculated()
        Dim host As New RecordingCallBack
        Dim app = GasTree(host)
        Dim psv2 = Source(10000, 10, 40, 0.9, 0.1, 0, 0)
        ' Only PSV2's record is marked ignored; PSV1 and CV keep GasTree's flows.
        psv2.Ignored = 1
        app.ReliefValves.Item("PSV2").SetInputData(psv2)
        Dim settings = Networks.Settings()
        ' The same network is rated twice, first without and then with ignored sources calculated.
        For Each calculate In {0S, 1S}
            settings.CalcIgnoredSources = calculate
            app.Solver.SetInputData(settings)
            modGlobal.Solver.StartMe(False, True)
            ' Exact equality shows that the ignored source adds nothing at the tee, even on the
            ' pass where its pipe is rated.
            Assert.Equal(Mass(app, "P1"), Mass(app, "P3"), 0)
            If calculate = 1 Then
                ' The ignored source's pipe is rated with a token flow.
                Assert.InRange(Mass(app, "P2"), 0, 1)
                Assert.True(Drop(app, "P2") >= 0)
            Else
                ' When ignored sources are not calculated, P2 gets no result and reads back as the
                ' sentinel.
                Assert.Equal(Unknown, Mass(app, "P2"))
            End If
        Next
    End Sub

    <Fact>
    Public Sub TailPipesCarryTheRatedFlowWhenAsked()
        Dim host As New RecordingCallBack
        Dim app = GasTree(host)
        Dim psv1 = Source(20000, 12, 60, 0.85, 0.1, 0.05, 0)
        ' The rated flow of 30000 is 1.5 times the 20000 that actually flows, and P1 is marked as
        ' a tail pipe below.
        psv1.RatedMassFlow = 30000
        app.ReliefValves.Item("PSV1").SetInputData(psv1)
        SetPipe(app, "P1", 50, 154.05, tailPipe:=1)
        Dim settings = Networks.Settings()
        Dim drops As New List(Of Double)
        For Each rated In {0S, 1S}
            settings.UseRatedFlow = rated
            app.Solver.SetInputData(settings)
            modGlobal.Solver.StartMe(False, True)
            ' drops(0) comes from the pass with UseRatedFlow 0, and drops(1) from the pass with
            ' UseRatedFlow 1.
            drops.Add(Drop(app, "P1"))
            ' The network downstream carries the required flow either way.
            Assert.Equal(30000, Mass(app, "P3"), 0)
        Next
        app.Pipes.Item("P1").PreGetResultInitialize("Default Scenario")
        Assert.Equal(30000, app.Pipes.Item("P1").RatedFlow, 0)
        ' A 1.5-fold flow in P1 must give more than a 1.5-fold pressure drop.
        Assert.True(drops(1) > 1.5 * drops(0))
    End Sub

    <Fact>
    Public Sub AScenarioWithNoFlowingSourceIsReportedAndLeftDirty()
        Dim host As New RecordingCallBack
        Dim app = GasTree(host)
        For Each valve In {"PSV1", "PSV2"}
            app.ReliefValves.Item(valve).SetInputData(Source(0, 12, 60, 1, 0, 0, 0))
        Next
        app.ControlValves.Item("CV").SetInputData(Source(0, 8, 30, 1, 0, 0, 0))
        ' No solver record is set here, so the run uses the engine's own settings.
        modGlobal.Solver.StartMe(False, True)
        Assert.True(app.Scenarios.Active.ScenarioRef.Dirty)
        Assert.Contains(host.Messages, Function(m) m.StartsWith("0 Solver: Unable To Calculate"))
    End Sub

End Class
