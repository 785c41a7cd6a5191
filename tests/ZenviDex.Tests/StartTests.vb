Imports Xunit
Imports ZenviDex

Public Class StartTests

    <Fact>
    Public Sub CreateObjectStartsTheEngineWithItsCollectionsAndDefaultScenario()
        ' Creation by name through CreateObject must yield the same class as New; the loop below
        ' checks both objects alike.
        Dim app As Object = CreateObject("ZenviDex.Application")
        Assert.IsType(Of ZenviDex.Application)(app)
        Dim direct As New ZenviDex.Application
        For Each a As ZenviDex.Application In {CType(app, ZenviDex.Application), direct}
            Assert.NotNull(a.Solver)
            Assert.NotNull(a.PreferencesRef)
            Assert.NotNull(a.Pipes)
            Assert.NotNull(a.Tees)
            Assert.NotNull(a.Components)
            ' A new engine holds exactly one scenario, reached through ItemByIndex starting at 1.
            Assert.Equal(1, a.Scenarios.Count)
            Assert.Equal("Default Scenario", a.Scenarios.ItemByIndex(1).ScenarioRef.itemName)
        Next
    End Sub

End Class
