' Solves the loop equations by Broyden's quasi-Newton method on a QR-factored Jacobian, and
' separately writes a node and pipe structural matrix to a comma separated text file. BroydenLoop
' reads the class residual vector Fvec. When DoQRDecomposition is set it builds a fresh
' factorisation through Fdjac and Qrdcmp; otherwise it applies a rank-one update through Qrupdt.
' It then solves for a Newton step with Rsolv and passes it to Lnsearch, which receives x and f by
' reference. Iteration stops on small residuals, a tiny relative step, a stuck minimum, or an
' aborted or failed line search.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class clsSolver

    ' ------------------------------------------------------------------------------------
    ' Where the PT Loop Value is saved
    ' ------------------------------------------------------------------------------------

    ' ------------------------------------------------------------------------------------
    Private Function BroydenLoop(ByRef x() As Double, ByRef f As Double, ByRef N As Short, ByRef StepMax As Double, ByRef StartIter As Short, ByRef mstep() As Double, ByRef Mmax() As Double, ByRef Mmin() As Double) As Short
        ' ------------------------------------------------------ 
        ' BroydenLoop = -2 Aborted
        ' BroydenLoop = -1 Not Solved
        ' BroydenLoop = 0 Solved
        ' ------------------------------------------------------ 
        On Error Resume Next
        ' Set only on the abort paths, so the exit code can tell -2 apart from -1.
        Dim Aborted As Boolean
        Dim DoQRDecomposition As Boolean
        Dim sing As Boolean
        Dim Tempf As Double
        Dim check As Boolean
        Dim SkipUpdate As Boolean
        Dim sum As Double
        Dim lnrtn As clsSolver.LnSearchReturn

        ' r first receives the Jacobian and later holds the triangular R. Rd holds R's diagonal,
        ' qtp holds Q transposed, and c holds Qrdcmp's reflector scalars.
        Dim Rd(N - 1) As Double
        Dim qtp(N - 1, N - 1) As Double
        Dim delx(N - 1) As Double
        Dim NewtonStep(N - 1) As Double
        Dim sk(N - 1) As Double
        Dim Lastdy(N - 1) As Double
        Dim h As Double
        Dim r(N - 1, N - 1) As Double
        Dim c(N - 1) As Double
        Dim lastx(N - 1) As Double
        Dim LastFvec(N - 1) As Double
        Dim FvecChange(N - 1) As Double
        Dim temp As Double

        Dim MaxStep As Double
        Dim test As Double
        Dim M As Short

        ' -------------------------------------------
        ' This is from NumRes. Tolmin is only used to detect when the solver is stuck
        ' If the pressure tol is bigger than the flow tol, then you will get a false
        ' solution where the flows are within tol but pressures are outside tol
        ' Therefore set TolMin = 0.0001 * TolP
        ' -------------------------------------------
        Dim TolP As Double
        Dim TolF As Double
        Dim TolMin As Double
        ' For example, PresTolLoops = 1 gives TolP = 0.01, an initial-estimate threshold of 0.0001
        ' and TolMin = 0.000001.
        TolP = 0.01 * PresTolLoops
        TolF = 0.1
        TolMin = 0.0001 * TolP

        Dim EquationsOk As Boolean
        EquationsOk = False
        ' The system is square, so the row count passed to the helpers equals N.
        M = N

        ' --------------------------------
        ' Initial guesss ok
        ' --------------------------------
        test = 0
        ' Max-norm of the starting residuals; when it is already tiny, no Jacobian is computed at
        ' all.
        For i As Short = 0 To N - 1
            If Abs(Fvec(i)) > test Then test = Abs(Fvec(i))
        Next i
        If (test < (0.01 * TolP)) Then
            DiagnosticMessage("Solved On Pressure With Initial Estimate", Enums.fntMsgType.fntMessage, 1, 1)
            EquationsOk = True
            GoTo Puat
        End If

        ' The first pass always needs a real factorisation, because the Broyden update branch
        ' relies on lastx and LastFvec from an earlier pass.
        DoQRDecomposition = True

        Dim ITS As Short
        For ITS = StartIter To IterationsLoops

            ' PresIter exposes the current iteration count to the rest of the class; StartIter
            ' lets the count begin above zero.
            PresIter = ITS
            ' ----------------------------------------
            ' DoQRDecomposition : True = Setup the Broyden Matrix
            ' ----------------------------------------
            If DoQRDecomposition Then
                ' Fdjac may clear Active; that check is made before the factorisation is used.
                Fdjac(ITS, N, x, Fvec, M, r)
                If (Not Active) Then
                    Aborted = True
                    EquationsOk = False

                    Exit For
                End If
                ' Qrdcmp leaves the Householder vectors below and on the diagonal of r, their
                ' scalars in c, and R's diagonal in Rd; sing flags a singular matrix.
                Qrdcmp(r, N, M, c, Rd, sing)
                If (sing) Then
                    EquationsOk = False
                    DiagnosticMessage("Broyden Singularity", Enums.fntMsgType.fntMessage, 1, 1)
                    GoTo Puat
                End If
                ' Start from the identity so that applying the reflectors accumulates Q transposed
                ' explicitly.
                For i As Short = 0 To N - 1
                    For j As Short = 0 To N - 1
                        qtp(i, j) = 0
                    Next j
                    qtp(i, i) = 1
                Next i
                For k As Short = 0 To N - 2
                    If (c(k) <> 0) Then
                        For j As Short = 0 To N - 1
                            sum = 0
                            For i As Short = k To N - 1
                                sum = sum + r(i, k) * qtp(i, j)
                            Next i
                            sum = sum / c(k)
                            For i As Short = k To N - 1
                                qtp(i, j) = qtp(i, j) - sum * r(i, k)
                            Next i
                        Next j
                    End If
                Next k
                ' Overwrite the reflector storage so that r becomes a plain upper-triangular R,
                ' which Rsolv and Qrupdt then expect.
                For i As Short = 0 To N - 1
                    r(i, i) = Rd(i)
                    For j As Short = 0 To i - 1
                        r(i, j) = 0
                    Next j
                Next i
            Else
                ' delx is the step that the previous line search actually took.
                For i As Short = 0 To N - 1
                    delx(i) = x(i) - lastx(i)
                Next i
                ' sk = R times delx, using only the upper triangle.
                For i As Short = 0 To N - 1
                    sum = 0
                    For j As Short = i To N - 1
                        sum = sum + r(i, j) * delx(j)
                    Next j
                    sk(i) = sum
                Next i
                SkipUpdate = True
                ' FvecChange is the observed change in F minus what the current model Q R predicts
                ' for delx. Components below 1e-10 of the residual magnitudes are treated as
                ' noise. For example, Fvec = 2 and LastFvec = 3 give a threshold of 5e-10. If
                ' every component is noise, the factors are kept unchanged.
                For i As Short = 0 To N - 1
                    sum = 0
                    For j As Short = 0 To N - 1
                        sum = sum + qtp(j, i) * sk(j)
                    Next j
                    FvecChange(i) = Fvec(i) - LastFvec(i) - sum
                    If Abs(FvecChange(i)) > 0.0000000001 * (Abs(Fvec(i)) + Abs(LastFvec(i))) Then
                        SkipUpdate = False
                    Else
                        FvecChange(i) = 0
                    End If
                Next i

                If (Not SkipUpdate) Then
                    ' Move the mismatch into Q space, since Qrupdt updates R and Q transposed
                    ' together.
                    For i As Short = 0 To N - 1
                        sum = 0
                        For j As Short = 0 To N - 1
                            sum = sum + qtp(i, j) * FvecChange(j)
                        Next j
                        sk(i) = sum
                    Next i
                    ' h is the squared step length, so the update adds FvecChange times delx
                    ' transposed divided by the squared length of delx.
                    h = 0
                    For i As Short = 0 To N - 1
                        h += delx(i) * delx(i)
                    Next i
                    For i As Short = 0 To N - 1
                        delx(i) = delx(i) / h
                    Next i
                    Qrupdt(r, qtp, N, M, sk, delx)
                    ' A zero diagonal in the updated R would make the back-substitution
                    ' impossible, so the solve stops with -1. Rd is otherwise refreshed for Rsolv.
                    For i As Short = 0 To N - 1
                        If (r(i, i) = 0) Then
                            EquationsOk = False
                            DiagnosticMessage("Broyden Singularity", Enums.fntMsgType.fntMessage, 1, 1)
                            GoTo Puat
                        End If
                        Rd(i) = r(i, i)
                    Next i
                End If
            End If

            ' Lastdy first holds Q transposed times F.
            For i As Short = 0 To N - 1
                sum = 0
                For j As Short = 0 To N - 1
                    sum = sum + qtp(i, j) * Fvec(j)
                Next j
                Lastdy(i) = sum
            Next i

            ' This converts Lastdy in place to the gradient of half the sum of squares: R
            ' transposed times Q transposed times F. The indices must run downward because row i
            ' reads entries 0 through i, which are still unmodified only while higher entries are
            ' overwritten first. For example, with N = 2, Lastdy(1) is formed while Lastdy(0)
            ' still holds its original value.
            For i As Short = N - 1 To 0 Step -1
                sum = 0
                For j As Short = 0 To i
                    sum = sum + r(j, i) * Lastdy(j)
                Next j
                Lastdy(i) = sum
            Next i
            ' Snapshot of the current point and residuals, used by the line search and by the next
            ' Broyden update.
            For i As Short = 0 To N - 1
                lastx(i) = x(i)
                LastFvec(i) = Fvec(i)
            Next i

            ' Tempf carries the pre-step objective into Lnsearch as the old value.
            Tempf = f
            ' The right side is minus Q transposed times F. Rsolv back-substitutes R p equal to
            ' that, giving the full Newton step minus J inverse times F.
            For i As Short = 0 To N - 1
                sum = 0
                For j As Short = 0 To N - 1
                    sum = sum + qtp(i, j) * Fvec(j)
                Next j
                NewtonStep(i) = -sum
            Next i
            Rsolv(r, N, M, Rd, NewtonStep)

            lnrtn = Lnsearch(ITS, N, lastx, Tempf, Lastdy, NewtonStep, x, f, MaxStep, check, mstep, Mmax, Mmin)
            Select Case lnrtn
                Case clsSolver.LnSearchReturn.lsrAborted
                    Aborted = True
                    GoTo Puat
                Case clsSolver.LnSearchReturn.lsrFailed
                    GoTo Puat
                ' After the equations change, the old model is invalid. A fresh Jacobian is
                ' forced, and this iteration's convergence tests are skipped.
                Case clsSolver.LnSearchReturn.lsrChangedEquations
                    DoQRDecomposition = True
                    Continue For
                Case clsSolver.LnSearchReturn.lsrOK
            End Select

            ' ----------------------------------------
            ' Test for convergence on function values.
            ' ---------------------------------------- 
            test = 0
            For i As Short = 0 To N - 1
                If (Abs(Fvec(i)) > test) Then test = Abs(Fvec(i))
            Next i
            ' Main success test: every residual is below TolP in absolute value.
            If (test < TolP) Then                                               ' Solved On Pressure
                modGlobal.TraceUpdate("Solved On Pressure")
                EquationsOk = True
                Exit For
            End If
            ' check means the line search could not reduce f. With a Jacobian that was fresh this
            ' pass, nothing better is available, so the solve fails.
            If (check) Then                                         ' cannot improve
                If (DoQRDecomposition) Then

                    modGlobal.TraceUpdate("Failed Due To Local Minimum")
                    EquationsOk = False
                    Exit For
                End If

                ' Scaled gradient test. For example, f = 10 and N = 4 give h = 10; a gradient
                ' component of 1e-6 at x = 3 gives 3e-7.
                test = 0
                h = MaxOf2(f, 0.5 * N)
                For i As Short = 0 To N - 1
                    temp = Abs(Lastdy(i)) * MaxOf2(Abs(x(i)), 1.0) / h
                    If (temp > test) Then test = temp
                Next i
                If (test < TolMin) Then

                    modGlobal.TraceUpdate("Failed At Minimum")
                    EquationsOk = False
                    Exit For
                End If
                ' The Broyden approximation may be stale, so the next pass refactorises before
                ' giving up.
                DoQRDecomposition = True
            Else
                ' A successful step keeps using cheap Broyden updates on the next pass.
                DoQRDecomposition = False
                ' ----------------------------------------------
                ' Test for convergence on change in x 
                ' ----------------------------------------------
                test = 0
                For i As Short = 0 To N - 1                          ' convergence
                    ' Relative change, where dividing by at least 1 makes it an absolute change
                    ' for small x.
                    temp = Abs(x(i) - lastx(i)) / MaxOf2(Abs(x(i)), 1.0)
                    If (temp > test) Then test = temp
                Next i
                If (test < 0.01 * MassTol) Then

                    DiagnosticMessage("Solved On Flow - Pressure Tolerance May Be Too Loose.", Enums.fntMsgType.fntMessage, 1, 1)
                    EquationsOk = True
                    Exit For
                End If
            End If
        Next ITS

        ' -----------------------------------
        ' Return the result of the solution
        ' -----------------------------------
