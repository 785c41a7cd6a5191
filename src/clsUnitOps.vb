Public Class clsUnitOps
    Implements System.Collections.IEnumerable
    'local variable to hold collection
    Private lclCol As Collection

    ''' <summary>
    ''' Keys ignore case, so adding a key already present in any casing throws an ArgumentException.
    ''' </summary>
    Public Function Add(ByRef NewItem As IUnitOp, ByRef Key As String) As IUnitOp
        'this function adds an object to the collection

        lclCol.Add(NewItem, Key)

        'return the object created
        Add = NewItem
        Exit Function

    End Function

    Public ReadOnly Property Count() As Integer
        Get

            'used when retrieving number of items in collection
            Count = lclCol.Count()
            Exit Property

        End Get
    End Property

    ''' <summary>
    ''' A missing key throws an ArgumentException rather than returning Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As IUnitOp
        Get


            'used when referencing an element in the collection
            Item = lclCol.Item(Key)


            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Yields the unit operations, not their keys, in the order they were added.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator
        Return lclCol.GetEnumerator
    End Function

    ''' <summary>
    ''' A missing key throws an ArgumentException.
    ''' </summary>
    Public Sub Remove(ByRef Key As String)


        'used when removing an element from the collection

        lclCol.Remove(Key)

        Exit Sub
    End Sub

    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        lclCol = New Collection

    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
    Private Sub Class_Terminate_Renamed()

        'destroys collection when this class is terminated

        lclCol = Nothing

    End Sub

End Class
