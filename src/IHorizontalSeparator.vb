''' <summary>
''' Wraps one clsHSep horizontal separator for outside callers: it reads body results, sets inputs,
''' links the separator to pipe ends and renames it. Body results are read straight from the
''' separator object, so the scenario setup and cleanup calls are empty and no -32767 default
''' applies. Both connect methods require free ends on both sides, link through ConSet, and then
''' mark all scenarios dirty. SetInputData renames first through SetName and then copies each input
''' field.
''' </summary>
Public Class IHorizontalSeparator
    Private myHsep As clsHSep
    Friend Property HsepRef() As clsHSep
        Get
            Return myHsep
        End Get
        Set(ByVal Value As clsHSep)
            myHsep = Value
        End Set
    End Property

    'return the body pressure for user defined case
    ReadOnly Property BodyPressure() As Double
        Get
            ' Read directly from the separator, so myHsep must be set; there is no scenario
            ' selection here.
            BodyPressure = myHsep.PresBody
        End Get
    End Property

    'return the body temperature for user defined case
    ReadOnly Property BodyTemperature() As Double
        Get
            BodyTemperature = myHsep.TempBody
        End Get
    End Property

    'return the body density for user defined case
    ReadOnly Property BodyDensity() As Double
        Get
            BodyDensity = myHsep.DenBody
        End Get
    End Property

    'return the body velocity for user defined case
    ReadOnly Property BodyVelocity() As Double
        Get
            BodyVelocity = myHsep.VelBody
        End Get
    End Property

    ''' <summary>
    ''' Left empty; the Scenario argument has no effect on these results.
    ''' </summary>
    Public Sub PreGetResultInitialize(ByRef Scenario As String)
    End Sub

    Public Sub PostGetResultCleanUp()
    End Sub
    Public Function HsepResult() As tHsepResult
        On Error GoTo SubError
        HsepResult.BodyPressure = myHsep.PresBody
        HsepResult.BodyTemperature = myHsep.TempBody
        HsepResult.BodyDensity = myHsep.DenBody
        HsepResult.BodyVelocity = myHsep.VelBody
        Exit Function
SubError:
        ' Errors, such as a Nothing myHsep, are re-raised with the separator's name as the source.
        Err.Raise(-2147220633, myHsep.itemName)
    End Function
    Public Sub setConnection(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipekey As String, ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        On Error GoTo SubError
        ' As for the valve, -32767 marks a free end; anything else raises.
        If Not myHsep.ConIndex(ConnectionIdx) = -32767 Then
            Err.Raise(-2147220613, "Flarenet.Pipe", "Connection Index Not Free")
            Exit Sub
        End If
        Dim tmpPipe As IUnitOp
        tmpPipe = Pipes.OnKey(Pipekey)
        If Not tmpPipe.ConObject(PipeConnectionIdx) Is Nothing Or Not tmpPipe.ConIndex(PipeConnectionIdx) = -32767 Then
            Err.Raise(-2147220611, "Flarenet.Pipe", "Target Connection Not Free")
            Exit Sub
        End If
        myHsep.ConSet(ConnectionIdx, tmpPipe, PipeConnectionIdx)
        ' A new link marks every scenario dirty.
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
SubError:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    Public Sub Connect(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipe As IPipe, ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        On Error GoTo SubError
        If Not myHsep.ConIndex(ConnectionIdx) = -32767 Then
            Err.Raise(-2147219413, "Flarenet.HorizontalSeparator", "Connection Index Not Free")
            Exit Sub
        End If
        If Pipe Is Nothing Then
            Err.Raise(-2147219412, "Flarenet.HorizontalSeparator", "Invalid Connection Object")
            Exit Sub
        End If
        If Not Pipe.PipeRef.ConObject(PipeConnectionIdx) Is Nothing Or Not Pipe.PipeRef.ConIndex(PipeConnectionIdx) = -32767 Then
            Err.Raise(-2147219411, "Flarenet.HorizontalSeparator", "Target Connection Not Free")
            Exit Sub
        End If
        ' Links the wrapper's PipeRef after checks on both ends and on a Nothing pipe.
        myHsep.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
SubError:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    Public Sub Disconnect(ByRef ConnectionIdx As Enums.fntNodeEnd)
        ' Errors are ignored, so a bad index or an unlinked end does nothing.
        On Error Resume Next
        If Not myHsep.ConObject(ConnectionIdx) Is Nothing Then
            myHsep.ConKill(UCase(myHsep.ConObject(ConnectionIdx).itemName))
        End If
    End Sub
    Private Sub Class_Terminate_Renamed()
        myHsep = Nothing
    End Sub
    ''' <summary>
    ''' Renames through SetName. An unsized NoVapCompValues keeps the no-vapour composition.
    ''' </summary>
    Public Sub SetInputData(ByRef hsepData As FNetActXHorSepInputData)
        ' If the new name clashes, SetName raises before any field is copied.
        SetName(hsepData.Name)
        myHsep.Location = hsepData.Location
        myHsep.Ignored = hsepData.Ignored
        myHsep.Diameter = hsepData.Diameter
        myHsep.LiquidLevel = hsepData.LiquidLevel
        myHsep.LossMethod = hsepData.LossMethod
        myHsep.Isothermal = hsepData.Isothermal
        myHsep.TwoPhase = hsepData.SwageTwoPhase
        myHsep.Incomp = hsepData.SwageMethod
        myHsep.IncompTran = hsepData.SwageCompressibleTransition
        myHsep.PartialBody = hsepData.BodyDimension
        ' The no-vapour composition is replaced only when values are supplied.
        If hsepData.NoVapCompValues IsNot Nothing Then CompositionFromRecord(myHsep.NoVapourComposition, hsepData.NoVapCompBasis, hsepData.NoVapCompValues)
        Scenarios.DirtyAll(True, Nothing)
    End Sub
    ''' <summary>
    ''' Re-keys the separator and puts it back at its old place in Nodes; unlike the valve version,
    ''' no scenario data is touched.
    ''' </summary>
    Public Sub SetName(ByRef myName As String)
        Dim idx As Integer
        Dim mykey As String
        mykey = AddKey(UCase(myName))
        idx = Nodes.IndexOnKey(mykey)
        If Not idx = -1 And Not mykey = myHsep.Key Then
            Err.Raise(-2147219500, "Flarenet.HorizontalSeparator", "Name Already Exists")
            Exit Sub
        End If
        ' mykey now holds the old key, and it stays the removal key even though itemName changes
        ' first.
        mykey = myHsep.Key
        idx = Nodes.IndexOnKey(mykey)
        myHsep.itemName = AddKey(myName)
        Nodes.Remove(mykey)
        ' After removal, a separator that was last has idx = Count + 1 and is appended; otherwise
        ' it goes back to its old index.
        If idx = Nodes.Count + 1 Then
            Nodes.Add(myHsep, -32767, -32767, Nothing, Nothing)
        Else
            Nodes.Add(myHsep, idx, -32767, Nothing, Nothing)
        End If
    End Sub
End Class
