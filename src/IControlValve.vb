''' <summary>
''' Wraps one clsVlv control valve for outside callers: it reads results for a chosen scenario, sets
''' inputs, links the valve to pipe ends and renames it. Result reads need PreGetResultInitialize
''' first, which caches the valve's source data for a named scenario in tmpSrcData.
''' PostGetResultCleanUp should come after, which clears that cache. While the cache is empty, the
''' single-value properties return -32767, and VlvResult and InletLineResult raise an error naming
''' the valve. Input setters change the valve, its place in Nodes and its per-scenario source data,
''' then mark every scenario dirty.
''' </summary>
Public Class IControlValve
    ''' <summary>
    ''' The wrapped valve; every member except the result properties dereferences it, so VlvRef must
    ''' be set before they are used.
    ''' </summary>
    Private myVlv As clsVlv
    ''' <summary>
    ''' Source data for one scenario, held only between PreGetResultInitialize and
    ''' PostGetResultCleanUp and Nothing otherwise.
    ''' </summary>
    Private tmpSrcData As clsSourceData
    Friend Property VlvRef() As clsVlv
        Get
            Return myVlv
        End Get
        Set(ByVal Value As clsVlv)
            myVlv = Value
        End Set
    End Property

    'return the static pressure at Outlet for user defined condition
    ReadOnly Property PresStaticOutLet() As Double
        Get
            ' -32767 is the result when no scenario data is cached; the other result properties
            ' below follow the same pattern.
            PresStaticOutLet = -32767
            If tmpSrcData IsNot Nothing Then
                PresStaticOutLet = tmpSrcData.PresCalc
            End If
        End Get
    End Property

    'return the velocity at Outlet for user defined condition
    ReadOnly Property VelocityOutlet() As Double
        Get
            VelocityOutlet = -32767
            If tmpSrcData IsNot Nothing Then
                VelocityOutlet = tmpSrcData.VelCalc
            End If
        End Get
    End Property

    'return the velocity used at Outlet for user defined condition
    ReadOnly Property VelocityUsedOutlet() As Double
        Get
            VelocityUsedOutlet = -32767
            If tmpSrcData IsNot Nothing Then
                VelocityUsedOutlet = tmpSrcData.VelCalcUsed
            End If
        End Get
    End Property

    'return the sonic velocity at Outlet for user defined condition
    ReadOnly Property SonicVelocityOutlet() As Double
        Get
            SonicVelocityOutlet = -32767
            If tmpSrcData IsNot Nothing Then
                SonicVelocityOutlet = tmpSrcData.SonicCalc
            End If
        End Get
    End Property

    'return the density at Outlet for user defined condition
    ReadOnly Property DensityOutlet() As Double
        Get
            DensityOutlet = -32767
            If tmpSrcData IsNot Nothing Then
                DensityOutlet = tmpSrcData.DenCalc
            End If
        End Get
    End Property

    'return the temperature at Outlet for user defined condition
    ReadOnly Property TempOutLet() As Double
        Get
            TempOutLet = -32767
            If tmpSrcData IsNot Nothing Then
                TempOutLet = tmpSrcData.TempCalc
            End If
        End Get
    End Property

    Public WriteOnly Property FlangeDiameter() As Double
        Set(ByVal Value As Double)
            If Not IsNumeric(Value) Then
                Err.Raise(-2147220294, "Flarenet.ControlValve", "Invalid Data Type")
            Else
                ' Zero and negative diameters raise, so only a positive value reaches the valve.
                If Value <= 0 Then
                    Err.Raise(-2147220293, "Flarenet.ControlValve", "Invalid Value")
                Else
                    myVlv.Diameter = Value
                End If
            End If
        End Set
    End Property

    Public Sub PreGetResultInitialize(ByRef Scenario As String)
        ' Finds the named scenario, then this valve's source data in it by the valve's key; the
        ' result stays cached for the property and result reads.
        tmpSrcData = Scenarios.Item(Scenario).SourceDataOnKey(myVlv.Key)
    End Sub

    Public Sub PostGetResultCleanUp()
        ' After this, property reads return -32767 again and the result functions raise.
        tmpSrcData = Nothing
    End Sub
    Public Function VlvResult() As tVlvResult
        ' Any failure while reading the cache, including a Nothing tmpSrcData, jumps to SubError.
        On Error GoTo SubError
        VlvResult.PresStaticOutLet = tmpSrcData.PresCalc
        VlvResult.VelocityOutlet = tmpSrcData.VelCalc
        VlvResult.VelocityUsedOutlet = tmpSrcData.VelCalcUsed
        VlvResult.SonicVelocityOutlet = tmpSrcData.SonicCalc
        VlvResult.DensityOutlet = tmpSrcData.DenCalc
        VlvResult.TempOutLet = tmpSrcData.TempCalc
        VlvResult.StaticInletPipePresDrop = tmpSrcData.StaticPresDrop
        VlvResult.TotalInletPipePresDrop = tmpSrcData.TotalPresDrop
        VlvResult.NonRecoverPresDrop = tmpSrcData.NonRecoverablePresDrop
        VlvResult.VelocityInlet = tmpSrcData.InletVelocity
        VlvResult.VelocityUsedInlet = tmpSrcData.InletVelocityUsed
        VlvResult.DensityInlet = tmpSrcData.InletDensity
        VlvResult.VaporFraction = tmpSrcData.VfCalc
        VlvResult.SPL = tmpSrcData.SPL
        Exit Function
SubError:
        ' Re-raised with the valve's name as the source, so the caller can tell which valve had no
        ' results.
        Err.Raise(-2147220633, myVlv.itemName)
    End Function
    ''' <summary>
    ''' Returns just the three inlet-pipe pressure-drop figures that VlvResult also carries, under
    ''' the same precondition.
    ''' </summary>
    Public Function InletLineResult() As tInletLineDp
        On Error GoTo SubError
        InletLineResult.StaticInletPipePresDrop = tmpSrcData.StaticPresDrop
        InletLineResult.TotalInletPipePresDrop = tmpSrcData.TotalPresDrop
        InletLineResult.NonRecoverPresDrop = tmpSrcData.NonRecoverablePresDrop
        Exit Function
SubError:
        Err.Raise(-2147220633, myVlv.itemName)
    End Function
    Public Sub setConnection(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipekey As String, ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        On Error GoTo SubError
        ' A connection index of -32767 marks a free valve end; any other value means that end is
        ' already linked.
        If Not myVlv.ConIndex(ConnectionIdx) = -32767 Then
            Err.Raise(-2147220613, "Flarenet.Pipe", "Connection Index Not Free")
            Exit Sub
        End If
        Dim tmpPipe As IUnitOp
        tmpPipe = Pipes.OnKey(Pipekey)
        ' The pipe end must have no object and a free index; if either is occupied, the call
        ' raises.
        If Not tmpPipe.ConObject(PipeConnectionIdx) Is Nothing Or Not tmpPipe.ConIndex(PipeConnectionIdx) = -32767 Then
            Err.Raise(-2147220611, "Flarenet.Pipe", "Target Connection Not Free")
            Exit Sub
        End If
        myVlv.ConSet(ConnectionIdx, tmpPipe, PipeConnectionIdx)
        Exit Sub
SubError:
        ' Re-raises the caught error with its own number, source and description, so the handler
        ' passes failures on instead of hiding them.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    ''' <summary>
    ''' Same checks as setConnection, but takes the pipe wrapper, rejects Nothing, and links the
    ''' wrapper's PipeRef.
    ''' </summary>
    Public Sub Connect(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipe As IPipe, ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        On Error GoTo SubError
        If Not myVlv.ConIndex(ConnectionIdx) = -32767 Then
            Err.Raise(-2147220213, "Flarenet.ControlValve", "Connection Index Not Free")
            Exit Sub
        End If
        If Pipe Is Nothing Then
            Err.Raise(-2147220212, "Flarenet.ControlValve", "Invalid Connection Object")
            Exit Sub
        End If
        If Not Pipe.PipeRef.ConObject(PipeConnectionIdx) Is Nothing Or Not Pipe.PipeRef.ConIndex(PipeConnectionIdx) = -32767 Then
            Err.Raise(-2147220211, "Flarenet.ControlValve", "Target Connection Not Free")
            Exit Sub
        End If
        myVlv.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)
        Exit Sub
SubError:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    Public Sub Disconnect(ByRef ConnectionIdx As Enums.fntNodeEnd)
        ' Errors are ignored, so a bad index or an unlinked end leaves the valve as it was.
        On Error Resume Next
        If Not myVlv.ConObject(ConnectionIdx) Is Nothing Then
            ' The link is removed by the upper-cased name of the object at that end.
            myVlv.ConKill(UCase(myVlv.ConObject(ConnectionIdx).itemName))
        End If
    End Sub
    Private Sub Class_Terminate_Renamed()
        myVlv = Nothing
    End Sub

    ''' <summary>
    ''' Rates the inlet line for the valve's own source data. Calculate must run before
    ''' CalculateInletPresDrop, and the fittings module is initialised only around that drop
    ''' calculation.
    ''' </summary>
    Public Sub RateInletLine()
        Dim tmpSce As clsScenario
        Dim tmpSrc As clsSourceData
        tmpSce = Scenarios.Active
        tmpSrc = myVlv.SourceData
        If tmpSrc Is Nothing Then
            Err.Raise(-2147220302, "Flarenet.ReliefValve", "Scenario Does Not Exist")
        End If
        tmpSrc.Calculate(True, True, False)
        modFittings.Initialise()
        tmpSrc.CalculateInletPresDrop(True, myVlv, True)
        modFittings.Terminate()
    End Sub
    ''' <summary>
    ''' Renames through SetName. The first InletPipesCount entries of InletPipes replace the valve's
    ''' inlet pipes.
    ''' </summary>
    Public Sub SetInputData(ByRef valveData As FNetActXControlVlvInputData)
        Dim i As Integer
        ' The rename runs first; if the name is taken, SetName raises and no other field is
        ' changed.
        SetName(valveData.Name)
        myVlv.Location = valveData.Location
        myVlv.Diameter = valveData.FlangeDiameter
        myVlv.CustomAIVAttenuation = valveData.CustomAIVAttenuation
        ' Pipes past the third are dropped by AddInletPipe.
        myVlv.ClearInletPipes()
        ' Takes entries 0 to InletPipesCount - 1; for example, a count of 2 adds entries 0 and 1,
        ' and a count of 0 leaves no inlet pipes.
        For i = 0 To valveData.InletPipesCount - 1
            myVlv.AddInletPipe(NewInletPipe(valveData.InletPipes(i)))
        Next
        ' Every scenario is marked dirty because these inputs are shared by all of them.
        Scenarios.DirtyAll(True, Nothing)
    End Sub
    ''' <summary>
    ''' Sets the valve's source data in the active scenario only. An unsized CompValues keeps the
    ''' composition.
    ''' </summary>
    Public Sub SetInputData(ByRef srcData As FNetActXSourceInputData)
        Dim tmpSrc As clsSourceData
        ' Looked up by the valve's key in the active scenario only, so other scenarios keep their
        ' source data.
        tmpSrc = Scenarios.Active.SourceDataOnKey(myVlv.Key)
        SetSourceData(tmpSrc, srcData)
        Scenarios.DirtyAll(True, Nothing)
    End Sub
    ''' <summary>
    ''' Re-keys the valve under a new name, keeping its position in Nodes, its source index and each
    ''' scenario's source data.
    ''' </summary>
    Public Sub SetName(ByRef myName As String)
        Dim idx As Integer, newidx As Integer, ConIdx As Integer
        Dim mykey As String
        Dim tmpcol As Collection
        Dim tmpSrc As clsSourceData
        ' Keys come from the upper-cased name, so a clash is case-insensitive. Renaming the valve
        ' to its own name in other casing passes, because the key equals the valve's own key.
        mykey = AddKey(UCase(myName))
        idx = Nodes.IndexOnKey(mykey)
        If Not idx = -1 And Not mykey = myVlv.Key Then
            Err.Raise(-2147220300, "Flarenet.ControlValve", "Name Already Exists For Node")
            Exit Sub
        End If
        ' From here on, mykey is the valve's old key.
        mykey = myVlv.Key
        idx = Nodes.IndexOnKey(mykey)
        ConIdx = Nodes.SourceIndexOnKey(mykey)
        ' Each scenario's source data is copied before DeleteFromScenarios runs, so it can be
        ' restored under the new key; reversing the order would lose it.
        tmpcol = New Collection
        For newidx = 1 To Scenarios.Count
            tmpSrc = New clsSourceData
            tmpSrc.Copy(Scenarios(newidx).SourceDataOnKey(mykey))
            tmpcol.Add(tmpSrc)
        Next
        Nodes.Remove(mykey, mykey)
        myVlv.DeleteFromScenarios()
        ' The stored name keeps the caller's casing, unlike the upper-cased key used for lookups.
        myVlv.itemName = AddKey(myName)
        ' After removal, a valve that was last has idx = Count + 1 and is appended. For example,
        ' with 5 nodes and the valve at 5, Count becomes 4 and 5 = 4 + 1. Otherwise the valve is
        ' reinserted at its old index.
        If idx = Nodes.Count + 1 Then
            Nodes.Add(myVlv, -32767, -32767, ConIdx, Nothing)
        Else
            Nodes.Add(myVlv, idx, -32767, ConIdx, Nothing)
        End If
        ' Restores the copied source data in scenario order, matching the loop that built tmpcol.
        myVlv.AddToScenarios(False, tmpcol)
    End Sub
End Class
