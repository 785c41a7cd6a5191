''' <summary>
''' Wraps a clsTip held in myTip and exposes its pressure-drop curves, pipe connections and name
''' through index-checked members. Each curve has a molecular weight and a list of points, and each
''' point has a mass flow and a pressure drop. Curve and point indexes are 1-based Short values
''' checked against DpCurves.Count and Points.Count, raising vbObjectError+2505 or +2506 when out of
''' range. Changing a flow or adding a curve or point is followed by a re-sort, which keeps points
''' ordered on flow and curves on molecular weight. TipRef must be set first, because the other
''' members dereference myTip without a null check.
''' </summary>
Public Class ITip
    Private myTip As clsTip
    Friend Property TipRef() As clsTip
        Get
            Return myTip
        End Get
        Set(ByVal Value As clsTip)
            myTip = Value
        End Set
    End Property

    'Returns the Molecular Weight Of A Pipe Curve   
    Default Public Property CurveMolWt(ByVal Index As Short) As Double
        Get
            ' No handler is active yet, so an invalid index raises straight to the caller and the
            ' Return after the colon is never reached.
            If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Return CurveMolWt
            ' From here on, a failure reading MolWt resumes at Exit Property, so the getter then
            ' returns 0.0 instead of raising.
            On Error GoTo err_Renamed
            CurveMolWt = myTip.DpCurves.Item(Index).MolWt
            Exit Property
err_Renamed:
            Resume Next
        End Get
        Set(ByVal Value As Double)
            On Error GoTo err_Renamed
            ' The handler is already active here, so this raise jumps to err_Renamed, which
            ' re-raises the same number, source and description.
            If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Exit Property
            myTip.DpCurves.Item(Index).MolWt = Value
            Exit Property
err_Renamed:
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Set
    End Property

    'Returns The Mass Flow Of A Points On A Pipe Curve
    Public Property CurvePointMassFlow(ByVal Index As Short, ByVal Which As Short) As Double
        Get
            On Error GoTo err_Renamed
            If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Return CurvePointMassFlow
            If Which < 1 Or Which > myTip.DpCurves.Item(Index).Points.Count Then Err.Raise(vbObjectError + 2506, "Flarenet.Tip", "Invalid Point Index") : Return CurvePointMassFlow
            CurvePointMassFlow = myTip.DpCurves.Item(Index).Points.Item(Which).MassFlow
            Exit Property
err_Renamed:
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Get
        Set(ByVal Value As Double)
            On Error GoTo err_Renamed
            If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Exit Property
            If Which < 1 Or Which > myTip.DpCurves.Item(Index).Points.Count Then Err.Raise(vbObjectError + 2506, "Flarenet.Tip", "Invalid Point Index") : Exit Property
            myTip.DpCurves.Item(Index).Points.Item(Which).MassFlow = Value
            ' The re-sort may move the edited point, so after this call Which need not still
            ' address the point whose flow was just set.
            myTip.SortCurveOnFlow(myTip.DpCurves.Item(Index).Points)
            Exit Property
err_Renamed:
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Set
    End Property
    'Returns The Pressure Drop Of A Points On A Pipe Curve
    Public Property CurvePointPressureDrop(ByVal Index As Short, ByVal Which As Short) As Double
        Get
            On Error GoTo err_Renamed
            If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Return CurvePointPressureDrop
            If Which < 1 Or Which > myTip.DpCurves.Item(Index).Points.Count Then Err.Raise(vbObjectError + 2506, "Flarenet.Tip", "Invalid Point Index") : Return CurvePointPressureDrop
            CurvePointPressureDrop = myTip.DpCurves.Item(Index).Points.Item(Which).PresDrop
            Exit Property
err_Renamed:
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Get
        Set(ByVal Value As Double)
            On Error GoTo err_Renamed
            If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Exit Property
            If Which < 1 Or Which > myTip.DpCurves.Item(Index).Points.Count Then Err.Raise(vbObjectError + 2506, "Flarenet.Tip", "Invalid Point Index") : Exit Property
            ' Unlike the MassFlow setter, no re-sort follows, so point order is unchanged by a
            ' pressure-drop edit.
            myTip.DpCurves.Item(Index).Points.Item(Which).PresDrop = Value
            Exit Property
err_Renamed:
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Set
    End Property

    'Add A Curve To The End Of The Existing Curves
    Public Sub AddCurve()
        On Error GoTo err_Renamed
        Dim Curve As clsDpCurve, CurvePoint As clsDpCurvePoint
        Curve = New clsDpCurve()
        ' The new curve's weight is 10 above the curve currently last, e.g. 28 gives 38. If there
        ' are no curves, Item(0) fails, Resume Next skips this assignment, and the curve keeps the
        ' MolWt its constructor gave it.
        Curve.MolWt = myTip.DpCurves.Item(myTip.DpCurves.Count).MolWt + 10
        CurvePoint = New clsDpCurvePoint()
        ' Each curve added here starts with one zero-flow, zero-drop point, so it is never empty.
        CurvePoint.MassFlow = 0
        CurvePoint.PresDrop = 0
        Curve.Points.Add(CurvePoint)
        myTip.DpCurves.Add(Curve)
        ' Sorting puts the new curve among the others by molecular weight instead of leaving it at
        ' the end.
        myTip.SortCurvesOnMolWt(myTip.DpCurves)
        Exit Sub
err_Renamed:
        Resume Next
    End Sub

    'Remove A Curve
    Public Sub DeleteCurve(ByVal Index As Short)
        On Error GoTo err_Renamed
        If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Exit Sub
        ' At least one curve must remain after a delete.
        If myTip.DpCurves.Count = 1 Then Err.Raise(vbObjectError + 2506, "Flarenet.Tip", "Unable To Delete Curve") : Exit Sub
        myTip.DpCurves.Remove(Index)
        Exit Sub
err_Renamed:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    'Add A New Curve Point
    Public Sub AddCurvePoint(ByVal Index As Short)
        Dim CurvePointLast As clsDpCurvePoint
        Dim CurvePoint As clsDpCurvePoint
        On Error GoTo err_Renamed
        If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Exit Sub
        ' The last point by position is the template. A curve with no points makes this fail, and
        ' the error is re-raised.
        CurvePointLast = CType(myTip.DpCurves.Item(Index).Points.Item(myTip.DpCurves.Item(Index).Points.Count), clsDpCurvePoint)
        CurvePoint = New clsDpCurvePoint()
        ' The new point takes the last flow plus 10000 and the same pressure drop, e.g. (5000,
        ' 2.0) gives (15000, 2.0).
        CurvePoint.MassFlow = CurvePointLast.MassFlow + 10000
        CurvePoint.PresDrop = CurvePointLast.PresDrop
        myTip.DpCurves.Item(Index).Points.Add(CurvePoint)
        myTip.SortCurveOnFlow(myTip.DpCurves.Item(Index).Points)
        Exit Sub
err_Renamed:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    'Remove A Curve Point
    Public Sub DeleteCurvePoint(ByVal Index As Short, ByVal Which As Short)
        On Error GoTo err_Renamed
        If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Exit Sub
        If Which < 1 Or Which > myTip.DpCurves.Item(Index).Points.Count Then Err.Raise(vbObjectError + 2506, "Flarenet.Tip", "Invalid Point Index") : Exit Sub
        ' A curve must keep at least one point, matching what AddCurve creates.
        If myTip.DpCurves.Item(Index).Points.Count = 1 Then Err.Raise(vbObjectError + 2507, "Flarenet.Tip", "Unable To Delete Curve Point") : Exit Sub
        myTip.DpCurves.Item(Index).Points.Remove(Which)
        Exit Sub
err_Renamed:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    'Slices Clean
    Public Sub setConnection(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipekey As String,
                             ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        Dim Pipe As IUnitOp
        On Error GoTo err_Renamed
        ' A value other than -32767 from clsTip's default indexer means this node end is already
        ' connected.
        If myTip(ConnectionIdx) <> -32767 Then Err.Raise(vbObjectError + 891, "Flarenet.Pipe", "Connection Index Not Free") : Exit Sub
        Pipe = Pipes.OnKey(Pipekey)
        ' The pipe end counts as free only when it has no connected object and its index is
        ' -32767. An unknown key fails inside Pipes.OnKey and is re-raised.
        If Pipe.ConObject(PipeConnectionIdx) IsNot Nothing Or Pipe(PipeConnectionIdx) <> -32767 Then Err.Raise(vbObjectError + 893, "Flarenet.Pipe", "Target Connection Not Free") : Exit Sub
        myTip.ConSet(ConnectionIdx, Pipe, PipeConnectionIdx)
        ' This is reached only when ConSet returns without error, so a failed connection leaves
        ' Scenarios untouched.
        Scenarios.DirtyAll()
        Exit Sub
err_Renamed:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    'Connect A Pipe To A Tip
    Public Sub Connect(ByRef ConnectionIdx As Enums.fntNodeEnd, ByRef Pipe As IPipe, ByRef PipeConnectionIdx As Enums.fntPipeEnd)
        On Error GoTo err_Renamed
        If myTip(ConnectionIdx) <> -32767 Then Err.Raise(vbObjectError + 2591, "Flarenet.Tip", "Connection Index Not Free") : Exit Sub
        ' The tip slot is checked before the null test, so a busy slot is reported even when Pipe
        ' is Nothing.
        If Pipe Is Nothing Then Err.Raise(vbObjectError + 2592, "Flarenet.Tip", "Invalid Connection Object") : Exit Sub
        If Pipe.PipeRef.ConObject(PipeConnectionIdx) IsNot Nothing Or Pipe.PipeRef.ConIndex(PipeConnectionIdx) <> -32767 Then Err.Raise(vbObjectError + 2593, "Flarenet.Tip", "Target Connection Not Free") : Exit Sub
        myTip.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)
        Scenarios.DirtyAll()
        Exit Sub
err_Renamed:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    'Slices Clean
    Public Sub RemoveAllCurves()
        ' There is no error handler and no minimum, so this can leave zero curves, which
        ' DeleteCurve never allows. Points are removed before their curve.
        While myTip.DpCurves.Count > 0
            While myTip.DpCurves.Item(1).Points.Count > 0
                myTip.DpCurves.Item(1).Points.Remove(1)
            End While
            myTip.DpCurves.Remove(1)
        End While
    End Sub
    'Slices Clean
    Public Sub AddCurveOnly()
        Dim Curve As clsDpCurve
        On Error GoTo err_Renamed
        ' Unlike AddCurve, the new curve gets no point, no MolWt and no re-sort. AddCurvePointOnly
        ' and SortCurves can fill it in and order it afterwards.
        Curve = New clsDpCurve()
        myTip.DpCurves.Add(Curve)
        Exit Sub
err_Renamed:
        Resume Next
    End Sub

    'Slices Clean
    Public Sub AddCurvePointOnly(ByVal Index As Short)
        Dim CurvePoint As clsDpCurvePoint
        On Error GoTo err_Renamed
        If Index < 1 Or Index > myTip.DpCurves.Count Then Err.Raise(vbObjectError + 2505, "Flarenet.Tip", "Invalid Curve Index") : Exit Sub
        CurvePoint = New clsDpCurvePoint()
        ' The point keeps its constructed values and the curve is not re-sorted.
        myTip.DpCurves.Item(Index).Points.Add(CurvePoint)
        Exit Sub
err_Renamed:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    'Slices Clean
    Public Sub SortCurves()
        Dim Iter As Integer
        ' Points within each curve are sorted first, then the curves are ordered on molecular
        ' weight.
        For Iter = 1 To myTip.DpCurves.Count
            myTip.SortCurveOnFlow(myTip.DpCurves.Item(Iter).Points)
        Next Iter
        myTip.SortCurvesOnMolWt(myTip.DpCurves)
    End Sub

    'Slices Clean
    Public Sub Disconnect(ByRef ConnectionIdx As Enums.fntNodeEnd)
        On Error Resume Next
        ' The connected object is detached by its upper-cased itemName. On Error Resume Next hides
        ' any failure, and a free slot is skipped.
        If myTip.ConObject(ConnectionIdx) IsNot Nothing Then myTip.ConKill(UCase(myTip.ConObject(ConnectionIdx).itemName))
    End Sub

    Private Sub Class_Terminate_Renamed()
        'cleanup our object variables
        myTip = Nothing
    End Sub

    Public Sub SetInputData(ByRef tipData As FNetActXTipInputData)
        Dim Key As String, Idx As Integer
        ' Uniqueness is tested on the upper-cased key, so a name differing only in case from
        ' another node is rejected. Reusing this tip's own key is allowed.
        Key = AddKey(UCase(tipData.Name))
        Idx = Nodes.IndexOnKey(Key)
        If Idx <> -1 And Key <> myTip.Key Then
            Err.Raise(vbObjectError + 2504, "Flarenet.Tip", "Name Already Exists")
            Exit Sub
        End If
        ' The old key and position are captured before itemName changes, so Remove finds the
        ' existing entry.
        Key = myTip.Key
        Idx = Nodes.IndexOnKey(Key)
        ' The stored name keeps the caller's case, while the check above used upper case.
        myTip.itemName = AddKey(tipData.Name)
        Nodes.Remove(Key, "")
        ' Re-adding at the old position preserves node order. If the tip was last, e.g. position 5
        ' of 5, Count drops to 4 after removal, Idx equals 4+1, and the tip is appended.
        If Idx = (Nodes.Count + 1) Then
            Nodes.Add(myTip)
        Else
            Nodes.Add(myTip, Idx)
        End If

        ' The remaining fields are copied as given; UseCurves maps to UseCurve, LossCoefficient to
        ' k1 and CoefficientBasis to Kbasis.
        myTip.Location = tipData.Location
        myTip.Ignored = tipData.Ignored
        myTip.Diameter = tipData.Diameter
        myTip.UseCurve = tipData.UseCurves
        myTip.k1 = tipData.LossCoefficient
        myTip.Kbasis = tipData.CoefficientBasis
        myTip.Isothermal = tipData.Isothermal
        myTip.DpRefTemp = tipData.ReferenceTemp
        myTip.ExtrapolatePressureCorrect = tipData.ExtrapolatePressureCorrect
        myTip.ExtrapolateMolWt = tipData.ExtrapolateMolWt
        myTip.ExtrapolateFlow = tipData.ExtrapolateFlow
    End Sub
    ''' <summary>
    ''' Applies the same duplicate check and remove-and-reinsert rename as SetInputData, without
    ''' touching any other field.
    ''' </summary>
    Public Sub SetName(ByRef myName As String)
        Dim Key As String, Idx As Integer
        Key = AddKey(UCase(myName))
        Idx = Nodes.IndexOnKey(Key)
        If Idx <> -1 And Key <> myTip.Key Then
            Err.Raise(vbObjectError + 2504, "Flarenet.Tip", "Name Already Exists")
            Exit Sub
        End If
        Key = myTip.Key
        Idx = Nodes.IndexOnKey(Key)
        myTip.itemName = AddKey(myName)
        Nodes.Remove(Key, "")
        If Idx = (Nodes.Count + 1) Then
            Nodes.Add(myTip)
        Else
            Nodes.Add(myTip, Idx)
        End If

    End Sub


End Class
