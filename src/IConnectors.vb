''' <summary>
''' Presents the connector nodes held in the shared Nodes list, which also holds other unit
''' operations, as a collection of their own. Count, Item and ItemByIndex scan Nodes and keep only
''' entries whose ItemType is objConnector, so each call walks the whole list. Add, Delete and
''' DeleteByIndex change Nodes and then call Scenarios.DirtyAll. The two deletes first detach every
''' linked object through ConKill and then call Destroy.
''' </summary>
Public Class IConnectors
    Implements IEnumerable

    Public ReadOnly Property Count() As Short
        Get
            Dim lu As IUnitOp
            Dim PN As Short = 0
            For Each lu In Nodes
                If lu.ItemType = ObjectTypeConstants.objConnector Then PN += 1
            Next
            Count = PN
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Name As String) As IConnector
        Get

            Dim lu As IUnitOp
            Dim cnt As clsCon
            Dim key As String

            ' Returns Nothing when no connector has the key. A node of another type with the same
            ' key is skipped.
            key = AddKey(UCase(Name))
            For Each lu In Nodes
                If key = lu.Key AndAlso lu.ItemType = ObjectTypeConstants.objConnector Then
                    cnt = lu
                    Item = cnt.Connector
                    Exit For
                End If
            Next

        End Get
    End Property
    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As IConnector
        Get
            Dim lu As IUnitOp
            Dim cnt As clsCon
            Dim PN As Short

            ' indx is 1-based among connectors. With Nodes holding pipe, connector, pipe,
            ' connector, indx 2 stops at the fourth node. The PN <> 0 test stops indx 0 from
            ' matching a leading non-connector. An indx past the last connector leaves PN short,
            ' so Nothing is returned.
            PN = 0
            For Each lu In Nodes
                If lu.ItemType = ObjectTypeConstants.objConnector Then PN += 1
                If PN = indx Then Exit For
            Next

            If PN = indx AndAlso PN <> 0 Then
                cnt = lu
                ItemByIndex = cnt.Connector
            End If

        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumeration comes from Nodes.Connectors rather than from the type-filtered scan used by
        ' Count and ItemByIndex.
        Return Nodes.Connectors.GetEnumerator
    End Function
    Public Sub Add(Optional ByVal Name As String = "")
        Dim cnt As clsCon
        Dim key As String
        On Error GoTo err
        If Not IsNothing(Name) Then
            key = AddKey(Name)
            If Nodes.Index(key) <> -1 Then
                ' Turning the handler off before raising lets the duplicate-name error reach the
                ' caller. Any other error goes to err, where Resume Next skips it.
                On Error GoTo 0
                Err.Raise(vbObjectError + 2362, "Flarenet.Connectors", "Name already exists")
                Exit Sub
            End If
        End If
        cnt = New clsCon
        If Not IsNothing(Name) Then
            cnt.itemName = key
        End If
        Nodes.Add(cnt)
        Scenarios.DirtyAll()
        Exit Sub
err:
        Resume Next
    End Sub

    Public Sub Delete(ByRef Name As String)
        Dim tmp As clsCon
        Dim j, ndx As Short
        Dim key As String

        On Error GoTo err
        ' The key is built here by putting "#" in front of the upper-cased name.
        key = "#" + UCase(Name)
        tmp = Nodes.OnKey(key)
        ndx = CShort(Nodes.IndexOnKey(key))
        If tmp Is Nothing Then
            ' The handler is switched off before raising, so the caller sees error 2364.
            On Error GoTo 0
            Err.Raise(vbObjectError + 2364, "Flarenet.Bleeds", "Invalid Index")
            Exit Sub
        End If
        ' Each end with an attached object is detached through ConKill, using its upper-cased
        ' name, before Destroy and removal from Nodes.
        For j = 0 To tmp.ConCount - 1
            If Not tmp.ConObject(j) Is Nothing Then tmp.ConKill(UCase(tmp.ConObject(j).itemName))
        Next j
        tmp.Destroy()
        Nodes.Remove(ndx)
        Scenarios.DirtyAll()
        Exit Sub
err:
        Resume Next
    End Sub
    Public Sub DeleteByIndex(ByRef indx As Short)
        Dim tmp As clsCon
        Dim j, ndx As Short

        On Error GoTo err

        ' indx counts connectors only, as in ItemByIndex. ndx is that connector's position in Nodes.
        tmp = ItemByIndex(indx)?.ConnectorRef
        ' The null-conditional calls let an out-of-range indx fall through to the Nothing check,
        ' which raises 2364 with the handler switched off.
        ndx = Nodes.IndexOnKey(tmp?.Key)
        If tmp Is Nothing Then
            On Error GoTo 0
            Err.Raise(vbObjectError + 2364, "Flarenet.Connectors", "Invalid Index")
            Exit Sub
        End If
        For j = 0 To tmp.ConCount - 1
            If Not tmp.ConObject(j) Is Nothing Then tmp.ConKill(UCase(tmp.ConObject(j).itemName))
        Next j
        tmp.Destroy()
        Nodes.Remove(ndx)
        Scenarios.DirtyAll()
        Exit Sub
err:
        Resume Next
    End Sub
End Class
