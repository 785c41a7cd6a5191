Imports Xunit
Imports ZenviDex
Imports ZenviDex.Enums

''' <summary>
''' Building and editing a network through the collection objects, as a client does.
''' </summary>
Public Class NetworkTests

    ''' <summary>Name of the item on slot Index of a unit, and the partner's slot number.</summary>
    Private Shared Function Link(ByVal unit As IUnitOp, ByVal Index As Integer) As String
        ' An empty slot shows "-" and the partner index it still holds; the tests expect that
        ' index to be the unknown value after a link is freed.
        If unit.ConObject(Index) Is Nothing Then Return "-" & unit.ConIndex(Index)
        ' For example, "P1:1" means the slot is linked to end 1 of pipe P1.
        Return unit.ConObject(Index).ViewName & ":" & unit.ConIndex(Index)
    End Function

    <Fact>
    Public Sub PipesAddedAfterPreferencesTakeTheirDefaultMaterialAndRoughness()
        Dim app As New ZenviDex.Application
        Dim prefs As New FNetActXPrefInputData
        prefs.DefaultMaterial = fntPipeMaterial.fntStainlessSteel
        prefs.DefaultSsRoughness = 0.00002
        prefs.DefaultCsRoughness = 0.00009
        ' Both roughness defaults are set, so the assertions can show which one a new pipe picks.
        app.PreferencesRef.SetInputData(prefs)
        app.Pipes.Add("P1")
        Dim pipe As clsPipe = app.Pipes.Item("P1").PipeRef
        Assert.Equal(fntPipeMaterial.fntStainlessSteel, CType(pipe.Material, fntPipeMaterial))
        ' The pipe takes the stainless-steel roughness rather than the carbon-steel one, following
        ' the default material.
        Assert.Equal(0.00002, pipe.Roughness)
    End Sub

    <Fact>
    Public Sub EveryKindOfItemConnectsOnBothSidesDisconnectsAndRenames()
        Dim app As New ZenviDex.Application
        ' Ten pipes are added; P1 to P8 form the chain, and P9 is the target of a refused
        ' connection.
        For i = 1 To 10
            app.Pipes.Add("P" & i)
        Next
        app.ReliefValves.Add("PSV")
        app.ControlValves.Add("CV")
        app.Tips.Add("TIP")
        app.Tees.Add("T")
        app.Connectors.Add("C")
        app.OrificePlates.Add("OP")
        ' Add returns a wrapper around the same bleed object that Item later finds.
        Assert.Same(app.Bleeds.Add("B").BleedRef, app.Bleeds.Item("B").BleedRef)
        app.HorizontalSeparators.Add("HS")
        app.VerticalSeparators.Add("VS")
        ' Each kind of item is counted in its own collection, so each count is 1 even though all
        ' of them share one node list.
        For Each count As Short In {app.ReliefValves.Count, app.ControlValves.Count, app.Tips.Count, app.Tees.Count,
                                    app.Connectors.Count, app.OrificePlates.Count, app.Bleeds.Count,
                                    app.HorizontalSeparators.Count, app.VerticalSeparators.Count}
            Assert.Equal(1S, count)
        Next
        Assert.Equal(10S, app.Pipes.Count)
        ' A name is taken once, and a lookup finds only items of its own kind.
        Assert.ThrowsAny(Of Exception)(Sub() app.Tees.Add("T"))
        Assert.Equal(1S, app.Tees.Count)
        ' An index past the end gives Nothing rather than an error.
        Assert.Null(app.Tees.ItemByIndex(2))
        ' "T" exists, but only as a tee, so the connector lookup finds nothing.
        Assert.Null(app.Connectors.Item("T"))

        Dim P = Function(n As Integer) app.Pipes.Item("P" & n)
        ' The chain is: PSV and CV feed P1 and P2 into the tee's upstream and branch slots; then
        ' P3, C, P4, OP, P5, B, P6, VS, P7, HS and P8 run in series to TIP.
        app.ReliefValves.Item("PSV").Connect(fntNodeEnd.fntUpstream, P(1), fntPipeEnd.fntUpstream)
        app.ControlValves.Item("CV").Connect(fntNodeEnd.fntUpstream, P(2), fntPipeEnd.fntUpstream)
        app.Tees.Item("T").Connect(fntNodeEnd.fntUpstream, P(1), fntPipeEnd.fntDownstream)
        app.Tees.Item("T").Connect(fntNodeEnd.fntBranch, P(2), fntPipeEnd.fntDownstream)
        app.Tees.Item("T").Connect(fntNodeEnd.fntDownstream, P(3), fntPipeEnd.fntUpstream)
        app.Connectors.Item("C").Connect(fntNodeEnd.fntUpstream, P(3), fntPipeEnd.fntDownstream)
        P(4).Connect(fntPipeEnd.fntUpstream, app.Connectors.Item("C"), fntNodeEnd.fntDownstream)
        app.OrificePlates.Item("OP").Connect(fntNodeEnd.fntUpstream, P(4), fntPipeEnd.fntDownstream)
        app.OrificePlates.Item("OP").Connect(fntNodeEnd.fntDownstream, P(5), fntPipeEnd.fntUpstream)
        app.Bleeds.Item("B").Connect(fntNodeEnd.fntUpstream, P(5), fntPipeEnd.fntDownstream)
        app.Bleeds.Item("B").Connect(fntNodeEnd.fntDownstream, P(6), fntPipeEnd.fntUpstream)
        app.VerticalSeparators.Item("VS").Connect(fntNodeEnd.fntUpstream, P(6), fntPipeEnd.fntDownstream)
        app.VerticalSeparators.Item("VS").Connect(fntNodeEnd.fntDownstream, P(7), fntPipeEnd.fntUpstream)
        app.HorizontalSeparators.Item("HS").Connect(fntNodeEnd.fntUpstream, P(7), fntPipeEnd.fntDownstream)
        app.HorizontalSeparators.Item("HS").Connect(fntNodeEnd.fntDownstream, P(8), fntPipeEnd.fntUpstream)
        app.Tips.Item("TIP").Connect(fntNodeEnd.fntUpstream, P(8), fntPipeEnd.fntDownstream)

        Dim tee As IUnitOp = app.Tees.Item("T").TeeRef
        ' Tee slots are ordered upstream (0), downstream (1) and branch (2), so the tee reads P1's
        ' end 1, P3's end 0 and P2's end 1.
        Assert.Equal({"P1:1", "P3:0", "P2:1"}, {Link(tee, 0), Link(tee, 1), Link(tee, 2)})
        ' Pipe slot 0 is the upstream end and slot 1 the downstream end; each entry names the node
        ' and the node's slot.
        Assert.Equal({"PSV:0", "T:0"}, {Link(P(1).PipeRef, 0), Link(P(1).PipeRef, 1)})
        Assert.Equal({"CV:0", "T:2"}, {Link(P(2).PipeRef, 0), Link(P(2).PipeRef, 1)})
        Assert.Equal({"C:1", "OP:0"}, {Link(P(4).PipeRef, 0), Link(P(4).PipeRef, 1)})
        Assert.Equal({"B:1", "VS:0"}, {Link(P(6).PipeRef, 0), Link(P(6).PipeRef, 1)})
        Assert.Equal({"HS:1", "TIP:0"}, {Link(P(8).PipeRef, 0), Link(P(8).PipeRef, 1)})
        Assert.Equal("P8:1", Link(app.Tips.Item("TIP").TipRef, 0))
        Assert.Equal("P1:0", Link(app.ReliefValves.Item("PSV").PsvRef, 0))

        ' A taken slot is not given away twice, and the caller is told.
        Assert.ThrowsAny(Of Exception)(Sub() app.Tees.Item("T").Connect(fntNodeEnd.fntUpstream, P(9), fntPipeEnd.fntDownstream))
        ' The refused Connect leaves the tee's existing link and P9's free end untouched.
        Assert.Equal("P1:1", Link(tee, 0))
        Assert.Equal("-" & unknown, Link(P(9).PipeRef, 1))

        ' Disconnecting from the pipe side also clears the tee's slot, and disconnecting from the
        ' tip side clears the pipe's end.
        P(3).Disconnect(fntPipeEnd.fntUpstream)
        Assert.Equal("-" & unknown, Link(tee, 1))
        Assert.Equal("-" & unknown, Link(P(3).PipeRef, 0))
        app.Tips.Item("TIP").Disconnect(fntNodeEnd.fntUpstream)
        Assert.Equal("-" & unknown, Link(P(8).PipeRef, 1))

        ' A rename is seen through the pipe's link, a lookup by the new name and a lookup by
        ' index.
        app.Tees.Item("T").SetName("T2")
        Assert.Equal("T2", Link(P(1).PipeRef, 1).Split(":"c)(0))
        Assert.NotNull(app.Tees.Item("T2"))
        Assert.Equal("T2", CType(app.Tees.ItemByIndex(1).TeeRef, IUnitOp).ViewName)
    End Sub

    <Fact>
    Public Sub DeletingAPipeOrNodeBreaksItsLinksOnBothSides()
        Dim app As New ZenviDex.Application
        app.Pipes.Add("P1")
        app.Pipes.Add("P2")
        app.Tees.Add("T")
        app.ReliefValves.Add("PSV")
        app.ControlValves.Add("CV")
        app.ReliefValves.Item("PSV").Connect(fntNodeEnd.fntUpstream, app.Pipes.Item("P1"), fntPipeEnd.fntUpstream)
        app.ControlValves.Item("CV").Connect(fntNodeEnd.fntUpstream, app.Pipes.Item("P2"), fntPipeEnd.fntUpstream)
        app.Tees.Item("T").Connect(fntNodeEnd.fntUpstream, app.Pipes.Item("P1"), fntPipeEnd.fntDownstream)
        app.Tees.Item("T").Connect(fntNodeEnd.fntBranch, app.Pipes.Item("P2"), fntPipeEnd.fntDownstream)
        Dim tee As IUnitOp = app.Tees.Item("T").TeeRef
        Dim p2 As IUnitOp = app.Pipes.Item("P2").PipeRef
        Dim psv As IUnitOp = app.ReliefValves.Item("PSV").PsvRef
        ' The relief valve and the control valve are the two sources.
        Assert.Equal(2, Nodes.Sources.Count)

        ' Deleting a pipe frees the slots on the nodes at both of its ends.
        app.Pipes.Delete("P1")
        Assert.Equal(1S, app.Pipes.Count)
        Assert.Equal("-" & unknown, Link(tee, 0))
        Assert.Equal("-" & unknown, Link(psv, 0))

        ' Deleting a node frees the pipe ends that were linked to it.
        app.Tees.Delete("T")
        Assert.Equal(0S, app.Tees.Count)
        Assert.Equal("-" & unknown, Link(p2, 1))

        ' The control valve is the first of its kind, behind the relief valve in the node list.
        app.ControlValves.DeleteByIndex(1)
        app.ReliefValves.Delete("PSV")
        Assert.Equal(0S, app.ReliefValves.Count)
        Assert.Equal(0S, app.ControlValves.Count)
        Assert.Equal("-" & unknown, Link(p2, 0))
        ' The source list empties once both valves are deleted.
        Assert.Equal(0, Nodes.Sources.Count)
    End Sub

    <Fact>
    Public Sub ScenariosAreAddedClonedActivatedAndDeleted()
        Dim app As New ZenviDex.Application
        AddHydrocarbons(app)
        app.ReliefValves.Add("PSV")
        app.ReliefValves.Item("PSV").SetInputData(Source(1000, 5, 20, 1, 0, 0, 0))
        app.Scenarios.Add("Fire")
        ' An empty name is given the generated name "Scenario 1". The second argument points at
        ' scenario 2, "Fire", to copy from, so its source data is copied now, while Fire's flow is
        ' still 1000.
        app.Scenarios.Add("", 2)
        Assert.Equal(3S, app.Scenarios.Count)
        Assert.Equal("Scenario 1", app.Scenarios.ItemByIndex(3).ScenarioRef.itemName)
        ' Activation by name ignores case.
        app.Scenarios.ActiveByName = "fire"
        Assert.Equal("Fire", app.Scenarios.Active.ScenarioRef.itemName)
        ' SetInputData writes only into the active scenario, so only Fire's flow becomes 9000.
        app.ReliefValves.Item("PSV").SetInputData(Source(9000, 5, 20, 1, 0, 0, 0))
        app.Scenarios.ActiveByIndex = 3
        Assert.Equal("Scenario 1", app.Scenarios.Active.ScenarioRef.itemName)
        ' Each scenario keeps the source data it was given or cloned.
        Dim flows = From i In Enumerable.Range(1, 3) Select Scenarios(i).SourceDataOnKey("#PSV").MassFlow
        ' The order is Default Scenario, Fire, then Scenario 1.
        Assert.Equal({1000.0, 9000.0, 1000.0}, flows)

        ' Deleting an inactive scenario leaves the active one in place.
        app.Scenarios.Delete("Fire")
        Assert.Equal(2S, app.Scenarios.Count)
        Assert.Equal("Scenario 1", app.Scenarios.Active.ScenarioRef.itemName)
        ' Index 2 is now Scenario 1, the active scenario, and it can still be deleted.
        app.Scenarios.DeleteByIndex(2)
        Assert.Equal(1S, app.Scenarios.Count)
        ' The scenarios a client enumerates are the ones left.
        Dim names As New List(Of String)
        For Each s As IScenario In app.Scenarios
            names.Add(s.ScenarioRef.itemName)
        Next
        Assert.Equal({"Default Scenario"}, names)
        ' The last remaining scenario cannot be deleted; the call throws and the count stays at 1.
        Assert.ThrowsAny(Of Exception)(Sub() app.Scenarios.Delete("Default Scenario"))
        Assert.Equal(1S, app.Scenarios.Count)
    End Sub

    <Fact>
    Public Sub SolverSettingsReachTheBasisReport()
        Dim host As New RecordingCallBack
        Dim app = GasTree(host)
        Dim data = Networks.Settings()
        data.AtmosphericPressure = 1.2
        data.AmbientTemperature = 30
        data.LoopIterationLimit = 77
        app.Solver.SetInputData(data)
        ' The scenario override replaces the ambient temperature of 30 in the report, which shows
        ' -5.
        app.Solver.SetScenarioAmbientTemperatureOverride(-5)
        ' The report opens the run: all its lines come before the sources are calculated.
        Dim basisBeforeSources = -1
        host.OnStatus = Sub(m) If basisBeforeSources < 0 Then basisBeforeSources = host.Messages.Count
        modGlobal.Solver.StartMe(True, True)
        Assert.Equal(host.Messages.FindAll(Function(m) m.StartsWith("2 Basis: ")).Count, basisBeforeSources)
        Assert.Contains(host.Messages, Function(m) m.Contains("Atmospheric Pressure = 1.20000 bar abs"))
        Assert.Contains(host.Messages, Function(m) m.Contains("Ambient Temperature = -5.00 C"))
        Assert.Contains(host.Messages, Function(m) m.Contains("Loop Iterations  Limit = 77"))
        ' The run is bracketed by a start trace and a timing trace.
        Assert.StartsWith("Calculations Started At ", host.Traces.First())
        Assert.StartsWith("Calculation Time = ", host.Traces.Last())
    End Sub

    <Fact>
    Public Sub ItemDataReachesTheEngineAndShapesItsResults()
        Dim host As New RecordingCallBack
        Dim app = GasTree(host)
        app.VerticalSeparators.Item("VS").SetInputData(New FNetActXVertSepInputData With {
            .Name = "VS", .Diameter = 1500, .LossMethod = 1, .SwageTwoPhase = 1, .SwageMethod = 1,
            .SwageCompressibleTransition = 10, .NoVapCompBasis = fntCompBasis.fntMoles, .NoVapCompValues = {0, 0, 1, 1}})
        app.HorizontalSeparators.Item("HS").SetInputData(New FNetActXHorSepInputData With {
            .Name = "HS", .Diameter = 1800, .LiquidLevel = 900, .LossMethod = 1, .SwageTwoPhase = 1, .SwageMethod = 1,
            .SwageCompressibleTransition = 10, .NoVapCompBasis = fntCompBasis.fntMass, .NoVapCompValues = {1, 0, 0, 0}})
        Dim vs As clsVSep = app.VerticalSeparators.Item("VS").VsepRef
        Assert.Equal({0, 0, 0.5, 0.5}, vs.NoVapourComposition.FractionArray)
        ' A mass basis is stored as 1.
        Assert.Equal(1, app.HorizontalSeparators.Item("HS").HsepRef.NoVapourComposition.Basis)

        ' Each source in the active scenario has its flow, pressure and normalised composition.
        Dim cv As clsSourceData = app.ControlValves.Item("CV").VlvRef.SourceData
        ' The control valve's source is a single-component feed whose molecular weight comes out
        ' as 16.043.
        Assert.Equal({5000.0, 8.0, 1.0}, {cv.MassFlow, cv.PresIn, cv.Composition(1)})
        Assert.Equal(16.043, cv.MolWt, 3)
        ' A connector loss method other than 0 or 1 rates the connector choke-only.
        app.Connectors.Item("C").SetInputData(New FNetActXConnectorInputData With {.Name = "C",
            .Angle = Networks.Unknown, .Length = Networks.Unknown, .LossMethod = 2, .CustomAIVAttenuation = Networks.Unknown})

        modGlobal.Solver.StartMe(False, True)
        ' Gives the flow area in square metres from a diameter in millimetres; for example, 154.05
        ' mm gives π/4 × 0.15405² ≈ 0.01864 m².
        Dim Area = Function(mm As Double) Math.PI / 4 * (mm / 1000) ^ 2
        ' The flange and the drum sizes give the velocities there.
        Dim psv = app.ReliefValves.Item("PSV1")
        psv.PreGetResultInitialize("Default Scenario")
        Dim flange = psv.PsvResult()
        ' The velocity is mass flow divided by density and area: 20000 kg/h is 5.556 kg/s, divided
        ' by the outlet density and the flange area, checked to one decimal place.
        Assert.Equal(20000 / 3600 / flange.DensityOutlet / Area(154.05), flange.VelocityOutlet, 1)
        Dim p6 = app.Pipes.Item("P6")
        p6.PreGetResultInitialize("Default Scenario")
        Dim body = app.VerticalSeparators.Item("VS").VsepResult()
        ' The drum's body velocity comes from the mass flow in P6 over its 1500 mm cross-section,
        ' checked to two decimal places.
        Assert.Equal(p6.MassFlow / 3600 / body.BodyDensity / Area(1500), body.BodyVelocity, 2)
        Dim p3 = app.Pipes.Item("P3")
        p3.PreGetResultInitialize("Default Scenario")
        ' P3 must lose pressure along its length and leave with a velocity under 100.
        Assert.True(p3.PresStatic(0) > p3.PresStatic(1) And p3.Velocity(1) < 100)
        ' The inlet line of PSV2 loses pressure.
        Dim psv2 = app.ReliefValves.Item("PSV2")
        psv2.PreGetResultInitialize("Default Scenario")
        Assert.True(psv2.InletLineResult().StaticInletPipePresDrop > 0)
    End Sub

    <Fact>
    Public Sub RatingAnInletLineGivesDropsThatGrowWithTheFlow()
        Dim app As New ZenviDex.Application
        AddHydrocarbons(app)
        app.ReliefValves.Add("PSV")
        ' The relief valve is given two inlet pipes, so the inlet line has more than one segment
        ' to rate.
        SetReliefValve(app, "PSV", 102.26, InletPipe(3, 102.26), InletPipe(2, 102.26))
        Dim psv = app.ReliefValves.Item("PSV")
        Dim drops As New List(Of tInletLineDp)
        For Each flow In {10000, 20000}
            psv.SetInputData(Source(flow, 12, 60, 0.85, 0.1, 0.05, 0))
            psv.RateInletLine()
            psv.PreGetResultInitialize("Default Scenario")
            drops.Add(psv.InletLineResult())
        Next
        For Each d In drops
            Assert.True(d.StaticInletPipePresDrop > 0)
            ' The total drop must exceed the static drop for each flow.
            Assert.True(d.TotalInletPipePresDrop > d.StaticInletPipePresDrop)
        Next
        ' Doubling the flow from 10000 to 20000 must more than double each drop, so the drops grow
        ' faster than the flow.
        Assert.True(drops(1).StaticInletPipePresDrop > 2 * drops(0).StaticInletPipePresDrop)
        Assert.True(drops(1).TotalInletPipePresDrop > 2 * drops(0).TotalInletPipePresDrop)
    End Sub

End Class
