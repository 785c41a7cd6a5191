''' <summary>
''' Wraps one clsOrifice node, held in myOrifice, and provides operations on it: linking its ends to
''' pipe ends, unlinking them, renaming it and loading its input data. Connect checks that both ends
''' are free before it calls ConSet, and its handler raises any error again for the caller. SetName
''' and SetInputData use the same rename sequence. They reject a name whose key another node holds,
''' then remove the node under its old key and add it back so Nodes indexes it under the new name,
''' at its old position where possible. OrificeRef must be set before any other member is used.
''' </summary>
Public Class IOrificePlate

    Private myOrifice As clsOrifice

    Friend Property OrificeRef() As clsOrifice
        Get
            OrificeRef = myOrifice
        End Get
        Set(ByVal Value As clsOrifice)
            myOrifice = Value
        End Set
    End Property

    Public Sub Connect(ByRef ConnectionIdx As ZenviDex.Enums.fntNodeEnd, ByRef Pipe As ZenviDex.IPipe, ByRef PipeConnectionIdx As ZenviDex.Enums.fntPipeEnd)
        ' With On Error GoTo L0 active, each Err.Raise below jumps to L0, which raises it again
        ' with the same number, source and text, so the Exit Sub lines after the raises are not
        ' reached.
        On Error GoTo L0
        ' A connection slot is free only when it holds -32767; any other value raises Connection
        ' Index Not Free.
        If myOrifice(ConnectionIdx) <> -32767 Then
            Err.Raise(-2147219213, "Flarenet.OrificePlate", "Connection Index Not Free")
            Exit Sub
        End If
        If Pipe Is Nothing Then
            Err.Raise(-2147219212, "Flarenet.OrificePlate", "Invalid Connection Object")
            Exit Sub
        End If
        ' The pipe end counts as taken if it has a connected object or an index other than -32767.
        If Pipe.PipeRef.ConObject(PipeConnectionIdx) IsNot Nothing Or Pipe.PipeRef.ConIndex(PipeConnectionIdx) <> -32767 Then
            Err.Raise(-2147219211, "Flarenet.OrificePlate", "Target Connection Not Free")
            Exit Sub
        End If

        Me.myOrifice.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)

        ' Reached only after ConSet succeeds, so a refused connection leaves the scenarios as they
        ' were.
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
L0:
        ' The error is raised again so the caller sees it.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Sub Disconnect(ByRef ConnectionIdx As ZenviDex.Enums.fntNodeEnd)
        ' With On Error Resume Next, a failure while unlinking is ignored and the caller is not
        ' told.
        On Error Resume Next
        ' The link is removed through the upper-cased name of the object connected at
        ' ConnectionIdx.
        If Me.myOrifice.ConObject(ConnectionIdx) IsNot Nothing Then Me.myOrifice.ConKill(UCase$(Me.myOrifice.ConObject(ConnectionIdx).itemName))
    End Sub

    Private Sub Class_Terminate_Renamed()
        myOrifice = Nothing
    End Sub

    Public Sub SetInputData(ByRef orificeData As ZenviDex.FNetActXOrificeInputData)
        Dim newkey As String = AddKey(UCase$(orificeData.Name))


        Dim indx As Integer = Nodes.IndexOnKey(newkey)
        ' Keys are built from the upper-cased name, so the check ignores case, and a key already
        ' held by this same plate passes, so renaming to the current name is allowed.
        If indx <> -1 And newkey <> CStr(Me.myOrifice.Key) Then
            Err.Raise(-2147219400, "Flarenet.OrificePlate", "Name Already Exists")
            Exit Sub
        End If

        ' From here newkey and indx hold the plate's old key and position, which are needed to
        ' take it out of Nodes and put it back.
        newkey = CStr(Me.myOrifice.Key)
        indx = Nodes.IndexOnKey(newkey)
        Me.myOrifice.itemName = AddKey(orificeData.Name)

        Nodes.Remove(newkey, "")


        ' After removal Count is one smaller, so an old index equal to Count + 1 means the plate
        ' was last and is appended. For example, with 5 nodes and the plate at 5, Count becomes 4
        ' and 5 = 4 + 1. Otherwise it is put back at indx.
        If indx = Nodes.Count + 1 Then
            Nodes.Add(Me.myOrifice, -32767, -32767, Nothing, Nothing)
        Else
            Nodes.Add(Me.myOrifice, indx, -32767, Nothing, Nothing)
        End If

        Me.myOrifice.Location = orificeData.Location
        Me.myOrifice.Ignored = orificeData.Ignored
        ' Only one sizing input is kept: the first of Diameter, upstream ratio and downstream
        ' ratio that is not -32767 is stored, and the other two are set to -32767. If all three
        ' are -32767, the stored sizing is left unchanged.
        If (orificeData.Diameter <> -32767) Then
            Me.myOrifice.Diameter = orificeData.Diameter
            Me.myOrifice.DratioIn = -32767
            Me.myOrifice.DratioOut = -32767
        ElseIf (orificeData.UpstreamDiameterRatio <> -32767) Then
            Me.myOrifice.DratioIn = orificeData.UpstreamDiameterRatio
            Me.myOrifice.DratioOut = -32767
            Me.myOrifice.Diameter = -32767
        ElseIf (orificeData.DownstreamDiameterRatio <> -32767) Then
            Me.myOrifice.DratioOut = orificeData.DownstreamDiameterRatio
            Me.myOrifice.DratioIn = -32767
            Me.myOrifice.Diameter = -32767
        End If

        myOrifice.CustomAIVAttenuation = orificeData.CustomAIVAttenuation

        myOrifice.LossMethod = orificeData.LossMethod

        'Orifice swage model
        myOrifice.Isothermal = orificeData.Isothermal
        myOrifice.TwoPhase = orificeData.SwageTwoPhase
        myOrifice.Incomp = orificeData.SwageMethod
        myOrifice.IncompTran = orificeData.SwageCompressibleTrans

    End Sub

    ''' <summary>
    ''' Follows the same rename steps as SetInputData without loading any other data.
    ''' </summary>
    Public Sub SetName(ByRef myName As String)
        Dim newkey As String = AddKey(UCase$(myName))

        Dim indx As Integer = Nodes.IndexOnKey(newkey)
        If indx <> -1 And newkey <> CStr(Me.myOrifice.Key) Then
            Err.Raise(-2147219400, "Flarenet.OrificePlate", "Name Already Exists")
            Exit Sub
        End If

        newkey = CStr(Me.myOrifice.Key)
        indx = Nodes.IndexOnKey(newkey)
        Me.myOrifice.itemName = AddKey(myName)

        Nodes.Remove(newkey, "")


        If indx = Nodes.Count + 1 Then
            Nodes.Add(Me.myOrifice, -32767, -32767, Nothing, Nothing)
        Else
            Nodes.Add(Me.myOrifice, indx, -32767, Nothing, Nothing)
        End If

    End Sub

End Class
