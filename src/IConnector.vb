''' <summary>
''' Wraps one connector node, a clsCon held in myConnector, and edits its pipe links and properties.
''' Connect and setConnection attach one end of the connector to one end of a pipe only when both
''' slots are free, where -32767 marks a free slot, and then mark all scenarios dirty. SetName and
''' SetInputData rename the connector by taking it out of the shared Nodes list and putting it back
''' at the same position, so its key and its order stay in step. ConnectorRef must be set before any
''' other member is used, since every member reads myConnector.
''' </summary>
Public Class IConnector
    Private myConnector As clsCon
    Friend Property ConnectorRef() As clsCon
        Get
            ConnectorRef = myConnector
        End Get
        Set(value As clsCon)
            myConnector = value
        End Set
    End Property

    Public Sub setConnection(ByRef ConnectionIdx As fntNodeEnd, ByRef Pipekey As String, ByRef PipeConnectionIdx As fntPipeEnd)
        Dim lu As IUnitOp
        On Error GoTo err
        ' The connector's own end must still hold -32767. Otherwise error 891 is raised and
        ' nothing changes.
        If myConnector(ConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 891, "Flarenet.Pipe", "Connection Index Not Free")
            Exit Sub
        End If
        ' The pipe is found by key in Pipes. Its chosen end must have neither an attached object
        ' nor a stored index.
        lu = Pipes.OnKey(Pipekey)
        If lu.ConObject(PipeConnectionIdx) IsNot Nothing Or lu(PipeConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 893, "Flarenet.Pipe", "Target Connection Not Free")
            Exit Sub
        End If
        ' ConSet gets the connector end, the pipe and the pipe end. DirtyAll runs only after
        ' ConSet succeeds.
        myConnector.ConSet(ConnectionIdx, lu, PipeConnectionIdx)
        Scenarios.DirtyAll()
        Exit Sub
err:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    Public Sub Connect(ByRef ConnectionIdx As fntNodeEnd, ByRef Pipe As IPipe, ByRef PipeConnectionIdx As fntPipeEnd)

        On Error GoTo err
        ' The connector's own slot is checked before the Pipe argument, so an occupied slot
        ' reports 2391 even when Pipe is Nothing.
        If myConnector(ConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 2391, "Flarenet.Connector", "Connection Index Not Free")
            Exit Sub
        End If
        If Pipe Is Nothing Then
            Err.Raise(vbObjectError + 2392, "Flarenet.Connector", "Invalid Connection Object")
            Exit Sub
        End If
        If Pipe.PipeRef.ConObject(PipeConnectionIdx) IsNot Nothing Or Pipe.PipeRef.ConIndex(PipeConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 2393, "Flarenet.Connector", "Target Connection Not Free")
            Exit Sub
        End If
        myConnector.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)
        Scenarios.DirtyAll()
        Exit Sub
err:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    Public Sub Disconnect(ByRef ConnectionIdx As fntNodeEnd)


        ' Errors are ignored here, so disconnecting a free or invalid end does nothing instead of
        ' raising.
        On Error Resume Next

        If myConnector.ConObject(ConnectionIdx) IsNot Nothing Then
            ' ConKill gets the attached object's name in upper case.
            myConnector.ConKill(UCase(myConnector.ConObject(ConnectionIdx).itemName))
        End If

        Exit Sub

    End Sub

    Private Sub Class_Terminate_Renamed()
        myConnector = Nothing
    End Sub
    Public Sub SetInputData(ByRef connectorData As FNetActXConnectorInputData)
        Dim ndx As Integer, tmp As String
        ' The new key is built from the upper-cased name. Finding that key on another node is a
        ' clash, but finding it on this connector is allowed, so saving the same name again works.
        ' On a clash, none of the fields below are applied.
        tmp = AddKey(UCase(connectorData.Name))
        ndx = Nodes.IndexOnKey(tmp)
        If ndx <> -1 And tmp <> myConnector.Key Then
            Err.Raise(vbObjectError + 2304, "Flarenet.Connector", "Name Already Exists")
        Else
            tmp = myConnector.Key
            ndx = Nodes.IndexOnKey(tmp)
            ' Putting the connector back at its old index keeps node order. With 5 nodes and this
            ' connector at 5, Remove leaves 4, ndx equals 4 + 1, and Add appends it. At position
            ' 3, Add(myConnector, 3) puts it back at 3.
            myConnector.itemName = AddKey(connectorData.Name)
            Nodes.Remove(tmp)

            If ndx = Nodes.Count + 1 Then
                Nodes.Add(myConnector)
            Else
                Nodes.Add(myConnector, ndx)
            End If

            myConnector.Location = connectorData.Location
            myConnector.Ignored = connectorData.Ignored

            ' -32767.0 means a value was not supplied. Angle wins when both are supplied, and
            ' Length is cleared. With only Length supplied, Angle is cleared. With neither, both
            ' stay as they were.
            If connectorData.Angle <> -32767.0 Then
                myConnector.Length = -32767.0
                myConnector.Angle = connectorData.Angle
            ElseIf connectorData.Length <> -32767.0 Then
                myConnector.Angle = -32767.0
                myConnector.Length = connectorData.Length
            End If
            myConnector.CustomAIVAttenuation = connectorData.CustomAIVAttenuation
            myConnector.LossMethod = connectorData.LossMethod
            myConnector.Isothermal = connectorData.Isothermal
            myConnector.TwoPhase = connectorData.TwoPhase
            ' SwageMethod is stored in Incomp and CompressibleTransition in IncompTran.
            myConnector.Incomp = connectorData.SwageMethod
            myConnector.IncompTran = connectorData.CompressibleTransition
        End If
    End Sub

    Public Sub SetName(ByRef myName As String)
        Dim ndx As Integer, tmp As String
        ' Uses the same rename rule and put-back step as SetInputData, without touching any other
        ' property.
        tmp = AddKey(UCase(myName))
        ndx = Nodes.IndexOnKey(tmp)
        If ndx <> -1 And tmp <> myConnector.Key Then
            Err.Raise(vbObjectError + 2304, "Flarenet.Connector", "Name Already Exists")
        Else
            tmp = myConnector.Key
            ndx = Nodes.IndexOnKey(tmp)
            myConnector.itemName = AddKey(myName)
            Nodes.Remove(tmp)

            If ndx = Nodes.Count + 1 Then
                Nodes.Add(myConnector)
            Else
                Nodes.Add(myConnector, ndx)
            End If
        End If
    End Sub


End Class
