''' <summary>
''' Wraps a clsPsv relief valve node for outside callers, passing input records, renames and pipe
''' connections on to that node and reading per-scenario results from its clsSourceData. Results are
''' read inside a bracket: PreGetResultInitialize loads one scenario's source data into tmpSrcData,
''' the getters and result functions read it, and PostGetResultCleanUp clears it. Changes to inputs,
''' name or connections mark all scenarios dirty through Scenarios.DirtyAll. The value -32767 is
''' both the getters' no-data result and the marker of a free connection end.
''' </summary>
Public Class IReliefValve
    Private myPsv As clsPsv
    ''' <summary>
    ''' Holds the source data of the scenario picked by the last PreGetResultInitialize until
    ''' PostGetResultCleanUp sets it back to Nothing.
    ''' </summary>
    Private tmpSrcData As clsSourceData

    Friend Property PsvRef() As clsPsv
        Get
            PsvRef = Me.myPsv
        End Get
        Set(ByVal Value As clsPsv)
            Me.myPsv = Value
        End Set
    End Property

    Public ReadOnly Property PresStaticOutLet() As Double
        Get
            ' Each outlet getter returns -32767 when no scenario data is loaded rather than
            ' raising an error, so callers must test for that value.
            PresStaticOutLet = -32767
            If Not tmpSrcData Is Nothing Then PresStaticOutLet = tmpSrcData.PresCalc
        End Get
    End Property

    Public ReadOnly Property VelocityOutlet() As Double
        Get
            VelocityOutlet = -32767
            If Not tmpSrcData Is Nothing Then VelocityOutlet = tmpSrcData.VelCalc
        End Get
    End Property

    Public ReadOnly Property VelocityUsedOutlet() As Double
        Get
            VelocityUsedOutlet = -32767
            If Not tmpSrcData Is Nothing Then VelocityUsedOutlet = tmpSrcData.VelCalcUsed
        End Get
    End Property


    Public ReadOnly Property SonicVelocityOutlet() As Double
        Get
            SonicVelocityOutlet = -32767
            If Not tmpSrcData Is Nothing Then SonicVelocityOutlet = tmpSrcData.SonicCalc
        End Get
    End Property

    Public ReadOnly Property DensityOutlet() As Double
        Get
            DensityOutlet = -32767
            If Not tmpSrcData Is Nothing Then DensityOutlet = tmpSrcData.DenCalc
        End Get
    End Property

    Public ReadOnly Property TempOutLet() As Double
        Get
            TempOutLet = -32767
            If Not tmpSrcData Is Nothing Then TempOutLet = tmpSrcData.TempCalc
        End Get
    End Property

    Public WriteOnly Property FlangeDiameter() As Double 'mm
        Set(ByVal Value As Double)
            If IsNumeric(Value) = False Then
                Err.Raise(vbObjectError + 1210, "Flarenet.ControlValve", "Invalid Data Type", "", 0)
            Else
                myPsv.Diameter = Value
            End If
        End Set
    End Property

    Public Sub PreGetResultInitialize(ByRef Scenario As String)
        ' Scenarios.Item takes the scenario name, and the valve's Key picks its own source data
        ' within that scenario.
        tmpSrcData = Scenarios.Item(Scenario).SourceDataOnKey(myPsv.Key)
    End Sub

    Public Sub PostGetResultCleanUp()
        tmpSrcData = Nothing
    End Sub

    Public Function PsvResult() As tPsvResult
        ' Unlike the getters, any failure here, such as tmpSrcData still being Nothing, is raised
        ' as error 871 with the valve's name as the source.
        On Error GoTo FnetErrHandler

        PsvResult.PresStaticOutLet = tmpSrcData.PresCalc
        PsvResult.VelocityOutlet = tmpSrcData.VelCalc
        PsvResult.VelocityUsedOutlet = tmpSrcData.VelCalcUsed
        PsvResult.SonicVelocityOutlet = tmpSrcData.SonicCalc
        PsvResult.DensityOutlet = tmpSrcData.DenCalc
        PsvResult.TempOutLet = tmpSrcData.TempCalc

        PsvResult.StaticInletPipePresDrop = tmpSrcData.StaticPresDrop
        PsvResult.TotalInletPipePresDrop = tmpSrcData.TotalPresDrop
        PsvResult.NonRecoverPresDrop = tmpSrcData.NonRecoverablePresDrop
        PsvResult.VelocityInlet = tmpSrcData.InletVelocity
        PsvResult.VelocityUsedInlet = tmpSrcData.InletVelocityUsed
        PsvResult.DensityInlet = tmpSrcData.InletDensity
        PsvResult.VaporFraction = tmpSrcData.VfCalc
        PsvResult.SPL = tmpSrcData.SPL

        Exit Function
