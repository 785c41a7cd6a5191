Imports Xunit
Imports ZenviDex

''' <summary>
''' Checks that the component list and every composition that depends on it stay the same length
''' through adds and deletes, and that estimation fills in the properties a component was not given.
''' </summary>
Public Class ComponentTests

    <Fact>
    Public Sub AddingAndDeletingComponentsKeepsEveryCompositionInStep()
        Dim app As New ZenviDex.Application
        app.Scenarios.Add("Fire")
        app.ReliefValves.Add("PSV")
        app.VerticalSeparators.Add("VS")
        app.HorizontalSeparators.Add("HS")
        app.Components.Add(1, "Methane", False)
        app.Components.Add(2, "Propane", False)
        ' The lookup uses lower case but expects the name as it was added, so lookup by name
        ' ignores case.
        Assert.Equal("Propane", Components("propane").itemName)
        Dim vs As clsVSep = app.VerticalSeparators.Item("VS").VsepRef
        Dim hs As clsHSep = app.HorizontalSeparators.Item("HS").HsepRef
        ' The lambda is evaluated again on each call, so later calls see the counts after each
        ' delete; Enumerable.Range(1, Scenarios.Count) walks the scenarios by their 1-based index.
        Dim sourceCounts = Function() From i In Enumerable.Range(1, Scenarios.Count)
                                      Select Scenarios(i).SourceDataOnKey("#PSV").Composition.ComponentCount()
        ' With "Fire" added there are two scenarios, and each keeps two components in the "#PSV"
        ' source composition.
        Assert.Equal({2, 2}, sourceCounts())
        Assert.Equal(2, vs.NoVapourComposition.ComponentCount)
        Assert.Equal(2, hs.NoVapourComposition.ComponentCount)
        ' After two adds, the vertical separator's first fraction is 1 and the horizontal
        ' separator's second fraction is 0.
        Assert.Equal(1.0, vs.NoVapourComposition(1))
        Assert.Equal(0.0, hs.NoVapourComposition(2))

        ' Delete finds "Methane" from a lower-case name and shrinks the collection, every
        ' scenario's source composition and both separator compositions.
        app.Components.Delete("methane")
        Assert.Equal(1S, app.Components.Count)
        Assert.Equal({1, 1}, sourceCounts())
        Assert.Equal(1, vs.NoVapourComposition.ComponentCount)
        Assert.Equal(1, hs.NoVapourComposition.ComponentCount)

        ' DeleteAll empties every composition, not just the collection.
        app.Components.DeleteAll()
        Assert.Equal({0, 0}, sourceCounts())
        Assert.Equal(0, vs.NoVapourComposition.ComponentCount)
    End Sub

    <Fact>
    Public Sub EstimateUnknownFillsTheMissingPropertiesFromTheGivenOnes()
        Dim app As New ZenviDex.Application
        app.Components.Add(1, "Light", True)
        app.Components.Add(2, "Heavy", True)
        ' Light is given a boiling point and a standard density; Heavy is given only a molecular
        ' weight of 200.
        Dim given As New Dictionary(Of String, FNetActXComponentInputData) From {
            {"Light", New FNetActXComponentInputData With {.Nbp = 250, .StdDensity = 550}},
            {"Heavy", New FNetActXComponentInputData With {.MolWt = 200}}}
        For Each name In given.Keys
            Dim d = given(name)
            d.Type = "HC"
            ' Every derived property starts as Networks.Unknown, so the component cannot be valid
            ' until EstimateUnknown runs.
            d.Vcrit = Networks.Unknown : d.Vchar = Networks.Unknown : d.pcrit = Networks.Unknown : d.Tcrit = Networks.Unknown
            d.Omega = Networks.Unknown : d.OmegaSrk = Networks.Unknown : d.WatsonK = Networks.Unknown : d.S = Networks.Unknown
            d.Ha = Networks.Unknown : d.Hb = Networks.Unknown : d.Hc = Networks.Unknown : d.Hd = Networks.Unknown
            d.He = Networks.Unknown : d.Hf = Networks.Unknown : d.ViscA = Networks.Unknown : d.ViscB = Networks.Unknown
            ' Properties the initialiser left unset are 0; here they are turned into Unknown, so
            ' only the given values survive.
            If d.MolWt = 0 Then d.MolWt = Networks.Unknown
            If d.Nbp = 0 Then d.Nbp = Networks.Unknown
            If d.StdDensity = 0 Then d.StdDensity = Networks.Unknown
            app.Components.Item(name).SetInputData(d)
            Assert.False(app.Components.Item(name).IsValid)
            app.Components.Item(name).EstimateUnknown()
            Assert.True(app.Components.Item(name).IsValid)
        Next
        ' The same components are read back through modGlobal and keyed by itemName, to check what
        ' estimation stored.
        Dim c = modGlobal.Components.Components.Cast(Of clsComponent).ToDictionary(Function(x) x.itemName)
        For Each x In c.Values
            ' The critical temperature must lie between 1.1 and 2.5 times the boiling point; for
            ' Light's boiling point of 250 that is 275 to 625.
            Assert.InRange(x.Tc, x.Nbp * 1.1, x.Nbp * 2.5)
            Assert.InRange(x.pc, 5, 80)
            Assert.InRange(x.Omega, 0, 1.5)
            Assert.InRange(x.Vchar, 0.05, 2)
            Assert.InRange(x.StdDensity, 400, 1000)
        Next
        ' Heavy, given only its molecular weight, must come out heavier than Light on each
        ' property that is compared.
        Assert.True(c("Heavy").Nbp > c("Light").Nbp)
        Assert.True(c("Heavy").Vchar > c("Light").Vchar)
        Assert.True(c("Heavy").MolWt > c("Light").MolWt)
    End Sub

End Class
