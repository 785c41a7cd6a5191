Imports ZenviDex

''' <summary>
''' The host's side of the engine for the tests: a callback that records what the engine reports.
''' </summary>
Public Class RecordingCallBack
    Implements ICallBack

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Statuses As New List(Of String)
    Public ReadOnly Traces As New List(Of String)
    ''' <summary>What the host does on each status line, as a user watching the run might.</summary>
    Public OnStatus As Action(Of String)

    Public Sub StatusUpdate(ByRef Panel As Short, ByRef Msg As String) Implements ICallBack.StatusUpdate
        Statuses.Add(Msg)
        If OnStatus IsNot Nothing Then OnStatus(Msg)
    End Sub

    Public Sub MessageUpdate(ByRef MsgType As Short, ByRef MsgCategory As String, ByRef Msg As String) Implements ICallBack.MessageUpdate
        Messages.Add(MsgType & " " & MsgCategory & ": " & Msg)
    End Sub

    Public Sub TraceUpdate(ByRef Msg As String) Implements ICallBack.TraceUpdate
        Traces.Add(Msg)
    End Sub

    Public Function GetFrameworkCurrentScenarioName() As String Implements ICallBack.GetFrameworkCurrentScenarioName
        Return "Default Scenario"
    End Function
End Class
