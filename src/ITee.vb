''' <summary>
''' Provides access to a tee element within the Flarenet case.
''' </summary>
Public Class ITee
    ''' <summary>
    ''' Set through TeeRef. Every member dereferences it.
    ''' </summary>
    Private myTee As clsTee

    Friend Property TeeRef() As clsTee
        Get
            TeeRef = myTee
        End Get
        Set(ByVal Value As clsTee)
            myTee = Value
        End Set
    End Property

    ''' <summary>
    ''' Check if the current Miller distribution based in incompressible theory
    ''' </summary>
    Public ReadOnly Property BadMiller() As Boolean
        Get
            BadMiller = myTee.BadMiller
        End Get
    End Property

    ''' <summary>
    ''' TRUE means that the Miller or Swamee option was used to generate the two phase distribution and
    ''' the Mach number of the combined gas-liquid flow is high and the flow regime is annular.
    ''' TRUE also means that the Maximum Area Ratio Method was used to generate the two phase distribution and
    ''' the Mach number of the combined gas-liquid flow is high and the flow regime is annular and that
    ''' the proportion of the total energy that is represented by the kinetic energy is high.
    ''' </summary>
    Public ReadOnly Property SuspectMiller As Boolean
        Get
            Return myTee.SuspectMiller
        End Get
    End Property

    ''' <summary>
    ''' True means the Miller or Swamee option was used to generate the two phase distribution and
    ''' Mach number of the combined gas-liquid flow is high and the flow regime is annular and that dist. was extrapolated
    ''' OR if the Maximum Area Ratio Method was used to generate the
    ''' two phase distribution and that dist. was extrapolated.
    ''' </summary>
    Public ReadOnly Property SuspectMillerExtrapolated As Boolean
        Get
            Return myTee.SuspectMillerExtrapolated
        End Get
    End Property

    ''' <summary>
    ''' True means the Miller or Swamee option was used to generate the two phase distribution and
    ''' Mach number of the combined gas-liquid flow is high and the flow regime is annular and that dist. was too low
    ''' OR if the Maximum Area Ratio Method was used to generate the
    ''' two phase distribution and that dist. was too low.
    ''' </summary>
    Public ReadOnly Property SuspectMillerTooLow As Boolean
        Get
            Return myTee.SuspectMillerTooLow
        End Get
    End Property

    ''' <summary>
    ''' Give the resistance factor based on Miller method.
    ''' </summary>
    Public ReadOnly Property SuspectMillerK As Double
        Get
            Return myTee.SuspectMillerK
        End Get
    End Property

    ''' <summary>
    ''' Set allows the connection to a unit operation via index
    ''' </summary>
    Public Sub setConnection(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipekey As String, ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        On Error GoTo Set_err

        ' -32767 marks a free connection slot. The tee end must be free, and the pipe end must
        ' have no object and an index of -32767.
        If myTee.ConIndex(ConnectionIdx) <> -32767 Then
            Err.Raise(-2147220613, "Flarenet.Pipe", "Connection Index Not Free")
            Exit Sub
        End If

        Dim Pipe As IUnitOp = Pipes.OnKey(Pipekey)
        If Not Pipe.ConObject(PipeConnectionIdx) Is Nothing Or Pipe.ConIndex(PipeConnectionIdx) <> -32767 Then
            Err.Raise(-2147220611, "Flarenet.Pipe", "Target Connection Not Free")
            Exit Sub
        End If

        myTee.ConSet(ConnectionIdx, Pipe, PipeConnectionIdx)
        ' Every scenario is marked dirty because the network topology changed.
        Call Scenarios.DirtyAll(True)
        Exit Sub

Set_err:
        ' Any error is passed on to the caller, so no connection is made.
        Err.Raise(Err.Number, Err.Source, Err.Description)

    End Sub

    ''' <summary>
    ''' Connect allows the connection to a unit operation via the object
    ''' </summary>
    Public Sub Connect(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipe As IPipe, ByRef PipeConnectionIdx As Enums.fntPipeEnd)

        On Error GoTo Connect_err
        If myTee.ConIndex(ConnectionIdx) <> -32767 Then
            Err.Raise(-2147219013, "Flarenet.Tee", "Connection Index Not Free")
            Exit Sub
        End If
        ' Checked before Pipe.PipeRef is dereferenced.
        If Pipe Is Nothing Then
            Err.Raise(-2147219012, "Flarenet.Tee", "Invalid Connection Object")
            Exit Sub
        End If
        If Not Pipe.PipeRef.ConObject(PipeConnectionIdx) Is Nothing Or Pipe.PipeRef.ConIndex(PipeConnectionIdx) <> -32767 Then
            Err.Raise(-2147219011, "Flarenet.Tee", "Target Connection Not Free")
            Exit Sub
        End If
        myTee.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)
        Call Scenarios.DirtyAll(True)
        Exit Sub

Connect_err:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Sub Disconnect(ByRef ConnectionIdx As Enums.fntNodeEnd)
        On Error Resume Next
        ' Does nothing when this end has no connected object. The object is released by its
        ' uppercased name.
        If Not myTee.ConObject(ConnectionIdx) Is Nothing Then myTee.ConKill(UCase(myTee.ConObject(ConnectionIdx).itemName))
    End Sub

    Private Sub Class_Terminate_Renamed()
        myTee = Nothing
    End Sub

    ''' <summary>
    ''' SetInputData allows a user to configure a tee from its input data
    ''' </summary>
    Public Sub SetInputData(ByRef teeData As FNetActXTeeInputData)
        Dim teeIdx As Integer
        Dim teeKey As String
        ' Keys are built from the uppercased name, so names that differ only in case clash.
        ' Keeping the tee's own name is allowed. There is no error handler, so a clash reaches the
        ' caller before anything changes.
        teeKey = AddKey(UCase(teeData.Name))
        teeIdx = Nodes.IndexOnKey(teeKey)
        If teeIdx <> -1 And teeKey <> myTee.key Then
            Err.Raise(-2147219100, "Flarenet.Tee", "Name Already Exists")
            Exit Sub
        End If
        ' The tee is removed under its old key, renamed, then put back at teeIdx, so node
        ' positions are kept. If it was last, Remove leaves Count = teeIdx - 1 and it is appended
        ' instead. For example, a tee at 5 of 5 nodes is appended after Count drops to 4.
        teeKey = myTee.key
        teeIdx = Nodes.IndexOnKey(teeKey)
        myTee.itemName = AddKey(teeData.Name)
        Nodes.Remove(teeKey)
        If teeIdx = Nodes.Count + 1 Then
            Nodes.Add(myTee)
        Else
            Nodes.Add(myTee, teeIdx)
        End If
        myTee.Location = teeData.Location
        myTee.Ignored = teeData.Ignored
        myTee.Angle = teeData.Angle
        myTee.BodyMatches = teeData.Body
        myTee.CustomAIVAttenuation = teeData.CustomAIVAttenuation
        myTee.LossMethod = teeData.LossMethod
        myTee.MillerExtrapolate = teeData.MillerChartExtrapolate
        myTee.ConnectorIfIncomplete = teeData.ConnectorIfIncomplete
        myTee.Isothermal = teeData.IsothermalPressureDrop
        myTee.TwoPhase = teeData.SwageTwoPhase
        myTee.Incomp = teeData.SwageMethod
        myTee.IncompTran = teeData.SwageCompTransition
        myTee.PartialBody = teeData.SwageBodyDimension
    End Sub

    Public Sub SetName(ByRef myName As String)
        Dim teeIdx As Integer
        Dim teeKey As String
        ' Same name rule as SetInputData: uppercase keys, own name allowed, and a clash reaches
        ' the caller.
        teeKey = AddKey(UCase(myName))
        teeIdx = Nodes.IndexOnKey(teeKey)
        If teeIdx <> -1 And teeKey <> myTee.key Then
            Err.Raise(-2147219100, "Flarenet.Tee", "Name Already Exists")
            Exit Sub
        End If
        ' Removed under the old key and re-added at the same position, or appended when it was
        ' last.
        teeKey = myTee.key
        teeIdx = Nodes.IndexOnKey(teeKey)
        myTee.itemName = AddKey(myName)
        Nodes.Remove(teeKey)
        If teeIdx = Nodes.Count + 1 Then
            Nodes.Add(myTee)
        Else
            Nodes.Add(myTee, teeIdx)
        End If
    End Sub
End Class
