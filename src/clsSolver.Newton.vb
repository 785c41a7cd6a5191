' Solves for the tear-pipe flows with a damped Newton–Raphson method. NewtonLoop drives each
' iteration: Fdjac builds a finite-difference Jacobian by rerunning InnerLoop with one flow nudged
' at a time. Ludcmp and Lubksb then solve J·p = −Fvec for the step, and Lnsearch shortens that
' step until Fmin's objective, half the sum of squared residuals, falls enough. Fmin and Fdjac
' communicate through the shared Fvec, GradCalc, InJacobian and tear-node collections, so Fvec
' must hold the residuals of the current x whenever Fdjac or the gradient is computed. NewtonLoop
' returns 0 when solved, −1 when not solved and −2 when aborted.
Option Strict Off
Option Explicit On

Imports Initialisation.DiamCalc

Partial Public Class clsSolver


    ''' <summary>
    ''' Backtracks along the Newton direction p from xold, writing the trial point into x and its
    ''' objective into f. It returns lsrOk on sufficient decrease or on a step too small to matter,
    ''' and lsrAborted if Active clears.
    ''' </summary>
    Private Function Lnsearch(ByRef iter As Short, ByRef N As Short, ByRef xold() As Double, ByRef fold As Double, ByRef g() As Double, ByRef p() As Double, ByRef x() As Double, ByRef f As Double, ByRef stpmax As Double, ByRef Check As Boolean, ByRef mstep() As Double, ByRef Mmax() As Double, ByRef Mmin() As Double) As LnSearchReturn
        'note that if Check is set True on return then xold overwrites x and solver assumes no further progress can be made
        On Error Resume Next 'will trap when f=1.#INF (expected during testing of problematic pressure guesses)

        TraceUpdate("Line Search")

        Dim i As Double
        Dim S As Double 'function value of the previous step
        Dim alam As Double
        Dim alam2 As Double
        Dim alamStart As Double
        Dim tmplam As Double
        Dim a As Double
        Dim b As Double
        Dim disc As Double = 0.0#
        Dim rhs1 As Double
        Dim rhs2 As Double
        Dim slope As Double
        Dim alamin As Double
        Dim j As Short
        Dim k As Short
        Dim ordp As Double
        Dim ord As Double

        Dim TearNode As Object
        Dim TearFound As Boolean


        Check = False

        'add test to ensure P vector is properly directed
        'this can occassionallly be the case if the nonlinear model overestimates an already very close solution
        slope = 0.0#
        ' slope is the directional derivative g·p of the objective; a descent direction needs it
        ' negative, so a non-negative value is only reported and the search continues.
        For i = 0 To N - 1
            slope = slope + g(i) * p(i)
        Next i
        If slope >= 0.0# Then
            If Active Then DiagnosticMessage("Line Search Failure - Roundoff Error", Enums.fntMsgType.fntWarning, 1, 1)
        End If

        'compute normalising factor for reducing line search
        ordp = 0.0#
        For i = 0 To N - 1
            ' ordp is the largest step component relative to max(|x|, 1), so alamin = 1e-4/ordp is
            ' the fraction below which no flow moves more than about 1e-4 relatively; e.g. ordp =
            ' 0.5 gives alamin = 2e-4.
            ord = System.Math.Abs(p(i) / MaxOf2(System.Math.Abs(xold(i)), 1.0#))
            If ord > ordp Then ordp = ord
        Next i
        alamin = 0.0001 / ordp

        alam = 1.0#
        'start from the damper setting
        alam = DamperLoops

        alamStart = alam

        ' Snapshot of the tear nodes before any trial, used to detect whether a trial point
        ' changes where the loops are torn.
        OldTearNodes = New Collection
        For Each TearNode In TearNodeList
            OldTearNodes.Add(TearNode)
        Next TearNode


        Do
            TearFound = False
            'start with full tear flow estimate
            'test to ensure that tear P is non-negative.
            For i = 0 To N - 1
                If TearPipes(i + 1).TearLocked = False Then
                    ' Locked tear pipes keep their x value; a True result from NextValue for any
                    ' unlocked pipe marks the step as constrained.
                    If NextValue(xold(i), alam * p(i), mstep(i), Mmax(i), Mmin(i), x(i)) = True Then TearFound = True
                End If
            Next i

            If TearFound = True Then
                TraceUpdate("Tear Flow Constrained")
                'need to ensure the fmin calculation returns the best value of x
                'if this is not done, alam can get very small when a tear pipe wants to go negative
                'damper is set at minimum value that halts this effect.

                For i = 0 To N - 1
                    If TearPipes(i + 1).TearLocked = False Then
                        ' Back-computes the fraction of p each constrained pipe actually took; the
                        ' smallest becomes alam so every flow moves by the same fraction and the
                        ' search stays on one line.
                        tmplam = (x(i) - xold(i)) / p(i)
                        If tmplam < alam Then alam = tmplam
                    End If
                Next i

                For i = 0 To N - 1
                    ' Recomputes x for all unlocked pipes with the reduced alam so the trial point
                    ' is consistent before evaluation.
                    If TearPipes(i + 1).TearLocked = False Then NextValue(xold(i), alam * p(i), mstep(i), Mmax(i), Mmin(i), x(i))
                Next i

            End If


            ' Fmin reruns the network model, refreshes Fvec and NewTearNodes, and resets
            ' mHasRecycle before its model run.
            f = Fmin(iter, x)

            If Not Active Then
                Return LnSearchReturn.lsrAborted
            End If

            Dim TearNodesRevised As Boolean = False

            If Not mHasRecycle Then
                'Compare the new tear nodes with the old tear nodes.  An old tear node that
                'no longer appears in the new tear nodes indicates a tear location revision.
                'If a node is listed more than once, only one occurrence is removed per match.
                For k = 1 To NewTearNodes.Count
                    For j = 1 To OldTearNodes.Count
                        ' Identity matching removes one old entry per new entry, so whatever is
                        ' left in OldTearNodes was torn before but not now.
                        If OldTearNodes.Item(j) Is NewTearNodes.Item(k) Then
                            OldTearNodes.Remove(j)
                            Exit For
                        End If
                    Next j
                Next k

                If OldTearNodes.Count > 0 Then
                    TearNodesRevised = True
                    TraceUpdate("Tear Location Revision")
                End If
            End If

            ' The current tear nodes become the baseline for the next trial in this search.
            OldTearNodes = New Collection
            For Each TearNode In NewTearNodes
                OldTearNodes.Add(TearNode)
            Next TearNode

            ' Step is now too small to change the flows meaningfully: x is restored to xold and
            ' Check tells NewtonLoop to test for a local minimum.
            If alam < alamin Then
                'Convergence on x (flow)
                For i = 0 To N - 1
                    x(i) = xold(i)
                Next i
                Check = True
                Return LnSearchReturn.lsrOk
            ElseIf f <= fold + 0.0001 * alam * slope Then
                'Convergence on Function value
                Return LnSearchReturn.lsrOk
            Else

                ' First backtrack uses a quadratic model of the objective along p from fold, slope
                ' and the trial f; e.g. fold = 10, slope = −20, f = 15 gives tmplam = 20/(2·25) =
                ' 0.4.
                If alam = alamStart Then
                    tmplam = (-slope / (2.0# * (f - fold - slope)))
                Else
                    rhs1 = f - fold - alam * slope
                    rhs2 = S - fold - alam2 * slope
                    ' Later backtracks fit a cubic through the last two trials (alam, f) and
                    ' (alam2, S), and a and b are its cubic and quadratic coefficients.
                    a = (rhs1 / (alam * alam) - rhs2 / (alam2 * alam2)) / (alam - alam2)
                    b = (-alam2 * rhs1 / (alam * alam) + alam * rhs2 / (alam2 * alam2)) / (alam - alam2)
                    If a = 0.0# Then
                        tmplam = (-slope / (2.0# * b))
                    Else
                        ' tmplam is the cubic's minimiser; a negative discriminant means no real
                        ' minimiser, so the step is simply halved.
                        disc = b * b - 3.0# * a * slope
                        If disc < 0.0# Then
                            tmplam = 0.5 * alam
                        ElseIf b <= 0.0# Then
                            tmplam = (-b + System.Math.Sqrt(disc)) / (3.0# * a)
                        Else
                            tmplam = (-slope / (b + System.Math.Sqrt(disc)))
                        End If
                    End If
                    ' Caps each cubic backtrack at half the current step so the search keeps
                    ' shrinking.
                    If tmplam > 0.5 * alam Then tmplam = 0.5 * alam
                End If
            End If

            alam2 = alam
            S = f
            ' Keeps the new step at least a tenth of the old one so one poor model fit cannot
            ' collapse alam at once.
            alam = MaxOf2(tmplam, 0.1 * alam)

        Loop

        TraceUpdate("Line Search Failure")


        Return LnSearchReturn.lsrFailed


    End Function

    ''' <summary>
    ''' Fills df column by column with forward differences of the residuals: df(i, j) ≈
    ''' ∂Fvec(i)/∂x(j). Fvec must already hold the residuals at x, and x is returned unchanged.
    ''' </summary>
    Private Sub Fdjac(ByRef iter As Short, ByRef N As Short, ByRef x() As Double,
     ByRef Fvec() As Double, ByRef np As Short, ByRef df(,) As Double)
        On Error Resume Next
        GradCalc = True
        Dim Fvec0 As Double
        Dim i As Integer, j As Integer
        Dim eps As Double
        Dim sumf0 As Double

        Dim Temp As Double
        Dim TempX() As Double
        ReDim TempX(N - 1)

        DiagnosticMessage("Jacobian", Enums.fntMsgType.fntMessage, 0, 1)

        InJacobian = True

        Dim maxjacstep As Double
        Dim JacDamper As Double
        Dim JacError As Boolean
        Dim JacCalcCount As Short

        ' GradCalc and InJacobian stay set for the whole sweep so shared code can tell these are
        ' perturbation runs.
        For j = 0 To N - 1

            If TearPipes(j + 1).TearLocked = False Then

                Fvec0 = 0

                For i = 0 To NN - 1
                    Fvec0 = Fvec0 + Fvec(i) ^ 2
                Next i

                Fvec0 = 0.5 * Fvec0

                JacDamper = 1 'no initial Jacobian damper

                Temp = x(j)
                JacError = False
                JacCalcCount = 0

                ' The perturbation is 1e-4 relative to the flow, or 1e-4 absolute at zero flow;
                ' e.g. x = 500 gives eps = 0.05.
                If x(j) = 0 Then
                    eps = JacDamper * 0.0001
                Else
                    eps = JacDamper * 0.0001 * x(j)
                End If

                'Check and overide max jac step function, will return -32767 if not used
                maxjacstep = MaxJacobianStep()
                ' −32767 marks that no limit is configured; otherwise an eps larger in magnitude
                ' than the limit is replaced by the limit, e.g. 0.05 becomes 0.01 with a limit of
                ' 0.01.
                If Not maxjacstep = -32767.0# And Math.Abs(maxjacstep) > 0.00001 Then
                    'don't go beyond the max jac step variable if set
                    If Math.Abs(eps) > maxjacstep Then
                        eps = maxjacstep
                    End If
                End If

                x(j) = Temp + eps

                NastyJacobian = False

                'make initial jacobian calc
                InnerLoop(iter, x, TempX) 'inner loop calcs return Fvec but don't update presdrops

                If Not Active Then
                    GradCalc = False
                    InJacobian = False
                    Exit Sub
                End If

                ' When InnerLoop sets NastyJacobian for the forward nudge, the difference is
                ' retaken in the opposite direction.
                If NastyJacobian Then
                    eps = -eps
                    x(j) = Temp + eps
                    InnerLoop(iter, x, TempX)
                End If

                sumf0 = 0

                For i = 0 To NN - 1
                    sumf0 = sumf0 + TempX(i) ^ 2
                Next i

                sumf0 = 0.5 * sumf0

                ' The flow is restored before the column is formed so each column perturbs only
                ' one variable from the base point.
                x(j) = Temp

                For i = 0 To N - 1
                    ' Dividing by the signed eps makes forward and backward differences give the
                    ' same derivative estimate.
                    df(i, j) = (TempX(i) - Fvec(i)) / eps
                Next i

            Else

                'this value not use for anything .. set the same for all pipes
                For i = 0 To N - 1
                    ' Locked pipes get a tiny constant column instead of a derivative, so their
                    ' step comes from that placeholder.
                    df(i, j) = 1.0E-15
                Next i


            End If

            Dim sMsg As String = "Outer Iter = " & String.Format("{0:0}", iter)

            For i = 0 To N - 1

                sMsg = sMsg & String.Format("{0:0.0000e+000}", df(i, j))

            Next i

            sMsg = sMsg & ": "
            sMsg = sMsg & String.Format("{0:0.0000e+000}", sumf0)

            DiagnosticMessage(sMsg, Enums.fntMsgType.fntMessage, 0, 1)

        Next j

        InJacobian = False
        GradCalc = False

    End Sub


    ''' <summary>
    ''' Runs the network model at x, stores its residuals in the shared Fvec and returns 0.5·Σ Fvec²
    ''' over NN residuals, the objective Lnsearch minimises.
    ''' </summary>
    Private Function Fmin(ByRef iter As Short, ByRef x() As Double) As Double
        On Error Resume Next 'trap inf error

        Dim K As Integer
        Dim sum As Double

        'must set to false here ... true if switching required
        mHasRecycle = False

        Dim cUnit As IUnitOp
        Dim SolveTee As clsTee 'current tee in calc sequence
        Dim SolveSep As clsHSep
        Dim p As clsPipe
        Dim Msg As String

        Dim Obj As Object
        Dim Caption As String

        ' Passes iteration 0 and fills the shared Fvec, which NewtonLoop later reads for the
        ' gradient and convergence tests.
        InnerLoop(0, x, Fvec)

        ' Nothing converts to 0 for a Double, but callers check Active right after and discard the
        ' result.
        If Not Active Then Return Nothing

        ' Copies the tear node list left by this model run so Lnsearch can compare tear locations
        ' between trials.
        NewTearNodes = New Collection
        For Each Obj In TearNodeList
            NewTearNodes.Add(Obj)
        Next Obj

        sum = 0

        For K = 0 To NN - 1
            sum = sum + Fvec(K) ^ 2
        Next K

        Fmin = 0.5 * sum

        ' Progress output is skipped while GradCalc is set so perturbation runs do not flood the
        ' log.
        If Not GradCalc Then

            Msg = "Outer Iter = " & String.Format("{0:0}", iter)
            DiagnosticMessage(Msg, Enums.fntMsgType.fntMessage, EchoLoops, 1)

            K = 0
            For Each p In TearPipes
                If Preferences.Units = 0 Then
                    Msg = Pad(p.ViewName) & " : Current Flow = " & String.Format("{0:0.000}", x(K)) & " kgmole/hr"
                Else
                    ' Flows are held in kgmole/hr; multiplying by 2.2046 shows them in lbmole/hr.
                    Msg = Pad(p.ViewName) & " : Current Flow = " & String.Format("{0:0.000}", (x(K) * 2.2046)) & " lbmole/hr"
                End If
                DiagnosticMessage(Msg, Enums.fntMsgType.fntMessage, EchoLoops, 1)
                K = K + 1
            Next p

            Msg = "Object Function = " & String.Format("{0:0.000e+000}", Fmin)

            DiagnosticMessage(Msg, Enums.fntMsgType.fntMessage, EchoLoops, 1)

            For Each cUnit In CalcSeq

                If cUnit.ItemType = ObjectTypeConstants.objTee Then
                    SolveTee = cUnit
                    If SolveTee.istee Then

                        Msg = Pad(cUnit.ViewName) & " : Error = " & String.Format("{0:0.0000e+000}", SolveTee.Error_Renamed)

                        ' A star flags a tee whose pressure error exceeds 0.01·PresTolLoops, the
                        ' same tolerance NewtonLoop uses for convergence.
                        If Math.Abs(SolveTee.Error_Renamed) > 0.01 * PresTolLoops Then Msg = Msg + "*"

                        DiagnosticMessage(Msg, Enums.fntMsgType.fntMessage, EchoLoops, 1)

                    End If
                ElseIf cUnit.ItemType = ObjectTypeConstants.objHsep Then
                    SolveSep = cUnit
                    If SolveSep.IsTear Then

                        Msg = Pad(cUnit.ViewName) & " : Error = " & String.Format("{0:0.0000e+000}", SolveSep.Error_Renamed)

                        If Math.Abs(SolveSep.Error_Renamed) > 0.01 * PresTolLoops Then Msg = Msg + "*"

                        DiagnosticMessage(Msg, Enums.fntMsgType.fntMessage, EchoLoops, 1)

                    End If
                End If

            Next cUnit

            Caption = String.Format("{0:0}", iter) & " : Obj Func = " & String.Format("{0:0.000e+000}", Fmin)
            StatusUpdate(2, Caption)

        End If

    End Function

    ''' <summary>
    ''' Iterates Newton steps from StartIter to IterationsLoops. It expects Fvec and f to already
    ''' describe the starting x, and each line search keeps both current.
    ''' </summary>
    Private Function NewtonLoop(ByRef x() As Double, ByRef f As Double, ByRef N As Short,
     ByRef StepMax As Double, ByRef StartIter As Short, ByRef mstep() As Double, ByRef Mmax() As Double, ByRef Mmin() As Double) As Short

        On Error Resume Next

        Dim check As Boolean = False
        Dim Aborted As Boolean = False

        Dim i As Integer
        Dim df(,) As Double
        Dim k As Short
        Dim ii() As Short
        Dim d As Double
        Dim sum As Double
        Dim fold As Double
        Dim stpmax As Double
        Dim TestOnFTol As Double

        Dim g() As Double
        Dim p() As Double

        Dim l As Integer

        Dim tol As Double

        Dim np As Short = N

        Dim Solved As Boolean = False

        ReDim df(np - 1, np - 1)
        ReDim g(np - 1)
        ReDim ii(np - 1)
        ReDim p(np - 1)
        Dim xold(np - 1) As Double

        Dim alamin As Double
        Dim BigTest As Double

        ' With PresTolLoops = 1 the per-iteration residual tolerance is 0.01, the initial-estimate
        ' test uses 1e-4 and the local-minimum gradient test uses 1e-6.
        tol = 0.01 * PresTolLoops
        alamin = 0.1
        BigTest = 0.0001 * tol

        TestOnFTol = 0.0#

        For i = 0 To N - 1
            If System.Math.Abs(Fvec(i)) > TestOnFTol Then TestOnFTol = System.Math.Abs(Fvec(i))
        Next i

        'TOL added to check for solution.  This is critical since small errors in
        'Press node in the process sequence can result in very large errors
        'downstream nodes because of the non-linear relationship of P2=P1*k*Flow^2

        If TestOnFTol < 0.01 * tol Then
            'before we go any further, we must find out if the model is actually solved.
            DiagnosticMessage("Solved On Pressure With Initial Estimate", Enums.fntMsgType.fntMessage, 1, 1)
            Solved = True
        Else

            'changed as per numrec books
            sum = 0.0#
            For i = 0 To N - 1
                sum = sum + x(i) ^ 2
            Next i
            ' Maximum step length scales with the size of x, but never below N.
            stpmax = StepMax * MaxOf2(System.Math.Sqrt(sum), N)

            For k = StartIter To IterationsLoops

                PresIter = k

                ' Jacobian is rebuilt every iteration at the current x using the Fvec left by the
                ' previous line search.
                Fdjac(k, N, x, Fvec, np, df)

                If Not Active Then
                    Aborted = True
                    Exit For
                End If

                ' g = Jᵀ·Fvec is the gradient of 0.5·Σ Fvec², used by Lnsearch for the slope and
                ' here for the minimum test.
                For i = 0 To N - 1
                    sum = 0
                    For l = 0 To N - 1
                        sum = sum + df(l, i) * Fvec(l)
                    Next l
                    g(i) = sum
                Next i

                For i = 0 To N - 1
                    xold(i) = x(i)
                Next i

                fold = f

                ' Right-hand side −Fvec; after Lubksb, p holds the full Newton step solving J·p =
                ' −Fvec.
                For i = 0 To N - 1
                    p(i) = -Fvec(i)
                Next i

                'df parameter is destroyed but temp calc is returned.
                If Not Ludcmp(df, N, np, ii, d) Then
                    ' A failed decomposition ends the iterations unsolved.
                    Exit For
                End If

                Lubksb(df, N, np, ii, p)

                ' Lnsearch updates x, f and Fvec in place and sets check when it had to fall back
                ' to xold.
                Select Case Lnsearch(k, N, xold, fold, g, p, x, f, stpmax, check, mstep, Mmax, Mmin)
                    Case LnSearchReturn.lsrAborted
                        Aborted = True
                        Exit For

                    Case LnSearchReturn.lsrFailed
                        Exit For

                    Case Else
                        ' First test: largest absolute residual below tol means pressures balance.
                        TestOnFTol = 0.0#
                        For i = 0 To N - 1
                            If System.Math.Abs(Fvec(i)) > TestOnFTol Then TestOnFTol = System.Math.Abs(Fvec(i))
                        Next i
                        If TestOnFTol < tol Then
                            TraceUpdate("Solved On Pressure")
                            Solved = True
                            Exit For
                        End If
                        ' After a fallback, the scaled gradient tells a true solution apart from a
                        ' stuck local minimum, and either way iteration stops.
                        If check Then
                            'check if at minimum
                            TestOnFTol = 0.0#
                            ' The gradient is scaled by max(|x|, 1) and divided by max(f, N/2), so
                            ' neither tiny flows nor a tiny objective inflate the test.
                            d = MaxOf2(f, 0.5 * N)
                            For i = 0 To N - 1
                                sum = System.Math.Abs(g(i)) * MaxOf2(System.Math.Abs(x(i)), 1.0#) / d
                                If sum > TestOnFTol Then TestOnFTol = sum
                            Next i
                            If TestOnFTol < BigTest Then
                                Solved = True
                                TraceUpdate("Solved At Minimum")
                            Else
                                TraceUpdate("Failed Due To Local Minimum")
                            End If
                            Exit For
                        End If
                        ' Last test: the largest relative flow change in the step below
                        ' 0.01·MassTol counts as converged even if residuals are still above tol.
                        TestOnFTol = 0.0#
                        For i = 0 To N - 1
                            sum = System.Math.Abs(x(i) - xold(i)) / MaxOf2(System.Math.Abs(x(i)), 1.0#)
                            If sum > TestOnFTol Then TestOnFTol = sum
                        Next i
                        If TestOnFTol < 0.01 * MassTol Then

                            DiagnosticMessage("Solved On Flow - Pressure Tolerance May Be Too Loose.", Enums.fntMsgType.fntMessage, 1, 1)

                            Solved = True
                            Exit For
                        End If
                End Select

            Next k

        End If

        ' Abort takes precedence, then solved versus unsolved: −2, −1 or 0.
        If Aborted Then
            Return -2
        Else
            If Not Solved Then
                Return -1
            Else
                Return 0
            End If
        End If


    End Function


End Class