FnetErrHandler:
        Err.Raise(vbObjectError + 871, myPsv.itemName, "", "", "0")
    End Function

    Public Function InletLineResult() As tInletLineDp
        ' Returns just the three inlet pressure drops that PsvResult also gives, with the same
        ' error 871 on failure.
        On Error GoTo FnetErrHandler

        InletLineResult.StaticInletPipePresDrop = tmpSrcData.StaticPresDrop
        InletLineResult.TotalInletPipePresDrop = tmpSrcData.TotalPresDrop
        InletLineResult.NonRecoverPresDrop = tmpSrcData.NonRecoverablePresDrop

        Exit Function
FnetErrHandler:
        Err.Raise(vbObjectError + 871, myPsv.itemName, "", "", "0")
    End Function

    Public Sub setConnection(ByRef ConnectionIdx As ZenviDex.Enums.fntNodeEnd, ByRef Pipekey As String, ByRef PipeConnectionIdx As ZenviDex.Enums.fntPipeEnd)
        On Error GoTo FnetErrHandler

        Dim tmpPipe As IUnitOp

        ' A valve end counts as free only when it reads -32767, so a taken end raises 891 before
        ' the pipe is looked up.
        If myPsv(ConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 891, "Flarenet.Pipe", "Connection Index Not Free", "", 0)
            Exit Sub
        End If
        tmpPipe = Pipes.OnKey(Pipekey)
        ' The pipe end must have neither a connected object nor an index other than -32767, and Or
        ' evaluates both tests.
        If tmpPipe.ConObject(PipeConnectionIdx) IsNot Nothing Or tmpPipe(PipeConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 893, "Flarenet.Pipe", "Target Connection Not Free", "", 0)
            Exit Sub
        End If

        ' ConSet links the chosen valve end to the chosen pipe end, and scenarios are dirtied only
        ' once a link has been made.
        myPsv.ConSet(ConnectionIdx, tmpPipe, PipeConnectionIdx)
        Scenarios.DirtyAll()

        Exit Sub
