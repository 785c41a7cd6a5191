''' <summary>
''' Wraps the engine's pipe list. Name lookups trim and ignore case, but deletes match on the stored
''' key.
''' </summary>
Public Class IPipes
    Implements IEnumerable

    Public ReadOnly Property Count() As Short
        Get
            Count = Pipes.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Name As String) As IPipe
        Get
            Dim clsNd As clsPipe

            For Each clsNd In Pipes
                ' Linear scan that stops at the first match. Item stays Nothing when no pipe has
                ' this name.
                If UCase(Trim(Name)) = UCase(Trim(clsNd.ViewName)) Then
                    Item = clsNd.Pipe
                    Exit For
                End If
            Next

        End Get
    End Property

    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As IPipe
        Get
                ItemByIndex = Pipes(indx).Pipe
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Pipes.Pipes.GetEnumerator
    End Function

    ''' <summary>
    ''' A duplicate name raises an error to the caller, and nothing is added.
    ''' </summary>
    Public Sub Add(Optional ByVal Name As String = "")
        On Error GoTo FnetErrHandler
        Dim clsNd As clsPipe
        Dim TmpTrimmedKey As String

        If IsNothing(Name) = False Then
            'Strips spaces and plus signs from input
            TmpTrimmedKey = AddKey(Name)

            If (Pipes.Index(TmpTrimmedKey) <> -1) Then
                On Error GoTo 0
                Err.Raise(vbObjectError + 862, "Flarenet.Pipes", "Name already exists", "", 0)
                Exit Sub
            End If
        End If

        clsNd = New clsPipe

        ' Only a name passed in is applied; passing Nothing keeps the pipe's default name.
        If IsNothing(Name) <> True Then clsNd.itemName = TmpTrimmedKey
        Pipes.Add(clsNd)
        clsNd.AddToScenarios(False)
        Scenarios.DirtyAll()

        Exit Sub
FnetErrHandler:
        Resume Next
    End Sub

    Public Sub Delete(ByRef Name As String)
        On Error GoTo FnetErrHandler

        Dim i As Short
        Dim tmpIdx As Short 'note the search field

        ' Stored keys are "#" plus the upper-case name. Unlike Add and Item, Name is not trimmed
        ' or stripped here, so it must match the stored name exactly.
        Dim tmpPipeKey As String = "#" & UCase(Name)
        Dim clsNd As clsPipe = Pipes.OnKey(tmpPipeKey)
        tmpIdx = Pipes.IndexOnKey(tmpPipeKey)

        ' An unknown name raises an error to the caller.
        If clsNd Is Nothing Then
            On Error GoTo 0
            Err.Raise(vbObjectError + 864, "Flarenet.Pipes", "Invalid Index", "", 0)
            Exit Sub
        End If

        'Disconnect the pipe
        For i = 0 To clsNd.ConCount - 1
            If clsNd.ConObject(i) IsNot Nothing Then
                clsNd.ConKill(UCase(clsNd.ConObject(i).itemName))
            End If
        Next

        'clean and delete
        clsNd.Destroy()
        clsNd.DeleteFromScenarios() 'No need for kill con
        ' Index taken before any change, so it still points at this pipe.
        Pipes.Remove(tmpIdx) 'note the search field

        Scenarios.DirtyAll()

        Exit Sub
FnetErrHandler:
        Resume Next
    End Sub

    Public Sub DeleteByIndex(ByRef indx As Short)
        On Error GoTo FnetErrHandler

        Dim i As Short
        Dim tmpIdx As Short 'note the search field

        ' An out-of-range index leaves clsNd Nothing. The check below then raises an error.
        Dim clsNd As clsPipe = Pipes(indx)
        tmpIdx = indx

        If clsNd Is Nothing Then
            On Error GoTo 0
            Err.Raise(vbObjectError + 864, "Flarenet.Pipes", "Invalid Index", "", 0)
            Exit Sub
        End If

        'Disconnect the pipe
        For i = 0 To clsNd.ConCount - 1
            If clsNd.ConObject(i) IsNot Nothing Then
                clsNd.ConKill(UCase(clsNd.ConObject(i).itemName))
            End If
        Next

        'clean and delete
        clsNd.Destroy()
        clsNd.DeleteFromScenarios() 'No need for kill con
        Pipes.Remove(tmpIdx) 'note the search field

        Scenarios.DirtyAll()

        Exit Sub
FnetErrHandler:
        Resume Next
    End Sub
End Class
