''' <summary>
''' Wraps a clsScenario that friend code sets and reads through ScenarioRef; Class_Terminate_Renamed
''' clears that reference.
''' </summary>
Public Class IScenario
    Private myScenario As clsScenario

    Friend Property ScenarioRef() As clsScenario
        Get
            ScenarioRef = Me.myScenario
        End Get
        Set(ByVal Value As clsScenario)
            Me.myScenario = Value
        End Set
    End Property

    Private Sub Class_Terminate_Renamed()

        myScenario = Nothing

    End Sub

End Class