FnetErrHandler:
        ' Raised errors are passed on, so a taken end returns an error with no connection made.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    ''' <summary>
    ''' Does the same as setConnection but takes the pipe object, checks its PipeRef, adds a check
    ''' for a missing pipe and raises its own codes 1291 to 1293.
    ''' </summary>
    Public Sub Connect(ByRef ConnectionIdx As ZenviDex.Enums.fntNodeEnd, ByRef Pipe As IPipe, ByRef PipeConnectionIdx As ZenviDex.Enums.fntPipeEnd)
        On Error GoTo FnetErrHandler

        If myPsv(ConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 1291, "Flarenet.ReliefValve", "Connection Index Not Free", "", 0)
            Exit Sub
        End If
        If Pipe Is Nothing Then
            Err.Raise(vbObjectError + 1292, "Flarenet.ReliefValve", "Invalid Connection Object", "", 0)
            Exit Sub
        End If
        If Pipe.PipeRef.ConObject(PipeConnectionIdx) IsNot Nothing Or Pipe.PipeRef.ConIndex(PipeConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 1293, "Flarenet.ReliefValve", "Target Connection Not Free", "", 0)
            Exit Sub
        End If
        myPsv.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)
        Scenarios.DirtyAll()
        Exit Sub
FnetErrHandler:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Sub Disconnect(ByRef ConnectionIdx As ZenviDex.Enums.fntNodeEnd)
        ' Errors are skipped, and an end with nothing attached is left as it is; a connected end
        ' is freed by the upper-case name of the object attached to it.
        On Error Resume Next

        If myPsv.ConObject(ConnectionIdx) IsNot Nothing Then
            myPsv.ConKill(UCase(myPsv.ConObject(ConnectionIdx).itemName))
        End If
    End Sub


    Private Sub Class_Terminate_Renamed()

        myPsv = Nothing

    End Sub

    Public Sub RateInletLine()
        Dim tmpSrc As clsSourceData

        ' Rates the inlet line from the valve's own source data: the source is calculated first,
        ' then the inlet pressure drop is worked out between Initialise and Terminate of the
        ' fittings module.
        With Scenarios.Active
            tmpSrc = myPsv.SourceData
            If tmpSrc Is Nothing Then Err.Raise(vbObjectError + 1202, "Flarenet.ReliefValve", "Scenario Does Not Exist", "", 0)

            tmpSrc.Calculate(True, True, False)
            modFittings.Initialise()
            tmpSrc.CalculateInletPresDrop(True, myPsv, True)
            modFittings.Terminate()
        End With
    End Sub

    ''' <summary>
    ''' Renames through SetName. The first InletPipesCount entries of InletPipes replace the valve's
    ''' inlet pipes.
    ''' </summary>
    Public Sub SetInputData(ByRef reliefData As FNetActXReliefVlvInputData)
        Dim i As Integer

        ' A clashing name raises error 1204 here, before any other field of the valve is changed.
        SetName(reliefData.Name)

        myPsv.Location = reliefData.Location
        myPsv.MAWP = reliefData.MAWP
        myPsv.Diameter = reliefData.FlangeDiameter
        myPsv.Orifice = reliefData.Orifice
        ' Rating reads ValveArea (mm2), not the letter. An unknown letter gives -32767, no area.
        myPsv.ValveArea = OrificeAreaFromCode(UCase(Trim(reliefData.Orifice)))
        myPsv.ValveCount = reliefData.ValveCount
        myPsv.ValveType = reliefData.ValveType
        myPsv.MechPres = reliefData.MechanicalPressure
        myPsv.CustomAIVAttenuation = reliefData.CustomAIVAttenuation
        myPsv.IsentropicCalc = reliefData.UseIsenTropic

        ' Pipes past the third are dropped by AddInletPipe.
        myPsv.ClearInletPipes()
        ' InletPipesCount, not the array length, bounds the loop, and a count of zero leaves the
        ' valve with no inlet pipes.
        For i = 0 To reliefData.InletPipesCount - 1
            myPsv.AddInletPipe(NewInletPipe(reliefData.InletPipes(i)))
        Next

        Scenarios.DirtyAll()
    End Sub

    ''' <summary>
    ''' Sets the valve's source data in the active scenario only. An unsized CompValues keeps the
    ''' composition.
    ''' </summary>
    Public Sub SetInputData(ByRef srcData As FNetActXSourceInputData)
        Dim tmpSrc As clsSourceData

        tmpSrc = Scenarios.Active.SourceDataOnKey(myPsv.Key)

        SetSourceData(tmpSrc, srcData)

        Scenarios.DirtyAll()
    End Sub

    Public Sub SetName(ByRef myName As String)

        Dim tmpKey As String
        Dim idx As Integer
        Dim srcIdx As Integer
        Dim key As String
        Dim tmpCollection As Collection
        Dim tmpSrc As clsSourceData
        Dim i As Integer

        'Strips spaces and plus signs from input
        tmpKey = AddKey(UCase(myName))

        ' The new key may already be held by a node only when that key is this valve's own, so
        ' renaming to the current name passes.
        idx = Nodes.IndexOnKey(tmpKey)
        If idx <> -1 And tmpKey <> myPsv.Key Then Err.Raise(vbObjectError + 1204, "Flarenet.ReliefValve", "Name Already Exists For Node", "", 0)

        ' The old key, the position in Nodes and the source index are read before removal, so the
        ' valve can go back where it was.
        key = myPsv.Key

        idx = Nodes.IndexOnKey(key)

        srcIdx = Nodes.SourceIndexOnKey(key)

        tmpCollection = New Collection

        ' Source data is copied for each scenario from 1 to Scenarios.Count because
        ' DeleteFromScenarios below drops it; the copies go back through AddToScenarios after the
        ' rename.
        For i = 1 To Scenarios.Count
            tmpSrc = New clsSourceData
            tmpSrc.Copy(Scenarios(i).SourceDataOnKey(key))
            tmpCollection.Add(tmpSrc)
        Next

        Nodes.Remove(key, key)

        myPsv.DeleteFromScenarios()

        myPsv.itemName = AddKey(myName)

        ' After the removal Nodes holds one node fewer, so idx equal to Count + 1 means the valve
        ' was last and is appended. For example, with five nodes and the valve fifth, Count
        ' becomes 4 and idx 5 appends it; otherwise the valve is inserted at idx.
        If idx = (Nodes.Count + 1) Then
            Nodes.Add(myPsv, , , srcIdx)
        Else
            Nodes.Add(myPsv, idx, , srcIdx)
        End If

        'Put it back in the scenarios
        myPsv.AddToScenarios(, tmpCollection)

    End Sub

End Class
