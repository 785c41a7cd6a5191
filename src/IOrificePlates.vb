''' <summary>
''' Presents the orifice plates in the shared Nodes collection as a collection of their own. Count,
''' Item and ItemByIndex each walk Nodes, consider only items whose ItemType is objOrificePlate, and
''' return the IOrificePlate wrapper from the matching clsOrifice. Add and both delete methods
''' change Nodes directly and end with Scenarios.DirtyAll. The deletes first unlink every
''' connection, then destroy the node and remove it by its position in Nodes.
''' </summary>
Public Class IOrificePlates
    Implements System.Collections.IEnumerable


    Public ReadOnly Property Count() As Short 'this was declared as an Integer - the Interface is the only property declared as short !
        Get
            Dim n As Integer
            Dim it As IUnitOp
            ' Count is recomputed on every call by a full pass over Nodes.
            For Each it In Nodes
                If it.ItemType = ObjectTypeConstants.objOrificePlate Then n = n + 1
            Next
            Count = CShort(n)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Name As String) As IOrificePlate
        Get
            Dim orif As clsOrifice
            Dim ikey As String = AddKey(UCase$(Name))
            Dim it As IUnitOp
            For Each it In Nodes
                ' The lookup key is AddKey of the upper-cased name, so the search ignores case,
                ' and if no orifice plate matches, the property returns Nothing.
                If ikey = it.Key AndAlso it.ItemType = ObjectTypeConstants.objOrificePlate Then
                    orif = CType(it, clsOrifice)
                    Item = orif.Orifice
                    Exit For
                End If
            Next it
        End Get
    End Property

    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As IOrificePlate
        Get
            Dim n As Short
            Dim it As IUnitOp
            Dim orif As clsOrifice
            ' indx is 1-based over orifice plates only: n counts the plates seen so far, and the
            ' loop stops where n equals indx. For example, Nodes holding pipe, plate, pipe, plate
            ' with indx 2 stops at the fourth item.
            For Each it In Nodes
                If it.ItemType = ObjectTypeConstants.objOrificePlate Then n = CShort(n + 1S)
                If n = indx Then Exit For
            Next it
            ' n > 0 rejects indx 0, which would otherwise match on a leading non-plate item. If
            ' indx exceeds the number of plates, the loop ends with n below indx and Nothing is
            ' returned.
            If n > 0 AndAlso n = indx Then
                orif = CType(it, clsOrifice)
                ItemByIndex = orif.Orifice
            End If
        End Get
    End Property

    ''' <summary>
    ''' Enumeration comes from Nodes.OrificePlates, not from the ItemType filter the other members
    ''' apply.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Nodes.OrificePlates.GetEnumerator
    End Function

    Public Sub Add(Optional ByVal Name As String = "")
        Dim ikey As String
        On Error GoTo L0
        Dim orif As clsOrifice
        ' A Name of Nothing skips the duplicate check and leaves the new plate's name as
        ' clsOrifice sets it.
        If Not (IsNothing(Name)) Then
            ikey = AddKey(Name)
            If Nodes.Index(ikey) <> -1 Then
                ' Turning the handler off lets the duplicate-name error reach the caller instead
                ' of being swallowed by Resume Next at L0.
                On Error GoTo 0
                Err.Raise(-2147219142, "Flarenet.Orifices", "Name already exists")
                Exit Sub
            End If
        End If
        orif = New clsOrifice
        If Not (IsNothing(Name)) Then orif.itemName = ikey
        Nodes.Add(orif, -32767, -32767, Nothing, Nothing)
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
L0:
        ' Any other error in Add is skipped, and execution continues with the following statement.
        Resume Next
    End Sub

    Public Sub Delete(ByRef Name As String)
        On Error GoTo L0
        Dim indx As Short, indx2 As Short
        Dim orif As clsOrifice
        Dim ikey As String
        ' The key is formed directly as # followed by the upper-cased name.
        ikey = "#" & UCase$(Name)
        orif = CType(Nodes.OnKey(ikey), clsOrifice)
        ' The position is taken before any connection is removed and is used at the end to remove
        ' the node from Nodes.
        indx2 = CShort(Nodes.IndexOnKey(ikey))

        'check range
        If orif Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.Orifices", "Invalid Index")
            Exit Sub
        End If
        'delete all connections
        For indx = 0 To CShort(orif.ConCount - 1)
            ' Each connected object is unlinked through its upper-cased name before the node is
            ' destroyed.
            If orif.ConObject(indx) IsNot Nothing Then orif.ConKill(UCase(orif.ConObject(indx).itemName))
        Next indx

        orif.Destroy()
        Nodes.Remove(indx2, "")
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
L0:
        Resume Next
    End Sub

    Public Sub DeleteByIndex(ByRef indx As Short)
        On Error GoTo L0
        Dim i As Short, indx2 As Short
        Dim orif As clsOrifice
        ' indx counts orifice plates only, as in ItemByIndex. indx2 is that plate's position in
        ' Nodes.
        orif = ItemByIndex(indx)?.OrificeRef
        ' The ?. operator makes an out-of-range indx give Nothing here, and if IndexOnKey fails,
        ' L0 resumes at the next line, so the check below raises Invalid Index.
        indx2 = Nodes.IndexOnKey(orif?.Key)
        'check range
        If orif Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.Orifices", "Invalid Index")
            Exit Sub
        End If
        'delete all connections
        For i = 0 To CShort(orif.ConCount - 1)
            If orif.ConObject(i) IsNot Nothing Then orif.ConKill(UCase(orif.ConObject(i).itemName))
        Next i

        orif.Destroy()
        Nodes.Remove(indx2, "")
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
L0:
        Resume Next
    End Sub

End Class
