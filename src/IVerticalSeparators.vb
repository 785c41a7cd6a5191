''' <summary>
''' Gives name- and position-based access to the vertical separator nodes in the shared Nodes
''' collection. It scans Nodes, keeps only entries whose ItemType is objVsep, and returns the
''' IVerticalSeparator wrapper that each clsVSep exposes through Vsep. Add and the deletes change
''' Nodes directly and then call Scenarios.DirtyAll. Enumeration is handed to
''' Nodes.VerticalSeparators.
''' </summary>
Public Class IVerticalSeparators
    Implements System.Collections.IEnumerable
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return CType(Nodes.VerticalSeparators.GetEnumerator, System.Collections.IEnumerator)
    End Function
    Public ReadOnly Property Count() As Short
        Get
            Dim Node As IUnitOp
            Dim cnt As Short = 0
            ' The total is found by scanning all of Nodes on every read.
            For Each Node In Nodes
                If Node.ItemType = ObjectTypeConstants.objVsep Then
                    cnt = cnt + 1
                End If
            Next Node
            Count = cnt
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Name As String) As IVerticalSeparator
        Get
            Dim sKey As String
            Dim Node As IUnitOp
            Dim myVsep As clsVSep
            Dim Key As String
            ' Uppercasing before AddKey makes the lookup ignore case; an unmatched name returns
            ' Nothing.
            Key = UCase(Name)
            sKey = AddKey(Key)
            For Each Node In Nodes
                If sKey = Node.Key AndAlso Node.ItemType = ObjectTypeConstants.objVsep Then
                    myVsep = Node
                    Item = myVsep.Vsep
                    Exit Property
                End If
            Next Node
        End Get
    End Property
    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As IVerticalSeparator
        Get
            Dim Node As IUnitOp
            Dim myVsep As clsVSep
            Dim i As Short = 0
            ' indx is 1-based and counts separators only: with Nodes holding tip, separator X,
            ' separator Y and indx 1, i becomes 1 at X and the loop stops there.
            For Each Node In Nodes
                If Node.ItemType = ObjectTypeConstants.objVsep Then
                    i = i + 1
                End If
                If i = indx Then Exit For
            Next Node
            ' An index of 0, or one past the last separator, leaves this test false, so Nothing is
            ' returned.
            If i <> 0 AndAlso i = indx Then
                myVsep = Node
                ItemByIndex = myVsep.Vsep
            End If
        End Get
    End Property


    Public Sub Add(Optional ByVal Name As String = "")
        ' Errors other than the duplicate-name raise resume at the following statement.
        On Error GoTo Add_err
        Dim myVsep As clsVSep
        Dim myName As String
        Dim tName As String
        If Not IsNothing(Name) Then
            myName = Name
            tName = AddKey(myName)
            If Nodes.Index(tName) <> -1 Then
                ' The local handler is switched off first, so a duplicate raises to the caller
                ' without adding.
                On Error GoTo 0
                Err.Raise(-2147219142, "Flarenet.VerticalSeparators", "Name already exists", "", 0)
                Exit Sub
            End If
        End If
        myVsep = New clsVSep
        If Not IsNothing(Name) Then
            ' The name is stored in its AddKey form, the same form tested for duplicates.
            myVsep.itemName() = tName
        End If
        Nodes.Add(myVsep)
        Scenarios.DirtyAll()
        Exit Sub
Add_err:
        Resume Next
    End Sub

    Public Sub Delete(ByRef Name As String)
        On Error GoTo Delete_err
        Dim Idx As Short
        Dim myID As String
        ' The key is formed here as "#" plus the uppercased name, and both the node and its
        ' position in Nodes are looked up with it.
        myID = "#" & UCase(Name)
        Dim myVsep As clsVSep = Nodes.OnKey(myID)
        Dim myIndex As Short = Nodes.IndexOnKey(myID)
        If myVsep Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.VerticalSeparators", "Invalid Index", "", 0)
            Exit Sub
        End If
        ' Connections are killed first, each by the uppercased name of the object at that end;
        ' then the node is destroyed and removed at myIndex.
        For Idx = 0 To myVsep.ConCount - 1
            If Not myVsep.ConObject(Idx) Is Nothing Then
                myVsep.ConKill(UCase(myVsep.ConObject(Idx).itemName))
            End If
        Next Idx
        myVsep.Destroy()
        Nodes.Remove(myIndex)
        Scenarios.DirtyAll()
        Exit Sub
Delete_err:
        Resume Next
    End Sub


    Public Sub DeleteByIndex(ByRef indx As Short)
        On Error GoTo Delete_err
        Dim Idx As Short
        ' indx counts vertical separators only, as in ItemByIndex. myIndex is that separator's
        ' position in Nodes.
        Dim myVsep As clsVSep = ItemByIndex(indx)?.VsepRef
        Dim myIndex As Short = Nodes.IndexOnKey(myVsep?.Key)
        ' An out-of-range indx makes ItemByIndex, and so myVsep, Nothing, and this raises Invalid
        ' Index to the caller.
        If myVsep Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.VerticalSeparators", "Invalid Index", "", 0)
            Exit Sub
        End If
        For Idx = 0 To myVsep.ConCount - 1
            If Not myVsep.ConObject(Idx) Is Nothing Then
                myVsep.ConKill(UCase(myVsep.ConObject(Idx).itemName))
            End If
        Next Idx
        myVsep.Destroy()
        Nodes.Remove(myIndex)
        Scenarios.DirtyAll()
        Exit Sub
Delete_err:
        Resume Next
    End Sub

End Class
