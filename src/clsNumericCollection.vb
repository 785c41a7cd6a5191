' Stores Integer items in a Visual Basic Collection, using -32767 to mark omitted optional
' arguments. The constructor must create the inner collection before other members are used, and
' most members ignore errors rather than raise them.
Option Strict Off
Option Explicit On

Public Class clsNumericCollection
	Implements IEnumerable
	'local collection to hold properties
    Private lclCol As Collection

    ''' <summary>
    ''' An actual key or position of -32767 cannot be passed, and when both Before and After are
    ''' given no branch matches, so nothing is added.
    ''' </summary>
    Public Sub Add(ByRef Item As Integer, Optional ByRef Key As Integer = -32767, Optional ByRef Before As Integer = -32767, Optional ByRef After As Integer = -32767)

        On Error Resume Next

        If Key = -32767 Then
            If Before = -32767 And After = -32767 Then
                lclCol.Add(Item)
            ElseIf Before <> -32767 And After = -32767 Then
                lclCol.Add(Item, , Before)
            ElseIf Before = -32767 And After <> -32767 Then
                lclCol.Add(Item, , , After)
            End If
        Else
            If Before = -32767 And After = -32767 Then
                ' The Integer key is converted to the string key the Collection requires (5
                ' becomes "5"), and an error from a duplicate key is ignored.
                lclCol.Add(Item, Key)
            ElseIf Before <> -32767 And After = -32767 Then
                lclCol.Add(Item, Key, Before)
            ElseIf Before = -32767 And After <> -32767 Then
                lclCol.Add(Item, Key, , After)
            End If
        End If

    End Sub

    Public ReadOnly Property Count() As Integer
        Get

            On Error Resume Next

            Count = lclCol.Count

        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As Integer) As Integer
        Get

            On Error Resume Next

            ' An Integer argument selects by one-based position rather than by key, and any error
            ' returns 0.
            Item = CInt(lclCol.Item(Key))
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator

        GetEnumerator = lclCol.GetEnumerator

    End Function

    Public Sub Remove(ByRef Key As Integer)

        On Error Resume Next

        lclCol.Remove(Key)

    End Sub

    Private Sub Class_Initialize_Renamed()

        On Error Resume Next

        lclCol = New Collection

    End Sub
    Public Sub New()
        MyBase.New()

        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()

        On Error Resume Next

        lclCol = Nothing

    End Sub
End Class
