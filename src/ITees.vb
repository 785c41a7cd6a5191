''' <summary>
''' Gives tee-only access to the shared Nodes collection, which also holds other node types. Count,
''' Item and ItemByIndex walk Nodes and keep only entries whose ItemType is objTee, while
''' enumeration goes through Nodes.Tees. Add and both deletes change Nodes directly and then mark
''' every scenario dirty.
''' </summary>
Public Class ITees
    Implements IEnumerable

    Public ReadOnly Property Count() As Short
        Get
            Dim i As Short
            Dim myNode As IUnitOp

            i = 0
            For Each myNode In Nodes
                If myNode.ItemType = ObjectTypeConstants.objTee Then i = i + 1
            Next
            Count = i
        End Get
    End Property

    Public ReadOnly Property Item(ByVal Name As String) As ITee
        Get
            Dim myNode As IUnitOp
            Dim myTee As clsTee
            Dim tagKey As String

            tagKey = AddKey(UCase(Name))
            For Each myNode In Nodes
                ' AndAlso skips a non-tee that has the same key; if nothing matches, Item stays
                ' Nothing.
                If tagKey = myNode.Key AndAlso myNode.ItemType = ObjectTypeConstants.objTee Then
                    myTee = myNode
                    Item = myTee.Tee
                    Exit For
                End If
            Next
        End Get
    End Property


    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As ITee
        Get
            Dim myNode As IUnitOp
            Dim myTee As clsTee
            Dim i As Short

            i = 0
            For Each myNode In Nodes
                If myNode.ItemType = ObjectTypeConstants.objTee Then i = i + 1
                ' i counts the tees seen so far, so the loop stops on the indx-th tee; for Nodes
                ' of pipe, tee, tee and an indx of 2, it stops on the third entry.
                If i = indx Then Exit For
            Next

            ' Returns Nothing when the loop did not stop on a tee. An indx of 0 can match i = 0 on
            ' a leading non-tee, and an indx above the tee count ends the loop with i below indx.
            If i <> 0 And i = indx Then
                myTee = myNode
                ItemByIndex = myTee.Tee
            End If
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Nodes.Tees.GetEnumerator
    End Function

    Public Sub Add(Optional ByVal Name As String = "")
        Dim tagKey As String
        Dim myTee As clsTee

        On Error GoTo Add_err
        If Not IsNothing(Name) Then
            tagKey = AddKey(Name)
            If Nodes.Index(tagKey) <> -1 Then
                ' Turning the handler off lets the duplicate-name error reach the caller instead
                ' of being skipped by Add_err.
                On Error GoTo 0
                Err.Raise(-2147219142, "Flarenet.Tees", "Name already exists")
                Exit Sub
            End If
        End If
        myTee = New clsTee
        If Not IsNothing(Name) Then
            myTee.itemName = tagKey
        End If
        Nodes.Add(myTee)
        Call Scenarios.DirtyAll(True)
        Exit Sub

Add_err:
        ' Any other failure skips the failing statement and carries on.
        Resume Next
    End Sub

    Public Sub Delete(ByRef Name As String)
        Dim i As Short, tidx As Short, myTee As clsTee, tagKey As String
        On Error GoTo Delete_err

        tagKey = "#" & UCase(Name)

        myTee = Nodes.OnKey(tagKey)
        tidx = Nodes.IndexOnKey(tagKey)
        If myTee Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.Tees", "Invalid Index")
            Exit Sub
        End If
        ' Every filled connection is killed by its object's upper-cased name before Destroy and
        ' removal from Nodes.
        For i = 0 To myTee.ConCount - 1
            If Not myTee.ConObject(i) Is Nothing Then myTee.ConKill(UCase(myTee.ConObject(i).itemName))
        Next
        myTee.Destroy()
        Nodes.Remove(tidx)
        Call Scenarios.DirtyAll(True)
        Exit Sub

Delete_err:
        Resume Next

    End Sub

    Public Sub DeleteByIndex(ByRef indx As Short)
        Dim i As Short, tidx As Short, myTee As clsTee
        On Error GoTo Delete_err
        ' indx counts tees only, as in ItemByIndex. tidx is that tee's position in Nodes.
        myTee = ItemByIndex(indx)?.TeeRef
        tidx = Nodes.IndexOnKey(myTee?.Key)
        If myTee Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.Tees", "Invalid Index")
            Exit Sub
        End If
        For i = 0 To myTee.ConCount - 1
            If Not myTee.ConObject(i) Is Nothing Then myTee.ConKill(UCase(myTee.ConObject(i).itemName))
        Next
        myTee.Destroy()
        Nodes.Remove(tidx)
        Call Scenarios.DirtyAll(True)
        Exit Sub

Delete_err:
        Resume Next

    End Sub


End Class
