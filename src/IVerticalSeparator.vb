' Wraps one clsVSep node, held in myVsep and set through VsepRef, as a public vertical separator.
' The read-only properties and VsepResult copy body pressure, temperature, density and velocity
' out of the node, and the setters write input data, names and pipe connections back into it.
' Connection changes go through the node's ConSet and ConKill, and each successful edit calls
' Scenarios.DirtyAll. SetName takes the node out of the shared Nodes collection and puts it back
' under its new key.
Imports ZenviDex.Enums

Public Class IVerticalSeparator

    Private myVsep As clsVSep
    Friend Property VsepRef() As clsVSep
        Get
            VsepRef = myVsep
        End Get
        Set(ByVal Value As clsVSep)
            myVsep = Value
        End Set
    End Property

    Public ReadOnly Property BodyPressure() As Double
        Get
            BodyPressure = myVsep.PresBody
        End Get
    End Property

    Public ReadOnly Property BodyTemperature() As Double
        Get
            BodyTemperature = myVsep.TempBody
        End Get
    End Property

    Public ReadOnly Property BodyDensity() As Double
        Get
            BodyDensity = myVsep.DenBody
        End Get
    End Property

    Public ReadOnly Property BodyVelocity() As Double
        Get
            BodyVelocity = myVsep.VelBody
        End Get
    End Property
    Public Sub PreGetResultInitialize(ByRef Scenario As String)
    End Sub
    ' Perform GetResult Cleanup
    Public Sub PostGetResultCleanUp()
    End Sub
    Public Function VsepResult() As tVsepResult
        ' Any failure while reading the node is re-raised with the separator's name as the error
        ' source.
        On Error GoTo Result_err
        VsepResult.BodyPressure = myVsep.PresBody
        VsepResult.BodyTemperature = myVsep.TempBody
        VsepResult.BodyDensity = myVsep.DenBody
        VsepResult.BodyVelocity = myVsep.VelBody
        Exit Function
Result_err:
        Err.Raise(-2147220633, myVsep.itemName, "", "", "0")
    End Function
    Public Sub setConnection(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipekey As String, ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        On Error GoTo Connect_err
        ' An end counts as free only when its ConIndex reads -32767; the pipe end must also have
        ' no ConObject.
        If myVsep.ConIndex(ConnectionIdx) <> -32767 Then
            Err.Raise(-2147220613, "Flarenet.Pipe", "Connection Index Not Free", "", 0)
            Exit Sub
        End If
        Dim targetPipe As IUnitOp
        ' The pipe is found by key in Pipes; Connect instead takes the IPipe object itself.
        targetPipe = Pipes.OnKey(Pipekey)
        If Not targetPipe.ConObject(PipeConnectionIdx) Is Nothing Or targetPipe.ConIndex(PipeConnectionIdx) <> -32767 Then
            Err.Raise(-2147220611, "Flarenet.Pipe", "Target Connection Not Free", "", 0)
            Exit Sub
        End If
        myVsep.ConSet(ConnectionIdx, targetPipe, PipeConnectionIdx)
        Scenarios.DirtyAll()
        Exit Sub
Connect_err:
        ' The handler re-raises with the same details, so both the checks above and any other
        ' failure reach the caller.
        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
    End Sub
    Public Sub Connect(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipe As IPipe, ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        On Error GoTo Connect_err
        If myVsep.ConIndex(ConnectionIdx) <> -32767 Then
            Err.Raise(-2147219413, "Flarenet.VerticalSeparator", "Connection Index Not Free", "", 0)
            Exit Sub
        End If
        If Pipe Is Nothing Then
            Err.Raise(-2147219412, "Flarenet.VerticalSeparator", "Invalid Connection Object", "", 0)
            Exit Sub
        End If
        ' Both sides are checked before ConSet, so a failed check leaves the separator and the
        ' pipe unchanged.
        If Pipe.PipeRef.ConObject(PipeConnectionIdx) IsNot Nothing Or Pipe.PipeRef.ConIndex(PipeConnectionIdx) <> -32767 Then
            Err.Raise(-2147219411, "Flarenet.VerticalSeparator", "Target Connection Not Free", "", 0)
            Exit Sub
        End If
        myVsep.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)
        Scenarios.DirtyAll()
        Exit Sub
Connect_err:
        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
    End Sub

    Public Sub Disconnect(ByRef ConnectionIdx As Enums.fntNodeEnd)
        ' Errors are ignored and an end with no ConObject is left as it is; ConKill is given the
        ' uppercased name of the connected object.
        On Error Resume Next
        If Not (myVsep.ConObject(ConnectionIdx) Is Nothing) Then
            myVsep.ConKill(UCase(myVsep.ConObject(ConnectionIdx).itemName))
        End If
    End Sub


    Private Sub Class_Terminate_Renamed()
        myVsep = Nothing
    End Sub
    ''' <summary>
    ''' Renames through SetName. An unsized NoVapCompValues keeps the no-vapour composition.
    ''' </summary>
    Public Sub SetInputData(ByRef vsepData As FNetActXVertSepInputData)
        ' SetName runs first and this method has no handler, so a duplicate name raises to the
        ' caller before any field is written.
        SetName(vsepData.Name)
        myVsep.Location = vsepData.Location
        myVsep.Ignored = vsepData.Ignored
        myVsep.Diameter = vsepData.Diameter
        myVsep.LossMethod = vsepData.LossMethod
        myVsep.Isothermal = vsepData.Isothermal
        myVsep.TwoPhase = vsepData.SwageTwoPhase
        myVsep.Incomp = vsepData.SwageMethod
        myVsep.IncompTran = vsepData.SwageCompressibleTransition
        If vsepData.NoVapCompValues IsNot Nothing Then CompositionFromRecord(myVsep.NoVapourComposition, vsepData.NoVapCompBasis, vsepData.NoVapCompValues)
        Scenarios.DirtyAll()
    End Sub

    Public Sub SetName(ByRef myName As String)
        Dim NewTag As String
        Dim NewKey As String
        NewKey = UCase(myName)
        NewTag = AddKey(NewKey)
        Dim Ret As Integer
        Ret = Nodes.IndexOnKey(NewTag)
        ' A key already in Nodes is refused unless it is this separator's own key, so renaming to
        ' the same name succeeds.
        If (Ret <> -1) And (NewTag <> myVsep.Key) Then
            Err.Raise(-2147219600, "Flarenet.VerticalSeparator", "Name Already Exists", "", 0)
            Exit Sub
        End If
        ' NewTag is reused for the current key, and Ret records the entry's old position before
        ' the entry is removed.
        NewTag = myVsep.Key
        Ret = Nodes.IndexOnKey(NewTag)
        myVsep.itemName() = AddKey(myName)
        Nodes.Remove(NewTag)
        ' With five nodes and the separator fifth, removal leaves four, so Ret 5 equals 4 + 1 and
        ' the entry is appended; otherwise Ret is passed to Nodes.Add together with the entry.
        If Ret = Nodes.Count + 1 Then
            Nodes.Add(myVsep)
        Else
            Nodes.Add(myVsep, Ret)
        End If
    End Sub

End Class
