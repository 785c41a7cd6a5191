''' <summary>
''' Presents the horizontal separators kept in the shared Nodes list as a collection, with lookup by
''' name or position, a count, enumeration, add and delete. Lookups and Count scan Nodes for items
''' whose ItemType is objHsep and return the IHorizontalSeparator wrapper each clsHSep holds.
''' Enumeration uses Nodes.HorizontalSeparators. Add and delete change only Nodes and the
''' separator's links, then mark all scenarios dirty.
''' </summary>
Public Class IHorizontalSeparators
    Implements IEnumerable

    Default ReadOnly Property Item(ByVal Name As String) As IHorizontalSeparator
        Get
            Dim tmphs As IHorizontalSeparator
            Dim tmpOp As IUnitOp
            Dim myitem As clsHSep
            Dim myKey As String
            Name = UCase(Name)
            ' Matching is on the upper-cased key and the separator type; if nothing matches, the
            ' result is Nothing.
            myKey = AddKey(Name)
            For Each tmpOp In Nodes
                If myKey = tmpOp.Key AndAlso tmpOp.ItemType = ObjectTypeConstants.objHsep Then
                    myitem = CType(tmpOp, clsHSep)
                    tmphs = myitem.Hsep
                    Exit For
                End If
            Next
            Item = tmphs
        End Get
    End Property
    ''' <summary>
    ''' indx is 1-based and counts separators only; for example, in [separator S, valve, separator
    ''' T], indx 2 gives T.
    ''' </summary>
    ReadOnly Property ItemByIndex(ByVal indx As Short) As IHorizontalSeparator
        Get
            Dim tmphs As IHorizontalSeparator
            Dim tmpOp As IUnitOp
            Dim myitem As clsHSep
            Dim Count As Short
            Count = 0
            For Each tmpOp In Nodes
                If tmpOp.ItemType = ObjectTypeConstants.objHsep Then
                    Count = Count + 1
                End If
                If Count = indx Then Exit For
            Next
            ' Returns Nothing for indx 0, for an empty list, or when indx is past the last
            ' separator.
            If Not Count = 0 And Count = indx Then
                myitem = CType(tmpOp, clsHSep)
                tmphs = myitem.Hsep
            End If

            ItemByIndex = tmphs
        End Get
    End Property

    ReadOnly Property Count() As Short
        Get
            Dim tmpOp As IUnitOp
            Dim cnt As Short
            For Each tmpOp In Nodes
                If tmpOp.ItemType = ObjectTypeConstants.objHsep Then
                    cnt = cnt + 1
                End If
            Next
            Count = cnt
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Nodes.HorizontalSeparators.GetEnumerator
    End Function

    Public Sub Add(Optional ByVal Name As String = "")
        On Error GoTo SubError
        Dim nName As String
        Dim newhorizontalseparator As clsHSep
        ' A given name whose key is already in Nodes raises with the handler off, so the error
        ' reaches the caller.
        If Not IsNothing(Name) Then
            nName = AddKey(Name)
            If Not Nodes.Index(nName) = -1 Then
                On Error GoTo 0
                Err.Raise(-2147219142, "Flarenet.HorizontalSeparators", "Name already exists")
                Exit Sub
            End If
        End If
        newhorizontalseparator = New clsHSep
        If Not IsNothing(Name) Then newhorizontalseparator.itemName = nName
        ' Appended to the end of Nodes; no scenario data is created here, unlike a new valve.
        Nodes.Add(newhorizontalseparator, -32767, -32767, Nothing, Nothing)
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
SubError:
        ' Other errors are skipped and execution continues with the next statement.
        Resume Next
    End Sub
    Public Sub Delete(ByRef Name As String)
        On Error GoTo SubError
        Dim idx As Short
        Dim ctr As Short
        Dim delkey As String
        Dim myhorizontalseparator As clsHSep
        ' The key is "#" plus the upper-cased name, looked up without a type check.
        delkey = "#" & UCase(Name)
        myhorizontalseparator = Nodes.OnKey(delkey)
        idx = Nodes.IndexOnKey(delkey)
        If myhorizontalseparator Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.Bleeds", "Invalid Index")
            Exit Sub
        End If
        ' Every linked end is cut before the separator is destroyed and removed from Nodes by
        ' index.
        For ctr = 0 To myhorizontalseparator.ConCount - 1
            If Not myhorizontalseparator.ConObject(ctr) Is Nothing Then
                myhorizontalseparator.ConKill(UCase(myhorizontalseparator.ConObject(ctr).itemName))
            End If
        Next ctr
        myhorizontalseparator.Destroy()
        Nodes.Remove(idx, "")
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
SubError:
        Resume Next
    End Sub
    Public Sub DeleteByIndex(ByRef indx As Short)
        On Error GoTo SubError
        Dim idx As Short
        Dim ctr As Short
        Dim myhorizontalseparator As clsHSep
        ' indx counts horizontal separators only, as in ItemByIndex. idx is that separator's
        ' position in Nodes.
        myhorizontalseparator = ItemByIndex(indx)?.HsepRef
        ' The null-conditional lets the key lookup run when nothing matched; the Nothing check
        ' follows.
        idx = Nodes.IndexOnKey(myhorizontalseparator?.Key)
        If myhorizontalseparator Is Nothing Then
            On Error GoTo 0
            Err.Raise(-2147219140, "Flarenet.HorizontalSeparators", "Invalid Index")
            Exit Sub
        End If
        For ctr = 0 To myhorizontalseparator.ConCount - 1
            If Not myhorizontalseparator.ConObject(ctr) Is Nothing Then
                myhorizontalseparator.ConKill(UCase(myhorizontalseparator.ConObject(ctr).itemName))
            End If
        Next ctr
        myhorizontalseparator.Destroy()
        ' Removed by its position in Nodes, found through its key above.
        Nodes.Remove(idx, "")
        Scenarios.DirtyAll(True, Nothing)
        Exit Sub
SubError:
        Resume Next
    End Sub
End Class