Puat:
        ' Aborted is checked first, so an abort reports -2 even though EquationsOk is also False.
        If (Aborted) Then Return (-2)
        If (Not EquationsOk) Then Return (-1)
        Return (0)

    End Function
    ''' <summary>
    ''' Writes saData as a grid with one header row and one row per index from 1 to saSize. Each row
    ''' is labelled with a node or pipe name, and each cell is marked x where the entry equals 1.
    ''' </summary>
    Private Sub DumpStructuralArray(ByRef saSize As Short, ByRef saData(,) As Short, ByRef fName As String)
        On Error Resume Next

        ' Any existing file is deleted first; On Error Resume Next makes the call harmless when
        ' the file is absent.
        Kill(fName)
        Dim FNo As Short
        FNo = FreeFile()
        FileOpen(FNo, fName, OpenMode.Output)
        Dim XX As String
        Dim i As Short
        Dim j As Short

        ' The leading blank cell sits above the column of row labels.
        XX = " ,"
        For i = 1 To saSize
            ' Indices up to Nodes.Count name node pressures; later indices map to pipe number i
            ' minus Nodes.Count.
            If (i <= modGlobal.Nodes.Count) Then
                XX = XX & "Pres (" & CStr(modGlobal.Nodes.Item(i).ViewName) & "),"
            Else
                ' The final header entry, where i reaches Nodes.Count plus Pipes.Count, gets no
                ' trailing comma.
                If (i < modGlobal.Nodes.Count + modGlobal.Pipes.Count) Then
                    XX = XX & "Flow (" & CStr(modGlobal.Pipes.Item(i - modGlobal.Nodes.Count).ViewName) & "),"
                Else
                    XX = XX & "Flow (" & CStr(modGlobal.Pipes.Item(i - modGlobal.Nodes.Count).ViewName) & ")"
                End If
            End If

        Next i
        PrintLine(FNo, XX)
        For i = 1 To saSize
            ' Concatenating onto Nothing yields the label text, so each row starts fresh.
            XX = Nothing
            If (i <= modGlobal.Nodes.Count) Then
                XX = XX & modGlobal.Nodes.Item(i).ViewName & ","
            Else
                XX = XX & modGlobal.Pipes.Item(i - modGlobal.Nodes.Count).ViewName & ","
            End If

            For j = 1 To saSize
                Dim Str As String
                ' Entries other than 1 are left blank; the last column omits the comma so rows
                ' match the header.
                If (j < saSize) Then
                    Str = " ,"
                    If (saData(i, j) = 1) Then
                        Str = "x,"
                    End If
                    XX = XX & Str
                Else
                    Str = " "
                    If (saData(i, j) = 1) Then
                        Str = "x"
                    End If
                    XX = XX & Str
                End If
            Next j
            PrintLine(FNo, XX)
        Next i

        FileClose(FNo)

    End Sub

End Class
