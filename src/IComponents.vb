''' <summary>
''' Keeps the named entries of the shared Components list, each a clsComponent wrapping an
''' IComponent, and finds them by name, ignoring case and surrounding spaces. Add refuses blank or
''' repeated names before appending an entry. Delete, DeleteByIndex and DeleteAll remove entries and
''' then call Scenarios.DirtyAll, so every scenario is marked dirty after the list changes.
''' </summary>
Public Class IComponents
    Implements IEnumerable


    Public ReadOnly Property Count() As Short
        Get
            Count = Components.Count
        End Get
    End Property
    'Get one item out of the list
    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As IComponent
        Get
            ItemByIndex = Components(indx).Component
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Name As String) As IComponent
        Get
            Dim cc As clsComponent

            ' Returns Nothing when no entry matches. For example, " water " finds an entry named
            ' "WATER".
            For Each cc In Components
                If UCase(Trim(Name)) = UCase(Trim(cc.itemName)) Then
                    Item = cc.Component
                    Exit For
                End If
            Next cc
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Components.Components.GetEnumerator
    End Function

    Public Sub Add(ByRef Id As Int32, ByRef Name As String, ByRef isHypo As Boolean)
        Dim element As clsComponent
        Dim cc As clsComponent

        ' Errors raised below jump to ErrHnd, which raises them again with the same number, source
        ' and description, so callers see codes 651 and 652 unchanged.
        On Error GoTo ErrHnd
        If Len(Trim(Name)) = 0 Then
            Err.Raise(vbObjectError + 651, "Flarenet.Components", "Invalid Name")
            Exit Sub
        End If
        ' The duplicate check uses the same trimmed, upper-cased comparison as Item, so "Abc" and
        ' " ABC" count as the same name.
        For Each cc In Components
            If UCase(Trim(cc.itemName)) = UCase(Trim(Name)) Then
                Err.Raise(vbObjectError + 652, "Flarenet.Components", "Name Already Exists")
                Exit Sub
            End If
        Next
        element = New clsComponent
        If Not IsNothing(Name) Then
            element.Id = Id
            element.itemName = Name
        End If
        Components.Add(element)
        Exit Sub
ErrHnd:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Sub Delete(ByRef Name As String)
        Dim i As Short
        Dim ub As clsComponent
        Dim ndx As Integer = -1
        On Error GoTo ErrHnd

        ' i goes up before each compare, so the first entry is position 1 and Remove gets a
        ' 1-based position. ndx stays -1 when nothing matches.
        i = 0
        For Each ub In Components
            i = i + 1
            If UCase(Trim(ub.itemName)) = UCase(Trim(Name)) Then
                ndx = i
                Exit For
            End If
        Next ub
        If ndx = -1 Then
            Err.Raise(vbObjectError + 654, "Flarenet.Components", "Invalid Index")
            Exit Sub
        End If
        ' DirtyAll runs only if Remove succeeds. A failure in Remove goes to ErrHnd instead.
        Components.Remove(ndx)
        Scenarios.DirtyAll()

        Exit Sub
ErrHnd:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub


    Public Sub DeleteByIndex(ByRef indx As Short)
        Dim ndx As Integer = -1

        On Error GoTo ErrHnd
        ndx = indx

        ' Only -1 is rejected here. Any other index goes straight to Remove, and any error it
        ' raises is raised again by ErrHnd.
        If ndx = -1 Then
            Err.Raise(vbObjectError + 654, "Flarenet.Components", "Invalid Index")
            Exit Sub
        End If


        Components.Remove(ndx)
        Scenarios.DirtyAll()

        Exit Sub
ErrHnd:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    Public Sub DeleteAll()


        ' Clears the whole list and marks scenarios dirty, even when the list was already empty.
        Components.RemoveAll()
        Scenarios.DirtyAll()

        Exit Sub
        Resume Next
    End Sub

    Public Sub AllocKij(ByRef nc As Short)
        Components.AllocAllKij(nc)
    End Sub
End Class
