' Holds one mass flow and pressure drop pair; both start at -32767, the value treated elsewhere in
' this code as unset.
Option Explicit On

Public Class clsDpCurvePoint
    '=================================================================
    ' class DpCurvePoint - one point of a pressure drop curve
    '=================================================================
    Public MassFlow As Double
    Public PresDrop As Double

    Private Sub Class_Initialize_Renamed()
        MassFlow = -32767
        PresDrop = -32767
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
