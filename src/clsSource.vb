' Holds a source item's name, the unit op it stands for, and a key derived from the name. Setting
' itemName is the only way Key changes, so Key stays Nothing until a name is assigned.
Option Strict Off
Option Explicit On

Imports Fnet

Public Class clsSource

    Private Const Ver As Integer = 1

    Private lclItemName As String
    Private lclKey As String
    Private lclNodeObject As IUnitOp

    Public Property itemName() As String
        Get
            On Error Resume Next
            itemName = lclItemName
        End Get
        Set(ByVal NewValue As String)
            On Error Resume Next
            lclItemName = NewValue
            ' Uppercasing makes keys match regardless of the name's case.
            lclKey = UCase(NewValue)
        End Set
    End Property

    Public Property NodeObject() As IUnitOp
        Get
            On Error Resume Next
            NodeObject = lclNodeObject
        End Get
        Set(ByVal NewValue As IUnitOp)
            On Error Resume Next
            lclNodeObject = NewValue
        End Set
    End Property

    ReadOnly Property Key As String
        Get
            Return lclKey
        End Get
    End Property

End Class
