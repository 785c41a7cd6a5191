' Drives the solution of flow loops by treating the molar flows of the tear pipes as unknowns.
' MinLoop seeds the unknowns from the tear pipes and hands them to MINIMIZ2. UserFuncMin turns
' InnerLoop residuals into a sum-of-squares objective, and NUMGRAD1 differentiates that objective
' numerically. NewLoopBalance writes trial flows into the tear pipes, propagates balances and,
' when a full balance fails, returns a penalty or builds PresSeq. The GradCalc flag shared by
' NUMGRAD1 and UserFuncMin silences logging during perturbed evaluations, and the Active flag is
' checked after each evaluation so a cancelled run stops early.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class clsSolver

    ''' <summary>
    ''' Estimates each gradient component by backward differences (F(x) - F(x - H)) / H with H
    ''' shrinking by 1.4 per level, then applies Richardson/Neville extrapolation in the table D.
    ''' The entry whose error estimate is smallest is kept in GX. X is perturbed in place and
    ''' restored from X1 before returning, and Fx receives the objective at the unperturbed point.
    ''' </summary>
    Public Sub NUMGRAD1(ByRef N As Short, ByRef X() As Double, ByRef Fx As Double, ByRef GX() As Double)

        ' Compute central difference approximations
        ' to the partial derivatives of the Nodal
        ' functions. Uses Neville"s algorithm to
        ' extrapolate the approximations.
        ' S - STEP SIZE TO BE USED IN COMPUTING THE
        ' APPROXIMATIONS (MUST BE CONSTANT).

        On Error Resume Next
        ' Row I2 holds the I2-th extrapolation of the column I1 difference; only the 10x10 corner
        ' is used because there are at most nine step reductions.
        Static D(9, 9) As Double
        Static X1(N - 1) As Double
        Dim H, F1, F2, DS, Est, Est1, Est2, Err1, StepS, stepSs As Double
        '
        'get step sizes
        StepS = 1.4
        ' Ratio between successive extrapolation orders; 1.4 squared gives 1.96, so the first
        ' extrapolation divides by 0.96.
        stepSs = StepS * StepS
        '
        For I1 = 0 To N - 1
            ' X1 keeps the base point so every component starts from unperturbed values.
            X1(I1) = X(I1)
        Next I1
        ' The base evaluation runs with GradCalc False, so UserFuncMin logs it; all later
        ' evaluations in this routine are silent.
        GradCalc = False
        UserFuncMin(X1, Fx)
        ' A cancelled run leaves GX unchanged and exits; X has not been perturbed at this point.
        If Active = False Then Exit Sub
        '
        GradCalc = True
        ' Each variable is perturbed on its own, giving N base evaluations plus up to ten shifted
        ' evaluations per variable.
        For IX = 0 To N - 1

            For I1 = 0 To N - 1
                ' Undoes the perturbation left over from the previous component.
                X(I1) = X1(I1)
            Next I1
            '

            For I1 = 0 To 9
                For I2 = 0 To 9
                    ' Clearing stops values from the previous component leaking into comparisons
                    ' when the extrapolation stops early.
                    D(I1, I2) = 0.0#
                Next I2
            Next I1
            'first value for x(ix)
            H = 1.0#
            '
            X(IX) = X1(IX)
            ' F1 is re-evaluated at the base point instead of reusing Fx, so each component's
            ' differences start from a fresh evaluation.
            UserFuncMin(X, F1)
            If Active = False Then Exit Sub
            'second value for x(ix)
            X(IX) = X1(IX) - H
            ' First difference uses H = 1.0, i.e. (F(x) - F(x - 1)) / 1.
            UserFuncMin(X, F2)
            If Active = False Then Exit Sub
            '
            D(0, 0) = (F1 - F2) / H
            ' Starting the best error very high makes the first extrapolated value always accepted
            ' into GX.
            Err1 = 1.0E+30
            For I1 = 1 To 9
                ' Step sequence is 1, 0.714, 0.510 and so on; after nine divisions H is about
                ' 1/20.66, roughly 0.048.
                H = H / StepS
                X(IX) = X1(IX) - H
                ' Only F2 moves with H; F1 stays the base value from above.
                UserFuncMin(X, F2)
                '
                If Active = False Then Exit Sub
                '
                D(0, I1) = (F1 - F2) / H
                ' DS runs through 1.96, 1.96^2, and so on, matching an error that shrinks with the
                ' square of the step.
                DS = stepSs
                For I2 = 1 To I1
                    ' Neville step that combines the finer-step entry with the coarser one; for I2
                    ' = 1 this is (1.96*Dfine - Dcoarse) / 0.96.
                    D(I2, I1) = ((D(I2 - 1, I1) * DS) - D(I2 - 1, I1 - 1)) / (DS - 1.0#)
                    DS = stepSs * DS
                    ' The error estimate is the larger gap between the new entry and its two
                    ' parents.
                    Est1 = Math.Abs(D(I2, I1) - D(I2 - 1, I1))
                    Est2 = Math.Abs(D(I2, I1) - D(I2 - 1, I1 - 1))
                    Est = Est1
                    If Est2 > Est Then Est = Est2
                    ' Using <= lets a later equally good estimate replace an earlier one.
                    If Est <= Err1 Then
                        Err1 = Est
                        GX(IX) = D(I2, I1)
                    End If
                Next I2
                ' Stops refining once the diagonal starts to diverge, i.e. when the latest change
                ' is at least twice the best error so far.
                If Math.Abs(D(I1, I1) - D(I1 - 1, I1 - 1)) >= 2.0# * Err1 Then Exit For

            Next I1
        Next IX
        '
        For I1 = 0 To N - 1
            ' Leaves X at the base point for the caller.
            X(I1) = X1(I1)
        Next I1
        '
        'reset arrays after last call
        '
        Array.Clear(D, 0, D.Length)
        ' X1 is cleared after use, so the next call must refill it from X, as the loop above does.
        Array.Clear(X1, 0, X1.Length)
        ' Restores logging for the next ordinary objective evaluation.
        GradCalc = False

    End Sub
    ''' <summary>
    ''' Runs the inner loop at point p and returns in Y the sum of squared residuals, one residual
    ''' per tear pipe. For example, residuals 0.3 and -0.4 give Y = 0.25.
    ''' </summary>
    Public Sub UserFuncMin(ByRef p() As Double, ByRef Y As Double)
        'evaluates the minimum value to be used for the solver

        On Error Resume Next
        ' The residual count equals the number of tear pipes, so p must have at least that many
        ' entries.
        Dim EquationStartIndex As Integer
        Dim s As String
        '
        EquationStartIndex = TearPipes.Count
        '
        Static E(EquationStartIndex - 1) As Double

        ' InnerLoop is expected to fill E with one residual per tear pipe for the trial flows in
        ' p.
        InnerLoop(PresIter, p, E)

        Y = 0.0#
        For I = 0 To EquationStartIndex - 1
            Y = Y + E(I) ^ 2
        Next I
        ' Only non-gradient evaluations are logged, so perturbed points from NUMGRAD1 stay out of
        ' the trace.
        If GradCalc = False Then
            ' The log line holds the iteration, each trial flow, the objective and then each
            ' residual, with colons between the groups.
            s = "Outer Iter = " & VB.Format(PresIter, "0") & " :"
            For I = 0 To EquationStartIndex - 1
                s = s & VB.Format(p(I), "0.0000e+000")
            Next I
            s = s & ": "
            s = s & VB.Format(Y, "0.0000e+000")
            s = s & ": "
            For I = 0 To EquationStartIndex - 1
                s = s & VB.Format(E(I), "0.0000e+000")
            Next I
            ' Sx receives a short summary of the iteration number and objective.
            Sx = VB.Format(PresIter, "0") & " :" & " : " & "Obj Func = " & VB.Format(Y, "0.0000e+000")
            ' EchoLoops is passed as the Solv argument, so the line always goes to the trace but
            ' reaches the message list only when EchoLoops is 1.
            DiagnosticMessage(s, Enums.fntMsgType.fntMessage, EchoLoops, 1)
        End If
        '
    End Sub
    ''' <summary>
    ''' Seeds the minimiser with the current test flow of each tear pipe and returns MINIMIZ2's
    ''' result.
    ''' </summary>
    Private Function MinLoop(ByRef Flag As Short, ByRef x() As Double, ByRef f As Double, ByRef N As Short, ByRef StepMax As Double, ByRef StartIter As Short, ByRef mstep() As Double, ByRef Mmax() As Double, ByRef Mmin() As Double) As Short

        'variables are globals
        'implements full loop algorithm

        On Error Resume Next
        Dim RetVal As Short
        Dim istep As Double
        Dim i1 As Short
        Dim P() As Double
        '
        ReDim P(0 To N - 1)
        '
        For i1 = 0 To N - 1
            ' TearPipes is 1-based, hence i1 + 1 for the 0-based array.
            With TearPipes(i1 + 1).SegRes
                P(i1) = CDbl(.TestFlow(0))
            End With
        Next i1
        ' Iteration counting restarts at 1 for each call, and that number appears in UserFuncMin's
        ' log lines.
        PresIter = 1
        RetVal = MINIMIZ2(Flag, N, istep, P)

        Return RetVal

    End Function
    ''' <summary>
    ''' Converged means every active tee has an absolute pressure error below one percent of
    ''' PresTolLoops; with no active tees the result is True.
    ''' </summary>
    Private Function IsLoopConverged() As Boolean

        Dim tp As clsTee
        Dim tpm As IUnitOp
        Dim lok As Boolean
        Dim lim As Double

        On Error Resume Next
        ' For example, PresTolLoops = 0.5 gives a limit of 0.005.
        lim = 0.01 * PresTolLoops
        lok = True
        '
        For Each tpm In CalcSeq
            If tpm.ItemType = ObjectTypeConstants.objTee Then
                tp = tpm
                If tp.istee Then
                    If Math.Abs(tp.Error_Renamed) >= lim Then
                        lok = False
                        ' The first failing tee decides the result, so the rest are not checked.
                        Exit For
                    End If
                End If
            End If
        Next tpm

        Return lok

    End Function
    ''' <summary>
    ''' Sends Txt to the trace when Trac is 1 and to the message list under "Solver" when Solv is 1;
    ''' both default to 1.
    ''' </summary>
    Public Sub DiagnosticMessage(ByRef Txt As String, ByRef MsgType As Enums.fntMsgType, Optional ByRef Solv As Short = 1, Optional ByRef Trac As Short = 1)
        On Error Resume Next
        If Trac = 1 Then
            TraceUpdate(Txt)
        End If

        If Solv = 1 Then
            MessageUpdate(CShort(MsgType), "Solver", Txt)
        End If
    End Sub

    ''' <summary>
    ''' Lists each active tee's pressure error as a percentage, e.g. an error of 0.0025 is printed
    ''' as 2.5000e-001 %.
    ''' </summary>
    Private Sub LoopErrors()

        Dim tp As clsTee
        Dim tpm As IUnitOp
        Dim S As String

        On Error Resume Next
        'warning list with progress errors
        For Each tpm In CalcSeq
            If tpm.ItemType = ObjectTypeConstants.objTee Then
                tp = tpm
                If tp.istee Then
                    S = "Pressure Error For '" & tpm.ViewName & "' = " & VB.Format(100 * Math.Abs(tpm.Error_Renamed), "0.0000e+000") & " %"
                    DiagnosticMessage(S, Enums.fntMsgType.fntMessage)
                End If
            End If
        Next tpm

    End Sub
    ''' <summary>
    ''' Runs one evaluation through Fmin and returns 0 if the loops then meet the convergence test,
    ''' else -1.
    ''' </summary>
    Private Function OneStep(ByRef x() As Double) As Short

        Dim Compile As Short
        Dim RetVal As Short

        On Error Resume Next
        'do one step
        Compile = 1 '
        Fmin(Compile, x)
        If IsLoopConverged() Then
            RetVal = 0
        Else
            RetVal = -1
        End If
        Return RetVal

    End Function
    ''' <summary>
    ''' Marks every pipe's estimate as unknown and then copies the current molar flow into the
    ''' estimate of each tear pipe only.
    ''' </summary>
    Private Sub UpdateTearEstimates()

        Dim pip As clsPipe
        Dim PipePhase As Short
        Dim piM As IUnitOp

        On Error Resume Next
        'update tear outflow estimates
        '
        For Each piM In CalcSeq
            With piM
                If .ItemType = ObjectTypeConstants.ObjPipe Then
                    pip = piM
                    ' -32767 is the sentinel this code uses for a flow that has no value yet.
                    pip.SegRes.Estimate = -32767.0#
                    If pip.IsTear = True Then
                        pip.SegRes.CannotTear = False
                        pip.SegRes.Estimate = pip.SegRes.MolarFlow
                    End If
                End If
            End With
        Next piM
        '
    End Sub

    ''' <summary>
    ''' Applies trial tear flows and tries to balance every item. If all items balance, the return
    ''' value keeps its default of 0. Returns -2 on cancellation and -1 with a Penalty when a tip
    ''' takes inflow, a recycle is found, the partial analysis fails or the balance stays
    ''' incomplete. On success through the inner loop it rebuilds PresSeq.
    ''' </summary>
    Public Function NewLoopBalance(ByRef x() As Double, ByRef Penalty As Double) As Short

        'returns 0 if no progress has been made
        '(in which case a jacobian is used)
        '
        'returns -1 if a balance is in progress
        '            and a penalty has been returned

        Dim i As Short
        Dim pip As clsPipe
        Dim v As Short
        Dim p As IUnitOp
        Dim p2 As IUnitOp
        Dim N As Short
        Dim F As Double
        Dim RecycleConnection As Short
        '
        Dim tt As Short
        Dim NoOfBalanceConnectionsInSubset As Short
        Dim NoOfBalanceFlowsInSubset As Short
        Dim SingleFlowCandidate As Boolean
        Dim f0 As Double
        Dim PresOperationFound As Boolean
        Dim PresOperationCounter As Integer
        Dim bErr As Double
        Dim SingleBFlowConnectionNo As Short
        Dim SingleBFlowFlowDir As Short

        Dim Lst As Microsoft.VisualBasic.Collection
        Dim LstErr As Microsoft.VisualBasic.Collection
        '
        Dim j As Short
        On Error Resume Next
        BalanceError = 0.0#
        ' Despite the name, this holds the count of all items in CalcSeq and is compared with the
        ' balanced-list size below.
        Dim cnPipes As Short = CalcSeq.Count
        '
        'initialise
        For Each p In CalcSeq
            p.BalanceLoopDone = 0
        Next p
        '
        'reset pipe flow estimates
        For Each p In CalcSeq
            If p.ItemType = ObjectTypeConstants.ObjPipe Then
                pip = p
                ' Clearing molar flows to the sentinel lets the balance passes tell computed flows
                ' from stale ones.
                pip.SegRes.MolarFlow = -32767.0#
            End If
        Next p
        '
        'update values of tear pipes (from Fmin )
        '
        If TearPipes.Count > 0 Then
            ' N is the upper bound of x, so x must hold one entry per tear pipe in TearPipes
            ' order.
            N = UBound(x, 1)
        Else
            N = 0
        End If
        For v = 0 To N
            With TearPipes(v + 1).SegRes
                ' A zero trial flow is written as 0.00001 at both ends rather than as exactly
                ' zero.
                If x(v) = 0.0# Then
                    .TestFlow(0) = 0.00001
                    .TestFlow(1) = 0.00001
                Else
                    .TestFlow(0) = x(v)
                    .TestFlow(1) = x(v)
                End If
            End With
        Next v
        '
        'build list of all valid elements
        Lst = New Microsoft.VisualBasic.Collection

        ' Passes are repeated until one pass balances no new item; i counts all items balanced so
        ' far, and tt is the count at the start of the pass.
        i = 0
        Do
            tt = i
            For Each p In CalcSeq
                If p.BalanceLoop(0) Then
                    i = i + 1
                    Lst.Add(p, p.Key, , )
                End If
                '
                If Active = False Then
                    NewLoopBalance = -2
                    Lst = Nothing
                    Exit Function
                End If
            Next p
        Loop Until i = tt
        '
        If i <> CalcSeq.Count Then
            ' A shortfall means some items could not be balanced from the tear flows alone, so the
            ' inner-loop route below is used.
            GoTo L2
        End If
        '
        'all items can calculate
        Lst = Nothing
        Exit Function
L2:
        'unable to calculate all from outer loop
        'use inner loop
        'set all balance lines to blank
        For Each p In CalcSeq
            If p.ItemType = ObjectTypeConstants.ObjPipe Then
                pip = p
                If pip.IsTear = False Then
                    ' Non-tear pipe test flows are blanked so that only flows from this pass or
                    ' the linear solve are used.
                    pip.SegRes.TestFlow(0) = -32767.0#
                    pip.SegRes.TestFlow(1) = -32767.0#
                End If
            End If
        Next p
        '
        For Each p In Lst
            If p.ItemType = ObjectTypeConstants.ObjPipe Then
                pip = p
                ' Pipes already balanced seed their test flows from the computed molar flow.
                pip.SegRes.TestFlow(0) = pip.SegRes.MolarFlow
                pip.SegRes.TestFlow(1) = pip.SegRes.MolarFlow
            End If
        Next p
        '
        'call inner loop

        If PartialAnalyser(CalcSeq) = False Then
            DiagnosticMessage("Partial Analyser Failure", Enums.fntMsgType.fntError, 1, 1)
            ' A large fixed penalty pushes the minimiser away from trial flows that give an
            ' unsolvable structure.
            Penalty = 1000000.0#
            NewLoopBalance = -1
            Lst = Nothing
            Exit Function
        End If
        '
        'add missing balance lines to list
        PresOperationFound = False
        PresOperationCounter = 0
        '
        '---------------------------------------
        Do 'repeat until jacobian present
            '------------------------------
            i = 0
            Do
                tt = i
                For Each p In CalcSeq
                    If p.BalanceLoop(1) Then
                        Lst.Add(p, p.Key, , )
                        i = i + 1
                    End If
                    '
                    If Active = False Then
                        NewLoopBalance = -2
                        Lst = Nothing
                        Exit Function
                    End If
                Next p
            Loop Until i = tt
            '
            LstErr = New Microsoft.VisualBasic.Collection
            ' LstErr collects, by ViewName, each item still missing from the balanced list so it
            ' can be reported.
            If CalcSeq.Count <> Lst.Count Then
                For Each p In CalcSeq
                    f0 = 0
                    For Each p2 In Lst
                        If p.ViewName.Equals(p2.ViewName) Then

                            f0 = 1
                            Exit For
                        End If
                    Next p2
                    If f0 = 0 Then LstErr.Add(p, , , )
                Next p
            End If

            ' While the balance is incomplete and fewer than three attempts have been counted, the
            ' code looks for a tip with the wrong flow direction or for a recycle at a three-way
            ' item.
            If ((cnPipes <> Lst.Count) And (PresOperationCounter < 3)) Then
                PresOperationCounter += 1
                For Each p In Lst
                    Cooperate()
                    If (p.ItemType = ObjectTypeConstants.objTip) Then
                        pip = p.ConObject(0)
                        ' p(0) is used as a 0/1 direction flag for the tip's connection and picks
                        ' which end's test flow is read.
                        bErr = pip.SegRes.TestFlow(p(0))
                        If (Not (bErr = -32767.0#)) Then
                            ' With flag 1 a negative flow, or with flag 0 a positive flow, is
                            ' treated as inflow at the tip; the penalty is the size of that flow.
                            If (((bErr < 0.0#) And (p(0) = 1))) Then
                                NewLoopBalance = -1
                                Penalty = Math.Abs(bErr)
                                NastyJacobian = True
                                DiagnosticMessage("Inflow For Tip '" + p.ViewName + "'", Enums.fntMsgType.fntMessage)
                                Lst = Nothing
                                Exit Function
                            ElseIf ((bErr > 0.0#) And (p(0) = 0)) Then
                                NewLoopBalance = -1
                                Penalty = Math.Abs(bErr)
                                NastyJacobian = True
                                DiagnosticMessage("Inflow For Tip '" + p.ViewName + "'", Enums.fntMsgType.fntMessage)
                                Lst = Nothing
                                Exit Function
                            End If
                        End If
                    End If
                Next p
                For Each p In CalcSeq
                    ' Only items with three connections are checked for a recycle.
                    If (p.ConCount = 3) Then
                        NoOfBalanceConnectionsInSubset = 0
                        NoOfBalanceFlowsInSubset = 0
                        SingleBFlowConnectionNo = -1
                        For j = 0 To 2
                            If (Not (p.ConObject(j) Is Nothing)) Then
                                If (p.ConObject(j).CanCalc) Then
                                    NoOfBalanceConnectionsInSubset = NoOfBalanceConnectionsInSubset + 1
                                    If (Not (p.ConObject(j).SegRes.MolarFlow = -32767.0#)) Then
                                        NoOfBalanceFlowsInSubset = NoOfBalanceFlowsInSubset + 1
                                        SingleBFlowConnectionNo = j
                                        SingleBFlowFlowDir = p(j)
                                    End If
                                End If
                            End If
                        Next j
                        ' All three connections calculable but only one with a known molar flow is
                        ' reported as a molar recycle at this item.
                        If ((NoOfBalanceConnectionsInSubset = 3) And (NoOfBalanceFlowsInSubset = 1)) Then
                            DiagnosticMessage("Recycle (Molar) At '" + p.ViewName + "'", Enums.fntMsgType.fntMessage)
                            RecycleConnection = -1
                            For j = 0 To 2
                                If (((p.ConObject(j).SegRes.MolarFlow = -32767.0#) And (p.ConObject(j).SegRes.TestFlow(j) > 0.0#) And (p(j) = 1))) Then
                                    RecycleConnection = j
                                    SingleBFlowFlowDir = 1
                                    Exit For
                                ElseIf (((p.ConObject(j).SegRes.MolarFlow = -32767.0#) And (p.ConObject(j).SegRes.TestFlow(j) < 0.0#) And (p(j) = 0))) Then
                                    RecycleConnection = j
                                    SingleBFlowFlowDir = 0
                                    Exit For
                                End If
                            Next j
                            ' f0 becomes the smallest absolute test flow among connections whose
                            ' molar flow is still unknown.
                            f0 = 10000000000.0#
                            For j = 0 To 2
                                If (((p.ConObject(j).SegRes.MolarFlow = -32767.0#) And (Not (p.ConObject(j).SegRes.TestFlow(0) = -32767.0#)))) Then
                                    If (Math.Abs(p.ConObject(j).SegRes.TestFlow(0)) < f0) Then f0 = Math.Abs(p.ConObject(j).SegRes.TestFlow(0))
                                End If
                            Next j
                            NewLoopBalance = -1
                            ' Penalty is 10 plus that flow divided by 3600, e.g. f0 = 7200 gives
                            ' 12.
                            Penalty = 10.0# + f0 / 3600.0#
                            NastyJacobian = True
                            mHasRecycle = True
                            DiagnosticMessage("Recycle (Molar) At '" + p.ViewName + "'", Enums.fntMsgType.fntMessage)
                            Lst = Nothing
                            Exit Function
                        End If
                    End If
                Next p
            Else
                ' Once three incomplete attempts have been counted, this branch gives up with a
                ' fixed penalty of 1000 and lists the unbalanced items.
                If Not (PresOperationCounter < 3) Then
                    NewLoopBalance = -1
                    Penalty = Math.Abs(1000)
                    NastyJacobian = True
                    DiagnosticMessage("Nasty Jacobian : ", Enums.fntMsgType.fntMessage)
                    For Each p In LstErr
                        DiagnosticMessage("Balance Failure in  : " + CStr(p.ViewName), Enums.fntMsgType.fntMessage)
                    Next p
                    Lst = Nothing
                    Exit Function
                Else
                    ' Reached when the list is complete and fewer than three attempts have been
                    ' counted, which ends the outer loop.
                    PresOperationFound = True
                End If
            End If
            '---------------------------------------
        Loop Until (PresOperationFound)
        '---------------------------------------
        'reorder list to create calcsequence
        '
        'sequence not built yet so
        PresSeq = Nothing
        PresSeq = New Microsoft.VisualBasic.Collection
        '
        'for each item in list
        For N = Lst.Count To 1 Step -1
            ' PresSeq gets the balanced items in reverse order, so the last one balanced is
            ' calculated first; e.g. A, B, C becomes C, B, A.
            PresSeq.Add(Lst(N), CStr(Lst(N).Key))
        Next N
        '
        Lst = Nothing
    End Function
    ''' <summary>
    ''' Builds a linear pipe-node system from every item except tips, solves it, and writes each
    ''' pipe's solved flow into both ends of its test flow. Returns False when the solver reports
    ''' failure.
    ''' </summary>
    Private Function PartialAnalyser(ByRef CalcSeq As Microsoft.VisualBasic.Collection) As Boolean

        Dim lst As Microsoft.VisualBasic.Collection
        Dim lst2 As Microsoft.VisualBasic.Collection
        Dim lst3 As Microsoft.VisualBasic.Collection
        Dim half As Short
        Dim col As Short
        Dim var As Short
        Dim pip As clsPipe
        '
        Dim p As IUnitOp
        '
        Dim PipeEq As Integer
        Dim NodeEq As Integer
        Dim nVar As Short
        Dim nEq As Short
        '
        Dim vVariables() As Double
        Dim vConstants() As Double
        Dim SolverEquations() As tLinearEquationEntry
        Dim Pipes(0 To 1) As clsPipe
        Dim Pvars(0 To 1) As Integer
        Dim Nodes(0 To 1) As clsPipe
        Dim Nvars(0 To 1) As Integer
        '
        Dim NodeCon As Short
        Dim aa As Double
        Dim bb As Double
        Dim Cc As Double
        Dim dd As Double
        '
        On Error Resume Next
        'warning stage to go from all items in calcsequence
        'to those items appropriate for a pipe-node jacobian
        lst = New Microsoft.VisualBasic.Collection
        For Each p In CalcSeq
            Select Case p.ItemType

                Case ObjectTypeConstants.objTip
                Case Else
                    lst.Add(p, p.Key, , )
            End Select
        Next p
        '
        'the list now contains only nodal items
        'and pipe items
        'the aim now is to provide sequence numbers
        'to select items
        lst3 = New Microsoft.VisualBasic.Collection
        lst2 = New Microsoft.VisualBasic.Collection
        PipeEq = 0
        NodeEq = 0
        For Each p In lst
            If p.ItemType = ObjectTypeConstants.ObjPipe Then
                ' SeqNode numbers pipes and nodes separately from 0; the pipe number later indexes
                ' the solution vector.
                p.SeqNode = PipeEq
                lst2.Add(p, , , )
                PipeEq = PipeEq + 1
            Else
                p.SeqNode = NodeEq
                lst3.Add(p, , , )
                NodeEq = NodeEq + 1
            End If
        Next p
        '
        ReDim SolverEquations(0 To ((3 * lst3.Count) + lst2.Count - 1))
        ReDim vVariables(0 To (lst3.Count + lst2.Count - 1))
        ReDim vConstants(0 To (lst3.Count + lst2.Count - 1))
        '
        'now loop thru problem equations

        Dim Vidx As Short
        Dim Eidx As Short
        '
        Vidx = 0
        Eidx = 0
        For Each p In lst
            Cooperate()
            ' Each item writes its coefficients and advances the shared counters Eidx and Vidx by
            ' reference.
            p.SetPartialEquationCoefficients(Eidx, Vidx, SolverEquations, vVariables)
        Next p
        '
        '
        ReDim Preserve SolverEquations(0 To (Vidx - 1))
        ReDim Preserve vVariables(0 To (Eidx - 1))
        ReDim Preserve vConstants(0 To (Eidx - 1))
        '
        If (SolveLinearEquations(Vidx, Eidx, SolverEquations(0), vVariables(0), vConstants(0), 1) = 0) Then
            MessageUpdate(2, "Loop", "Failed To Solve Partial Loop Structure In Scenario '" & Trim(Scenarios.Active.itemName) & "'")
            PartialAnalyser = False
        Else
            '
            For Each p In lst2
                pip = p
                With pip.SegRes
                    'set the out flow estimate for this pipe
                    .TestFlow(0) = vConstants(pip.SeqNode)
                    .TestFlow(1) = .TestFlow(0)
                End With
            Next p
            '
            Array.Clear(vConstants, 0, vConstants.Length)
            Array.Clear(vVariables, 0, vVariables.Length)
            Array.Clear(SolverEquations, 0, SolverEquations.Length)
            '
            PartialAnalyser = True
            Cooperate()
        End If
    End Function

    ''' <summary>
    ''' Returns True when vle is set or when VleMethod reports True for any pipe; the search stops
    ''' at the first such pipe.
    ''' </summary>
    Private Function Multiphase() As Boolean

        On Error Resume Next
        Dim f As clsPipe
        '
        Multiphase = False
        If vle Then Multiphase = True : GoTo L100
        '
        For Each f In Pipes
            If VleMethod(f) Then Multiphase = True : GoTo L100
        Next f
L100:

    End Function

    Private Function Pad(ByRef S As String) As String

        On Error Resume Next
        ' Pads or cuts S to exactly 30 characters, e.g. "abc" plus 27 spaces.
        Pad = VB.Left(S & New String(" ", 30), 30)

    End Function

    ''' <summary>
    ''' Limits a step to 90 percent of the smallest absolute molar flow on any connection of an
    ''' active tee or tear separator, split by the number of such branches. Any runtime error
    ''' returns the -32767 sentinel.
    ''' </summary>
    Private Function MaxJacobianStep() As Double
        On Error GoTo Err_
        Dim I As Short
        Dim BranchCount As Short
        Dim f As Double
        Dim Tp As clsTee
        Dim HSp As clsHSep
        Dim p As IUnitOp
        f = 10000000000.0#
        BranchCount = 0
        For Each p In CalcSeq
            If p.ItemType = ObjectTypeConstants.objTee Then
                Tp = p
                If Tp.istee Then
                    BranchCount = BranchCount + 1
                    For I = 0 To 2
                        If Math.Abs(Tp.ConObject(I).SegRes.MolarFlow) < f Then
                            f = Math.Abs(Tp.ConObject(I).SegRes.MolarFlow)
                        End If
                    Next I
                End If
            ElseIf p.ItemType = ObjectTypeConstants.objHsep Then
                HSp = p
                If HSp.IsTear Then
                    BranchCount = BranchCount + 1
                    For I = 0 To 2
                        If Math.Abs(HSp.ConObject(I).SegRes.MolarFlow) < f Then
                            f = Math.Abs(HSp.ConObject(I).SegRes.MolarFlow)
                        End If
                    Next I
                End If
            End If
        Next p
        ' For example, a smallest flow of 100 with two branches gives 45.
        Return 0.9 * f / BranchCount
Err_:
        Return -32767.0#
    End Function

    ''' <summary>
    ''' Releases the solver's collections and arrays.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()

        On Error Resume Next
        SolverEquations = Nothing
        SolverVariables = Nothing

        AllSeq = Nothing
        NewSeq = Nothing

        pospipes = Nothing
        posnodes = Nothing

        CalcSeq = Nothing
        PresSeq = Nothing

        TearNodes = Nothing
        TearPipes = Nothing

    End Sub
    ''' <summary>
    ''' Runs once; mDisposed makes repeated calls do nothing.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        If mDisposed = False Then
            SolverEquations = Nothing
            SolverVariables = Nothing

            AllSeq = Nothing
            NewSeq = Nothing

            pospipes = Nothing
            posnodes = Nothing

            CalcSeq = Nothing
            PresSeq = Nothing

            TearNodes = Nothing
            TearPipes = Nothing
            If Not Solver Is Nothing Then
                ' The back-reference held by Solver is cleared before the reference to Solver
                ' itself is dropped.
                Solver.SolverRef = Nothing
                Solver = Nothing
            End If
            mDisposed = True
        End If
    End Sub
    Private Function PipePressureForSizing(ByRef Pip As clsPipe, ByVal PipEnd As Integer) As Double
        ' WarnPressureBasis 0 selects PresProp; any other value selects PresTotalUsed.
        If WarnPressureBasis = 0 Then
            PipePressureForSizing = Pip.SegRes.PresProp(PipEnd)
        Else
            PipePressureForSizing = Pip.SegRes.PresTotalUsed(PipEnd)
        End If
    End Function
    Private Function SourcePressureForSizing(ByRef sd As clsSourceData) As Double
        ' Uses the same basis switch as PipePressureForSizing, choosing between the two source
        ' pressures.
        If WarnPressureBasis = 0 Then
            SourcePressureForSizing = sd.PresCalc
        Else
            SourcePressureForSizing = sd.PresTotalCalcUsed
        End If
    End Function


End Class
