''' <summary>
''' Relief valves live in the shared Nodes list alongside other node types. Count and lookups scan
''' all nodes on every call.
''' </summary>
Public Class IReliefValves
    Implements IEnumerable

    Public ReadOnly Property Count() As Short
        Get
            Dim UnitOp As IUnitOp
            Count = 0
            For Each UnitOp In Nodes
                If UnitOp.ItemType = ObjectTypeConstants.objReliefValve Then
                    Count = Count + 1
                End If
            Next
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Name As String) As IReliefValve
        Get
            Dim UnitOp As IUnitOp
            Dim clsPsvNd As clsPsv
            Dim nkey As String

            ' Same key form as SetName: upper case with spaces and plus signs stripped.
            nkey = AddKey(UCase(Name))

            For Each UnitOp In Nodes
                If nkey = UnitOp.Key AndAlso UnitOp.ItemType = ObjectTypeConstants.objReliefValve Then
                    ' Only a relief valve matches, because the match is taken as
                    ' clsPsv. Item stays Nothing when nothing matches.
                    clsPsvNd = UnitOp
                    Item = clsPsvNd.ReliefValve
                    Exit For
                End If
            Next

        End Get
    End Property

    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As IReliefValve
        Get
            Dim UnitOp As IUnitOp
            Dim clsPsvNd As clsPsv
            Dim i As Short

            ' Position is 1-based among relief valves only. indx 0 returns Nothing.
            i = 0
            For Each UnitOp In Nodes
                If UnitOp.ItemType = ObjectTypeConstants.objReliefValve Then
                    i = i + 1
                End If
                If i = indx Then
                    Exit For
                End If
            Next

            If Not (i = 0) AndAlso i = indx Then
                clsPsvNd = UnitOp
                ItemByIndex = clsPsvNd.ReliefValve
            End If

        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Nodes.ReliefValves.GetEnumerator
    End Function

    Public Sub Add(Optional ByVal Name As String = "")
        On Error GoTo FnetErrHandler
        Dim clsNd As clsPsv
        Dim TmpTrimmedKey As String

        If IsNothing(Name) = False Then
            'Strips spaces and plus signs from input
            TmpTrimmedKey = AddKey(Name)

            ' A duplicate name raises an error to the caller and adds nothing.
            If (Nodes.Index(TmpTrimmedKey) <> -1) Then
                On Error GoTo 0
                Err.Raise(vbObjectError + 2362, "Flarenet.ReliefValves", "Name already exists", "", 0)
                Exit Sub
            End If
        End If

        clsNd = New clsPsv
        If IsNothing(Name) <> True Then clsNd.itemName = TmpTrimmedKey
        Nodes.Add(clsNd)
        ' Must precede the SourceData access below. The new valve is then marked not ignored in
        ' the data just added.
        clsNd.AddToScenarios()
        clsNd.SourceData.Ignored = False
        Scenarios.DirtyAll()

        Exit Sub
FnetErrHandler:
        Resume Next
    End Sub

    Public Sub Delete(ByRef Name As String)
        On Error GoTo FnetErrHandler

        Dim i As Short
        Dim tmpIdx As Short 'note the search field

        ' Key is "#" plus the upper-case name, untrimmed. An unknown name raises an error.
        Dim tmpPipeKey As String = "#" & UCase(Name)
        Dim clsNd As clsPsv = Nodes.OnKey(tmpPipeKey)
        tmpIdx = Nodes.IndexOnKey(tmpPipeKey)

        If clsNd Is Nothing Then
            Err.Raise(vbObjectError + 2364, "Flarenet.ReliefValves", "Invalid Index", "", 0)
            Exit Sub
        End If

        'Disconnect the relief valve
        For i = 0 To clsNd.ConCount - 1
            If clsNd.ConObject(i) IsNot Nothing Then
                clsNd.ConKill(UCase(clsNd.ConObject(i).itemName))
            End If
        Next

        'clean and delete
        clsNd.Destroy()
        clsNd.DeleteFromScenarios() 'No need for kill con
        Nodes.Remove(tmpIdx, clsNd.itemName) 'note the search field

        Scenarios.DirtyAll()

        Exit Sub
FnetErrHandler:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Sub DeleteByIndex(ByRef indx As Short)
        On Error GoTo FnetErrHandler

        Dim i As Short
        Dim tmpIdx As Short 'note the search field

        ' indx counts relief valves only, as in ItemByIndex, and tmpIdx is that valve's position in
        ' Nodes. An out-of-range index leaves clsNd Nothing. The check below then raises an error.
        Dim clsNd As clsPsv = ItemByIndex(indx)?.PsvRef
        tmpIdx = Nodes.IndexOnKey(clsNd?.Key)

        If clsNd Is Nothing Then
            On Error GoTo 0
            Err.Raise(vbObjectError + 2364, "Flarenet.ReliefValves", "Invalid Index", "", 0)
            Exit Sub
        End If

        'Disconnect the relief valve
        For i = 0 To clsNd.ConCount - 1
            If clsNd.ConObject(i) IsNot Nothing Then
                clsNd.ConKill(UCase(clsNd.ConObject(i).itemName))
            End If
        Next

        'clean and delete
        clsNd.Destroy()
        clsNd.DeleteFromScenarios() 'No need for kill con
        Nodes.Remove(tmpIdx, clsNd.itemName) 'note the search field

        Scenarios.DirtyAll()

        Exit Sub
FnetErrHandler:
        Resume Next
    End Sub
End Class
