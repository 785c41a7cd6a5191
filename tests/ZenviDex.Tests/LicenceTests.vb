Imports Xunit
Imports ZenviDex

Public Class LicenceTests

    ''' <summary>
    ''' A checker whose Validate throws, to show that a failing checker is also treated as no
    ''' licence.
    ''' </summary>
    Private Class ThrowingChecker
        Implements Initialisation.IInitApplication
        Public Function Validate(ByVal Query As String) As String Implements Initialisation.IInitApplication.Validate
            Throw New InvalidOperationException("no licence server")
        End Function
    End Class

    <Fact>
    Public Sub StartWithoutAValidLicenceLeavesTheSolverIdle()
        Dim app As New ZenviDex.Application
        Dim host As New RecordingCallBack
        app.SetSolverCallback(host)
        ' Clears the module-level licence check, so the first pass runs with no checker at all.
        modGlobal.ILicenseCheck = Nothing
        ' There are three cases: no checker, one that refuses, and one that throws. Each
        ' SetInitialisationCallback replaces the checker from the previous pass.
        For Each checker As Initialisation.IInitApplication In {Nothing, New Initialisation.LicenceChecker, New ThrowingChecker}
            If checker IsNot Nothing Then app.SetInitialisationCallback(checker)
            app.Solver.Start(True)
            app.Solver.RefreshTopologyAnalysis()
            Assert.False(app.Solver.IsActive)
            ' A refused or failed licence leaves the solver inactive, and the host receives no
            ' message, status or trace at all.
            Assert.Empty(host.Messages)
            Assert.Empty(host.Statuses)
            Assert.Empty(host.Traces)
        Next
    End Sub

End Class
