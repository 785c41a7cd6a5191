' Builds sparse linear-equation entries for a three-connection tee, appending each entry at index
' NZ in a() and advancing NZ. SetEquationCoefficients writes one row, numbered by this tee's Seq,
' that sums the signed variables of the connected items and equals zero. SetMwEquationCoefficients
' reads each pipe's TestFlow(0) and adds rows at equation index ne, advancing ne. The interface
' wrappers call these methods with all errors suppressed.
Imports System.Math
Partial Public Class clsTee
    Implements IUnitOp

    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetEquationCoefficients
        ' Resume Next swallows any error from the call, so the caller keeps whatever entries were
        ' written before it failed.
        On Error Resume Next
        SetEquationCoefficients(NZ, a, b)
    End Sub
    Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
        On Error GoTo errHandler
        ' Only connections with a non-null Con whose CanCalc is true add an entry.
        For i As Integer = 0 To lclConnections.Length - 1
            If lclConnections(i).Con IsNot Nothing Then
                If lclConnections(i).Con.CanCalc Then
                    Dim f As Double
                    ' A connection with Idx 0 gets coefficient -1 and any other Idx gets +1.
                    If lclConnections(i).Idx = 0 Then
                        f = -1
                    Else
                        f = 1
                    End If
                    a(NZ).equation = Seq
                    a(NZ).Variable = lclConnections(i).Con.Seq
                    a(NZ).value = f
                    NZ += 1
                End If
            End If
        Next
        ' A zero right-hand side makes the signed entries sum to zero.
        b(Seq) = 0
        Exit Sub
errHandler:
        ' Execution continues at the statement after the one that failed.
        Resume Next
    End Sub
    Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
        Dim Positive As Integer
        Dim pipe As clsPipe
        Dim f As Double
        Dim k As Integer
        Dim Negatives(1) As Integer
        On Error GoTo errHandler
        Dim Negative As Short = 0
        k = 0
        ' Classifies the three pipes by the sign of f*TestFlow(0). Negative counts the negative
        ' pipes and records their indexes in Negatives. Positive keeps the last non-negative index
        ' and stays 0 if none is found.
        Do While k <= 2
            pipe = CType(lclConnections(k).Con, clsPipe)
            If pipe IsNot Nothing Then
                If pipe.CanCalc Then
                    If lclConnections(k).Idx = 0 Then
                        f = -1
                    Else
                        f = 1
                    End If
                    If f * pipe.SegRes.TestFlow(0) < 0 Then
                        Negative += 1
                        Negatives(Negative - 1) = k
                    Else
                        Positive = k
                    End If
                End If
            End If
            k += 1
        Loop
        ' With exactly two negative pipes, two rows are added: SeqNode of the positive pipe minus
        ' SeqNode of each negative pipe equals 0. This adds 4 entries and advances ne by 2.
        If Negative = 2 Then
            a(NZ).equation = ne
            a(NZ).Variable = lclConnections(Positive).Con.SeqNode
            a(NZ).value = 1
            NZ += 1
            a(NZ).equation = ne
            a(NZ).Variable = lclConnections(Negatives(0)).Con.SeqNode
            a(NZ).value = -1
            NZ += 1
            b(ne) = 0
            ne += 1
            a(NZ).equation = ne
            a(NZ).Variable = lclConnections(Positive).Con.SeqNode
            a(NZ).value = 1
            NZ += 1
            a(NZ).equation = ne
            a(NZ).Variable = lclConnections(Negatives(1)).Con.SeqNode
            a(NZ).value = -1
            NZ += 1
            b(ne) = 0
            ne += 1
        Else
            ' Otherwise a single row is added with coefficient f*TestFlow(0). For example, an Idx
            ' 0 pipe with test flow 2 gets coefficient -2.
            For k = 0 To 2
                pipe = CType(lclConnections(k).Con, clsPipe)
                If pipe IsNot Nothing Then
                    If pipe.CanCalc Then
                        If lclConnections(k).Idx = 0 Then
                            f = -1
                        Else
                            f = 1
                        End If
                        a(NZ).equation = ne
                        a(NZ).Variable = pipe.SeqNode
                        a(NZ).value = f * pipe.SegRes.TestFlow(0)
                        NZ += 1
                    End If
                End If
            Next
            b(ne) = 0
            ne += 1
        End If

        Exit Sub
errHandler:
        Resume Next
    End Sub
    Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next
        SetMwEquationCoefficients(ne, NZ, a, b)
    End Sub
End Class
