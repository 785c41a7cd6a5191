Imports Xunit
Imports ZenviDex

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
        Dim vs As clsVSep = app.VerticalSeparators.Item("VS").VsepRef
        Dim hs As clsHSep = app.HorizontalSeparators.Item("HS").HsepRef
        Dim sourceCounts = Function() From i In Enumerable.Range(1, Scenarios.Count)
                                      Select Scenarios(i).SourceDataOnKey("#PSV").Composition.ComponentCount()
        Assert.Equal({2, 2}, sourceCounts())
        Assert.Equal(2, vs.NoVapourComposition.ComponentCount)
        Assert.Equal(2, hs.NoVapourComposition.ComponentCount)
        Assert.Equal(1.0, vs.NoVapourComposition(1))
        Assert.Equal(0.0, hs.NoVapourComposition(2))

        app.Components.Delete("methane")
        Assert.Equal(1S, app.Components.Count)
        Assert.Equal({1, 1}, sourceCounts())
        Assert.Equal(1, vs.NoVapourComposition.ComponentCount)
        Assert.Equal(1, hs.NoVapourComposition.ComponentCount)

        app.Components.DeleteAll()
        Assert.Equal({0, 0}, sourceCounts())
        Assert.Equal(0, vs.NoVapourComposition.ComponentCount)
    End Sub

End Class
