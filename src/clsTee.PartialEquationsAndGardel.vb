' Builds a tee's flow-balance row for a sparse linear system and evaluates loss-coefficient
' correlations for its branches from area ratio, flow ratio and branch angle.
' SetPartialEquationCoefficients first counts the calculable connected pipes and then appends one
' row over their flow variables. That row is appended only when at least one of those pipes still
' lacks a molar flow. GardelK13 and GardelK23 share the same angle-code mapping, and each picks
' one of two formulas by Mode. FitQuadratic and FitLinear fit curves through points stored from
' index 1.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Partial Public Class clsTee
    Implements IUnitOp

    Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetPartialEquationCoefficients
        On Error GoTo L0


        Dim Pipe As clsPipe
        Dim i As Integer

        Dim total As Short
        Dim cont As Short
        Dim HSign As Double
        For i = 0 To 2
            If lclConnections(i).Con Is Nothing = False Then
                If lclConnections(i).Con.CanCalc = True Then
                    total = total + 1
                    ' A molar flow of -32767 marks a flow not yet known, so cont counts pipes
                    ' whose flow is already set.
                    If lclConnections(i).Con.SegRes.MolarFlow <> -32767 Then
                        cont = cont + 1
                    End If
                End If
            End If
        Next

        ' When every calculable pipe has a flow, or none is connected, no row is added and ne and
        ' NZ stay unchanged.
        If total = cont Then Exit Sub

        For i = 0 To 2
            Pipe = lclConnections(i).Con
            If Pipe Is Nothing = False Then
                If Pipe.CanCalc = True Then
                    ' Idx 0 gives -1 and any other end +1, so the row reads, for example, -F0 + F1
                    ' + F2 = 0 with the right-hand side set below.
                    If lclConnections(i).Idx = 0 Then HSign = -1 Else HSign = 1
                    ' Each entry is written at NZ before NZ advances, so the caller must size a()
                    ' for every entry added.
                    a(NZ).equation = ne
                    a(NZ).Variable = Pipe.SeqNode
                    a(NZ).value = HSign
                    NZ = NZ + 1
                End If
            End If
        Next i


        b(ne) = 0
        ' Advancing ne lets the next unit operation append its row after this one.
        ne = ne + 1
        Exit Sub
