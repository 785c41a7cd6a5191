' Stand-in for the host program's Initialisation library, which cannot be had: it holds only what
' ZenviDex uses of it. The host hands an IInitApplication to Application.SetInitialisationCallback,
' and the engine asks it to validate its licence before the solver runs.
Namespace Initialisation

    Public Interface IInitApplication
        Function Validate(ByVal Query As String) As String
    End Interface

    ''' <summary>
    ''' The host's licence checker, standing in for a licence server: it always refuses, whatever
    ''' the query.
    ''' </summary>
    Public Class LicenceChecker
        Implements IInitApplication

        Public Function Validate(ByVal Query As String) As String Implements IInitApplication.Validate
            Return "Refused"
        End Function
    End Class

End Namespace
