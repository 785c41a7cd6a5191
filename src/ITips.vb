''' <summary>
''' Gives name- and position-based access to the tip nodes in the shared Nodes collection. Nodes
''' also holds other item types, so every lookup scans Nodes and keeps only entries whose ItemType
''' is objTip, returning the ITip wrapper that each clsTip exposes through Tip. Add and the deletes
''' change Nodes directly and then call Scenarios.DirtyAll. Enumeration is handed to Nodes.Tips
''' rather than going through this filter.
''' </summary>
Public Class ITips
    Implements System.Collections.IEnumerable
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return CType(Nodes.Tips.GetEnumerator, System.Collections.IEnumerator)
    End Function
    Public ReadOnly Property Count() As Short
        Get
            Dim Node As IUnitOp
            Dim cnt As Short = 0
            ' The total is found by scanning all of Nodes on every read.
            For Each Node In Nodes
                If Node.ItemType = ObjectTypeConstants.objTip Then
                    cnt = cnt + 1
                End If
            Next Node
            Count = cnt
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Name As String) As ITip
        Get
            Dim sKey As String
            Dim Node As IUnitOp
            Dim myTip As clsTip
            ' The name is uppercased before AddKey, so the lookup ignores case; when no tip has
            ' the key, the property returns Nothing.
            Dim Key As String = UCase(Name)
            sKey = AddKey(Key)
            For Each Node In Nodes
                If sKey = Node.Key AndAlso Node.ItemType = ObjectTypeConstants.objTip Then
                    myTip = Node
                    Item = myTip.Tip
                    Exit Property
                End If
            Next Node
        End Get
    End Property
    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As ITip
        Get
            Dim Node As IUnitOp
            Dim myTip As clsTip
            Dim i As Short = 0
            ' Positions are 1-based and count tips only: with Nodes holding pipe, tip A, pipe, tip
            ' B and indx 2, i reaches 2 at tip B and the loop exits with Node on it.
            For Each Node In Nodes
                If Node.ItemType = ObjectTypeConstants.objTip Then
                    i = i + 1
                End If
                If i = indx Then Exit For
            Next Node
            ' An index past the last tip ends the loop with i below indx, and indx 0 stops at the
            ' first node with i still 0; both return Nothing.
            If i <> 0 And i = indx Then
                myTip = Node
                ItemByIndex = myTip.Tip
            End If
        End Get
    End Property


    Public Sub Add(Optional ByVal Name As String = "")
        ' Errors other than the duplicate-name raise resume at the following statement.
        On Error GoTo Add_err
        Dim myTip As clsTip
        Dim myName As String
        Dim tName As String
        If Not IsNothing(Name) Then
            myName = Name
            tName = AddKey(myName)
            If Nodes.Index(tName) <> -1 Then
                ' The local handler is switched off first, so a duplicate name raises to the caller
                ' without adding.
                On Error GoTo 0
                Err.Raise(-2147219142, "Flarenet.Tips", "Name already exists", "", 0)
                Exit Sub
            End If
        End If
        myTip = New clsTip
        If Not IsNothing(Name) Then
            ' The stored name is the AddKey form of Name, the same form checked for duplicates
            ' above.
            myTip.itemName() = tName
        End If
        Nodes.Add(myTip)
        Scenarios.DirtyAll()
        Exit Sub
Add_err:
        Resume Next
    End Sub
    Public Sub Delete(ByRef Name As String)
        On Error GoTo Delete_err
        Dim Idx As Short
        Dim myID As String
        ' Delete forms the key itself as "#" plus the uppercased name, and uses it for both OnKey
        ' and IndexOnKey.
        myID = "#" & UCase(Name)
        Dim myTip As clsTip = Nodes.OnKey(myID)
        Dim myIndex As Short = Nodes.IndexOnKey(myID)
        If myTip Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.Tips", "Invalid Index", "", 0)
            Exit Sub
        End If
        ' Each connection is killed by the uppercased name of the object at that end before the
        ' tip is destroyed and removed at myIndex.
        For Idx = 0 To myTip.ConCount - 1
            If Not myTip.ConObject(Idx) Is Nothing Then
                myTip.ConKill(UCase(myTip.ConObject(Idx).itemName))
            End If
        Next Idx
        myTip.Destroy()
        Nodes.Remove(myIndex)
        Scenarios.DirtyAll()
        Exit Sub
Delete_err:
        Resume Next
    End Sub
    Public Sub DeleteByIndex(ByRef indx As Short)
        On Error GoTo Delete_err
        Dim Idx As Short
        ' indx counts tips only, as in ItemByIndex. myIndex is that tip's position in Nodes.
        Dim myTip As clsTip = ItemByIndex(indx)?.TipRef
        Dim myIndex As Short = Nodes.IndexOnKey(myTip?.Key)
        ' An out-of-range indx leaves myTip Nothing, so this raises Invalid Index to the caller.
        If myTip Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.Tips", "Invalid Index", "", 0)
            Exit Sub
        End If
        For Idx = 0 To myTip.ConCount - 1
            If Not myTip.ConObject(Idx) Is Nothing Then
                myTip.ConKill(UCase(myTip.ConObject(Idx).itemName))
            End If
        Next Idx
        myTip.Destroy()
        Nodes.Remove(myIndex)
        Scenarios.DirtyAll()
        Exit Sub
Delete_err:
        Resume Next
    End Sub

End Class