L0:
        ' On any error, execution continues with the statement after the one that failed.
        Resume Next
    End Sub

    ''' <summary>
    ''' Solves for a, b and c so that Y = a*x^2 + b*x + c passes through points 1 to 3. Differences
    ''' from point 1 eliminate c to give a, then b and c follow by back-substitution.
    ''' </summary>
    Private Sub FitQuadratic(ByRef x() As Double, ByRef Y() As Double, ByRef a As Double, ByRef b As Double, ByRef c As Double)
        On Error Resume Next

        a = ( ((Y(2) - Y(1)) * (x(1) - x(3))) + ((Y(3) - Y(1)) * (x(2) - x(1))) ) / _
            ( ((x(1) - x(3)) * ((x(2) ^ 2) - (x(1) ^ 2))) + ((x(2) - x(1)) * ((x(3) ^ 2) - (x(1) ^ 2))) )
        b = ( (Y(2) - Y(1)) - (a * ((x(2) ^ 2) - (x(1) ^ 2))) ) / (x(2) - x(1))
        c = Y(1) - (a * (x(1) ^ 2)) - (b * x(1))

    End Sub

    ''' <summary>
    ''' Fits a line through points 1 and 2; for example, (1,2) and (3,6) give a = 2 and b = 0.
    ''' </summary>
    Private Sub FitLinear(ByRef x() As Double, ByRef Y() As Double, ByRef a As Double, ByRef b As Double)
        On Error Resume Next

        a = (Y(2) - Y(1)) / (x(2) - x(1))
        b = Y(1) - (a * x(1))

    End Sub


    Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        modIface.PropagatePressureFlag(Me)
    End Sub


    Friend Function GardelK13(ByVal ar As Double, ByVal Qr As Double, ByVal ang As Short, ByVal Mode As Short) As Double
        On Error Resume Next

        Dim ALFA As Double
        Dim Cos As Double
        Dim acre As Double
        Dim Primo As Double
        Dim Secondo As Double
        Dim Terzo As Double

        ' Angle codes 0 to 6 map to degrees; any other code leaves ALFA at 0.
        Select Case ang
            Case 0
                ALFA = 30
            Case 1
                ALFA = 45
            Case 2
                ALFA = 60
            Case 3
                ALFA = 90
            Case 4
                ALFA = 120
            Case 5
                ALFA = 135
            Case 6
                ALFA = 150
        End Select

        ALFA = ALFA * 3.141592654 / 180

        If Mode = -1 Then
            'Reference: Idelchik
            'Chapter: Flow Division
            'Diagram: 15-5
            'Diagram: 15-6
            Dim beta As Double
            Dim z As Double
            ' With beta at 0 its square-root term vanishes; acre is the reciprocal of ar.
            beta = 0
            Cos = System.Math.Cos(ALFA)
            acre = 1 / ar
            Primo = -0.92 * ((1 - Qr) ^ 2)
            Secondo = -((1.2 - Math.Sqrt(beta)) * ((acre * Cos) - 1) + 0.8 * (1 - acre ^ 2) - (acre - 1) * Cos) * Qr ^ 2
            Terzo = (2 - 1 / acre) * Qr * (1 - Qr)
            z = (Primo + Secondo + Terzo)
            Return z
        Else
            'Diagram: 15-2
            Dim tang As Double
            Dim FattK31 As Double
            Dim TermA As Double
            Dim TermB As Double
            Dim TermC As Double
            Dim Beta As Double
            Dim z As Double
            Beta = 0
            ' This branch uses the tangent of half the angle, whereas the Mode -1 branch uses the
            ' cosine of the full angle.
            tang = System.Math.Tan(0.5 * ALFA)
            acre = 1 / ar
            TermA = 0.95 * ((1 - Qr) ^ 2)
            TermB = 1.3 * tang - 0.3 + (0.4 * acre - 0.1) * acre
            TermC = (1 - 0.9 * Math.Sqrt(acre * Beta)) * Qr ^ 2
            FattK31 = 0.4 * (acre + 1) * tang * Qr * (1 - Qr)

            z = TermA + TermB * TermC + FattK31
            Return z
        End If

    End Function
    Friend Function GardelK23(ByVal ar As Double, ByVal Qr As Double, ByVal ang As Short, ByVal Mode As Short) As Double
        On Error Resume Next

        Dim ALFA As Double
        Dim Cos As Double
        Dim D As Double
        Dim Primo As Double
        Dim Secondo As Double
        Dim Terzo As Double

        ' Same code-to-degree mapping as GardelK13.
        Select Case ang
            Case 0
                ALFA = 30
            Case 1
                ALFA = 45
            Case 2
                ALFA = 60
            Case 3
                ALFA = 90
            Case 4
                ALFA = 120
            Case 5
                ALFA = 135
            Case 6
                ALFA = 150
        End Select
        ALFA = ALFA * 3.141592654 / 180


        If Mode = -1 Then
            Dim bita As Double
            Dim z As Double
            bita = 0
            Cos = System.Math.Cos(ALFA)
            D = 1 / ar
            Primo = 0.03 * ((1 - Qr) ^ 2)
            ' D is 1/ar, so 1/D equals ar here.
            Secondo = -(1 + (1.62 - Math.Sqrt(bita)) * (D * Cos - 1) - 0.38 * (1 - 1 / D)) * Qr ^ 2
            Terzo = (2 - 1 / D) * Qr * (1 - Qr)
            z = Primo + Secondo + Terzo
            Return z
        Else
            ' Outside Mode -1 the result depends only on Qr; for example, Qr = 0.5 gives 0.03 -
            ' 0.13 + 0.145 = 0.045.
            Primo = 0.03
            Secondo = -0.26 * Qr
            Terzo = 0.58 * Qr * Qr
            Return Primo + Secondo + Terzo
        End If
    End Function

End Class
