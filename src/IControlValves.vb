''' <summary>
''' Presents the control valves kept in the shared Nodes list as a collection, with lookup by name
''' or by position, a count, enumeration, add and delete. Name and position lookups and Count scan
''' Nodes, keep only items whose ItemType is objControlValve, and return the IControlValve wrapper
''' held by each clsVlv. Enumeration uses Nodes.ControlValves instead. Add and delete change Nodes
''' and the valves' scenario data, then mark all scenarios dirty.
''' </summary>
Public Class IControlValves
    Implements IEnumerable
    Default ReadOnly Property Item(ByVal Name As String) As IControlValve
        Get
            Dim tmpvlv As IControlValve
            Dim tmpOp As IUnitOp
            Dim myitem As clsVlv
            Dim myKey As String
            ' The key is built from the upper-cased name; a name that is missing, or that belongs
            ' to another node type, gives Nothing.
            Name = UCase(Name)
            myKey = AddKey(Name)
            For Each tmpOp In Nodes
                If myKey = tmpOp.Key AndAlso tmpOp.ItemType = ObjectTypeConstants.objControlValve Then
                    myitem = CType(tmpOp, clsVlv)
                    tmpvlv = myitem.ControlValve
                    Exit For
                End If
            Next
            Item = tmpvlv
        End Get
    End Property

    ''' <summary>
    ''' indx is 1-based and counts control valves only.
    ''' </summary>
    ReadOnly Property ItemByIndex(ByVal indx As Short) As IControlValve
        Get
            Dim tmpvlv As IControlValve
            Dim tmpOp As IUnitOp
            Dim myitem As clsVlv
            Dim Count As Short
            Count = 0
            For Each tmpOp In Nodes
                If tmpOp.ItemType = ObjectTypeConstants.objControlValve Then
                    Count = Count + 1
                End If
                ' The check runs after each node, so the loop stops on the valve that brings the
                ' count to indx. For example, in Nodes [valve A, separator, valve B], indx 2 stops
                ' at B.
                If Count = indx Then Exit For
            Next
            ' Count = 0 covers indx 0 and an empty list. A count below indx means indx is past the
            ' last valve; either case returns Nothing.
            If Not Count = 0 AndAlso Count = indx Then
                myitem = CType(tmpOp, clsVlv)
                tmpvlv = myitem.ControlValve
            End If

            ItemByIndex = tmpvlv
        End Get
    End Property

    ReadOnly Property Count() As Short
        Get
            Dim tmpOp As IUnitOp
            Dim cnt As Short
            For Each tmpOp In Nodes
                If tmpOp.ItemType = ObjectTypeConstants.objControlValve Then
                    cnt = cnt + 1
                End If
            Next
            Count = cnt
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Nodes.ControlValves.GetEnumerator
    End Function

    Public Sub Add(Optional ByVal Name As String = "")
        On Error GoTo SubError
        Dim nName As String
        Dim newcontrolvalve As clsVlv
        ' When a name is given, its key must not already belong to any node.
        If Not IsNothing(Name) Then
            nName = AddKey(Name)
            If Not Nodes.Index(nName) = -1 Then
                ' Turning the handler off lets this error reach the caller instead of being
                ' resumed past.
                On Error GoTo 0
                Err.Raise(-2147219142, "Flarenet.ControlValves", "Name already exists")
                Exit Sub
            End If
        End If
        newcontrolvalve = New clsVlv
        If Not IsNothing(Name) Then newcontrolvalve.itemName = nName
        ' The new valve goes to the end of Nodes, gets scenario source data, and has that data
        ' marked not ignored.
        Nodes.Add(newcontrolvalve, -32767, -32767, Nothing, Nothing)
        newcontrolvalve.AddToScenarios(False, Nothing)
        newcontrolvalve.SourceData.Ignored = 0
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
SubError:
        ' Any other error is skipped and execution continues with the next statement.
        Resume Next
    End Sub

    Public Sub Delete(ByRef Name As String)
        On Error GoTo SubError
        Dim idx As Short
        Dim ctr As Short
        Dim delkey As String
        Dim mycontrolvalve As clsVlv
        ' The key is "#" plus the upper-cased name, with no type check; lookup by a non-valve name
        ' still fetches that node.
        delkey = "#" & UCase(Name)
        mycontrolvalve = Nodes.OnKey(delkey)
        idx = Nodes.IndexOnKey(delkey)
        If mycontrolvalve Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.Bleeds", "Invalid Index")
            Exit Sub
        End If
        ' Every linked end is cut first, then the valve is destroyed, removed from scenarios and
        ' finally taken out of Nodes at its index.
        For ctr = 0 To mycontrolvalve.ConCount - 1
            If Not mycontrolvalve.ConObject(ctr) Is Nothing Then
                mycontrolvalve.ConKill(UCase(mycontrolvalve.ConObject(ctr).itemName))
            End If
        Next ctr
        mycontrolvalve.Destroy()
        mycontrolvalve.DeleteFromScenarios()
        Nodes.Remove(idx, mycontrolvalve.itemName)
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
SubError:
        Resume Next
    End Sub
    Public Sub DeleteByIndex(ByRef indx As Short)
        On Error GoTo SubError
        Dim idx As Short
        Dim ctr As Short
        Dim mycontrolvalve As clsVlv
        ' indx counts control valves only, as in ItemByIndex. idx is that valve's position in Nodes.
        mycontrolvalve = ItemByIndex(indx)?.VlvRef
        ' The null-conditional lets the lookup run when no valve matched; the Nothing check
        ' follows.
        idx = Nodes.IndexOnKey(mycontrolvalve?.Key)
        If mycontrolvalve Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.ControlValves", "Invalid Index")
            Exit Sub
        End If
        For ctr = 0 To mycontrolvalve.ConCount - 1
            If Not mycontrolvalve.ConObject(ctr) Is Nothing Then
                mycontrolvalve.ConKill(UCase(mycontrolvalve.ConObject(ctr).itemName))
            End If
        Next ctr
        mycontrolvalve.Destroy()
        mycontrolvalve.DeleteFromScenarios()
        Nodes.Remove(idx, mycontrolvalve.itemName)
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
SubError:
        Resume Next
    End Sub
End Class
