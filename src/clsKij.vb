''' <summary>
''' Stores a square table of doubles along with a property number and a subtype. Size must be set
''' before any cell is used, because setting it reallocates the table and discards earlier values.
''' The default indexed property reads and writes single cells. Bad indices are passed over, so a
''' read returns 0 and a write changes nothing.
''' </summary>
Public Class clsKij
    Private Const Ver As Integer = 1
    Private mData(,) As Double
    Private mProp As Integer
    Private mSize As Integer
    Private mSubType As Integer
    Enum bipType
        bipNone = -1
        bipKij = 0
        bipAij = 0
        bipBij = 1
        bipCij = 2
    End Enum

    Private Sub Class_Terminate_Renamed()
        Erase mData
    End Sub
    Public Property Prop() As Short
        Get
            Prop = mProp
        End Get
        Set(ByVal vData As Short)
            mProp = vData
        End Set
    End Property
    Public Property Size() As Short
        Get
            Size = mSize
        End Get
        Set(ByVal vData As Short)
            mSize = vData
            ' ReDim bounds are inclusive and start at 0, e.g. Size = 3 gives indices 0 to 3 each
            ' way, 16 cells, all zero.
            ReDim mData(mSize, mSize)
        End Set
    End Property
    Public Property SubType() As bipType
        Get
            SubType = mSubType
        End Get
        Set(ByVal vData As bipType)
            mSubType = vData
        End Set
    End Property
    Default Public Property value(ByVal Index1 As Short, ByVal Index2 As Short) As Double
        Get
            On Error Resume Next
            value = mData(Index1, Index2)
        End Get
        Set(ByVal vData As Double)
            On Error Resume Next
            mData(Index1, Index2) = vData
        End Set
    End Property

End Class
