' Supports a flowsheet solver: it logs and analyses the calculation order held in CalcSeq, traces
' from each source the chain of units that follow it in that order, tests whether two pipes meet
' at a usable node, limits a decision-variable step, and minimises an objective over N variables
' by a quasi-Newton method with line search. AnalyseSeparatorsInLoops and DetermineFlowPath both
' read CalcSeq, and the flow paths depend on the Seq numbers that DetermineFlowPath assigns first.
' MINIMIZ2 keeps its working state in the class-level scalars and the W array declared here. It
' calls NUMGRAD1 for f and its gradient, and stops on Active, IsLoopConverged or the
' IterationsLoops limit.
Option Explicit On
Imports System.Math

Partial Public Class clsSolver

    ''' <summary>
    ''' Line-search scalars for MINIMIZ2, kept at class level so they carry between its labelled
    ''' sections: IL is the trial step along the direction, TESTP, OPT1P and SLSPACE are the step,
    ''' value and slope of the previous trial point, and OP20 and SSL2 are the value and slope at
    ''' the start of the search.
    ''' </summary>
    Private IL, SALPHU, _
        SALFAL, TESTP, _
        PREVSS, SLE, _
        SLSPACE, SSL2, _
        SAL, CRL02, _
        OP20, OPT1P, _
        SAD As Double

    ''' <summary>
    ''' Loop counters and W block offsets for MINIMIZ2; PREVF stores NSTEP at the start of each line
    ''' search, not a function value.
    ''' </summary>
    Private I, NSTEP, _
        IM1, SAT, _
        J, PREVF, _
        JIW, IWH, _
        IYG, JGG As Short

    Private IWG, JWG As Double

    ''' <summary>
    ''' IIT counts steps since the last restart of the stored pair in method 1, and ISG2 is 1 while
    ''' the direction is plain steepest descent.
    ''' </summary>
    Private JGC, IWA, _
        IIT, ISG2, _
        JGD, IWD, _
        JG As Short

    Private IW As Double

    Private LoopRet As Short

    Private RED, SL, BDBA, DBY, _
        YAY, DBGMBC, SX, SC As Double

    ''' <summary>
    ''' Work vector for MINIMIZ2, 1-based with element 0 unused: W(1..N) holds the search direction
    ''' or the step, and blocks of N starting at JG, JGG, JGD and JGC hold saved points, gradients,
    ''' products or update vectors, followed by scalars or a packed matrix.
    ''' </summary>
    Private W() As Double

    Private Sub EchoSequenceToLog()
        On Error Resume Next
        ' Errors are ignored, so a failing log write cannot stop the caller.
        If Not LogFile.Enabled Then Exit Sub
        Dim I As Integer
        Dim Pipe As clsPipe
        Dim Unt As IUnitOp
        LogFile.Add("")
        LogFile.Add("CALCULATION SEQUENCE")
        LogFile.Add("")
        I = 0
        For Each Unt In CalcSeq
            I = I + 1
            If Unt.IsTear Then
                If Unt.ItemType = ObjectTypeConstants.ObjPipe Then
                    Pipe = Unt
                    ' Tear pipes show the name padded or cut to 30 characters, then the first test
                    ' flow to one decimal; item 7 starts "007 : Tear :".
                    LogFile.Add(String.Format("{0:000}", I) & " : Tear :" & Left(Pipe.ViewName & New String(" "c, 30), 30) & " : " & String.Format("{0:0.0}", Pipe.SegRes.TestFlow(0)))
                Else
                    LogFile.Add(String.Format("{0:000}", I) & " : Tear :" & Unt.ViewName)
                End If
            Else
                LogFile.Add(String.Format("{0:000}", I) & " :      :" & Unt.ViewName)
            End If
        Next Unt
    End Sub
    'Analyse separatiors in the loops
    Private Function AnalyseSeparatorsInLoops(ByRef LoopSeps As Short) As Short
        On Error Resume Next
        ' Returns the 1-based position of the last separator before the first three-connection
        ' tear, or of the last separator overall when there is no such tear; -1 when there is
        ' none.
        AnalyseSeparatorsInLoops = -1
        Dim Unt As IUnitOp
        ' TotalSeps is a class-level count of vertical and horizontal separators in the whole
        ' sequence.
        TotalSeps = 0
        For Each Unt In CalcSeq
            With Unt
                If .ItemType = ObjectTypeConstants.objVsep Or .ItemType = ObjectTypeConstants.objHsep Then TotalSeps = TotalSeps + 1
            End With
        Next Unt

        Dim II As Integer
        II = 0
        Dim DS As Short = 0
        Dim TearFound As Boolean = False
        For Each Unt In CalcSeq
            II = II + 1
            With Unt
                ' In this single-line If, both the flag and Exit For belong to the inner If, so
                ' the scan stops only at a three-connection unit that is a tear.
                If .ConCount = 3 Then If .IsTear Then TearFound = True : Exit For
                If .ItemType = ObjectTypeConstants.objVsep Or .ItemType = ObjectTypeConstants.objHsep Then
                    DS = DS + 1
                    AnalyseSeparatorsInLoops = II
                End If
            End With
        Next Unt
        Dim SepsEnd As Short
        SepsEnd = 0
        ' Scans backward from the end to count separators after the last three-connection tear.
        For II = CalcSeq.Count To 1 Step -1
            Unt = CalcSeq(II)
            With Unt
                If .ConCount = 3 Then If .IsTear Then Exit For
                If .ItemType = ObjectTypeConstants.objVsep Or .ItemType = ObjectTypeConstants.objHsep Then
                    SepsEnd = SepsEnd + 1
                End If
            End With
        Next II
        ' Separators between the first and last such tears are counted; for example 5 in total, 1
        ' before and 2 after gives LoopSeps = 2.
        If TearFound Then LoopSeps = TotalSeps - DS - SepsEnd Else LoopSeps = 0
    End Function

    'Set sequence for each unit op
    Public Sub DetermineFlowPath()
        On Error Resume Next
        Dim Seq As Integer
        Cooperate()
        Seq = 0
        Dim Tmp, II As Integer
        Dim Cons As Integer
        Dim ConIdx As Integer
        Dim CON As IUnitOp
        Dim Unt1 As IUnitOp
        Dim Unt2, LastUnt As IUnitOp
        'Set sequential number (calculation sequence without loops)
        For Each Unt2 In CalcSeq
            ' Seq follows CalcSeq order from 1 and must be set before paths are built, since each
            ' path only considers units after its source's Seq.
            Seq = Seq + 1
            Unt2.Seq = Seq
        Next Unt2
        'Seqeunce for each flowsheet input
        For Each S As clsSource In Nodes.Sources
            ' Stops all path building once Active is cleared, so later sources keep their previous
            ' FlowPath.
            If Not Active Then Exit Sub
            Unt1 = S.NodeObject
            With Unt1.SourceData
                .FlowPath = New Dictionary(Of String, IUnitOp)
                ' The path is keyed by item name and starts with the source; insertion order is
                ' path order.
                .FlowPath.Add(Unt1.itemName, Unt1)

                Tmp = 0
                For Each Unt2 In CalcSeq
                    Tmp = Tmp + 1
                    Cooperate()
                    'Set initial sequence for all the Units downstream of Source
                    If Tmp > Unt1.Seq Then
                        ' A unit joins only if one of its connections is the unit added last, so
                        ' the path is a chain in sequence order: source S, then pipe P connected
                        ' to S, then valve V connected to P gives S, P, V.
                        Cons = Unt2.ConCount - 1
                        II = .FlowPath.Count - 1
                        ' The tail is re-read for each candidate because the chain may have grown.
                        LastUnt = .FlowPath.Values(II)
                        For ConIdx = 0 To Cons
                            Cooperate()
                            CON = Unt2.ConObject(ConIdx)
                            If CON IsNot Nothing Then
                                If LastUnt Is CON Then
                                    .FlowPath.Add(Unt2.itemName, Unt2)
                                    Exit For
                                End If
                            End If
                        Next ConIdx
                    End If
                Next Unt2

            End With
        Next S
    End Sub

    Private Function IsConnected(ByRef Obj1 As clsPipe, ByRef Obj2 As clsPipe) As Boolean
        On Error Resume Next
        IsConnected = False
        ' The four end pairings are tried in order, and only the first shared node is judged;
        ' pipes sharing no node give False.
        If Obj1.ConObject(1) Is Obj2.ConObject(0) Then
            IsConnected = True
            ' At a three-connection node the link is rejected by Obj1's flow sign and the node's
            ' entry for Obj1's connection: positive flow with entry 1, or negative flow with entry
            ' 0, gives False; zero flow never rejects.
            If Obj1.ConObject(1).ConCount = 3 Then
                If (Obj1.SegRes.TestFlow(0) > 0 And Obj1.ConObject(1).ConIndex(Obj1.ConIndex(1)) = 1) Or (Obj1.SegRes.TestFlow(0) < 0 And Obj1.ConObject(1).ConIndex(Obj1.ConIndex(1)) = 0) Then IsConnected = False
            End If
        ElseIf Obj1.ConObject(0) Is Obj2.ConObject(1) Then
            IsConnected = True
            If Obj1.ConObject(0).ConCount = 3 Then
                If (Obj1.SegRes.TestFlow(0) > 0 And Obj1.ConObject(0).ConIndex(Obj1.ConIndex(0)) = 1) Or (Obj1.SegRes.TestFlow(0) < 0 And Obj1.ConObject(0).ConIndex(Obj1.ConIndex(0)) = 0) Then IsConnected = False
            End If
        ElseIf Obj1.ConObject(0) Is Obj2.ConObject(0) Then
            IsConnected = True
            If Obj1.ConObject(0).ConCount = 3 Then
                If (Obj1.SegRes.TestFlow(0) > 0 And Obj1.ConObject(0).ConIndex(Obj1.ConIndex(0)) = 1) Or (Obj1.SegRes.TestFlow(0) < 0 And Obj1.ConObject(0).ConIndex(Obj1.ConIndex(0)) = 0) Then IsConnected = False
            End If
        ElseIf Obj1.ConObject(1) Is Obj2.ConObject(1) Then
            IsConnected = True
            If Obj1.ConObject(1).ConCount = 3 Then
                If (Obj1.SegRes.TestFlow(0) > 0 And Obj1.ConObject(1).ConIndex(Obj1.ConIndex(1)) = 1) Or (Obj1.SegRes.TestFlow(0) < 0 And Obj1.ConObject(1).ConIndex(Obj1.ConIndex(1)) = 0) Then IsConnected = False
            End If
        End If
    End Function

    Private Function NextValue(ByRef Old As Double, ByRef step_Renamed As Double, _
        ByRef mstep As Double, ByRef Mmax As Double, _
        ByRef Mmin As Double, ByRef NewVal As Double) As Boolean
        On Error Resume Next
        'Next value for desicion variable, corrected by max change and boundaries
        'Returns TRUE if max steps were exceeded
        NextValue = False
        ' -32767 marks an unset limit for mstep, Mmax and Mmin alike.
        If mstep <> -32767 Then
            ' The step is cut to mstep in magnitude and keeps its sign; Old 10, step -5, mstep 2
            ' gives 8 and True.
            If Abs(step_Renamed) > mstep Then
                If step_Renamed > 0 Then
                    NewVal = Old + mstep
                Else
                    NewVal = Old - mstep
                End If
                NextValue = True
            Else
                NewVal = Old + step_Renamed
            End If
        Else : NewVal = Old + step_Renamed
        End If
        ' Bounds apply after the step limit, so they take precedence: Old 10, step 5, mstep 2,
        ' Mmax 11 gives 11.
        If Mmax <> -32767 Then
            If NewVal > Mmax Then NewVal = Mmax : NextValue = True
        End If
        If Mmin <> -32767 Then
            If NewVal < Mmin Then NewVal = Mmin : NextValue = True
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when converged, -4 at a stationary point where IsLoopConverged is still false, -1
    ''' on search failure or too many steps, and -2 when Active is cleared; METHOD 1 updates from
    ''' stored step and gradient-change vectors, any other value from a packed matrix.
    ''' </summary>
    Public Function MINIMIZ2(ByRef METHOD As Short, ByRef N As Short, ByRef f As Double, ByRef x() As Double) As Short

        On Error Resume Next
        ' G1 holds the gradient from NUMGRAD1; being Static, it is sized from N when first
        ' created, kept between calls and zeroed at exit.
        Static G1(N - 1) As Double

        ' Method 1 needs 5N+2 entries; otherwise 3N vector entries plus an N(N+1)/2 packed
        ' triangle, N(N+7)/2 in all, which is a whole number because N(N+7) is even; N=3 gives 15.
        If METHOD = 1 Then ReDim W(5 * N + 2) Else ReDim W(N * (N + 7) / 2)

        ' The gradient counts as zero when its squared norm is at most 1e-24 times max(1, |x|^2).
        CRL02 = 1.0E-12

        PresIter = 1
        NSTEP = 0
        LoopRet = 0

        'SET INDICES FOR STORAGE ARRAY
        JG = N
        JGG = JG + N

        ' For method 1, W(5N+1) and W(5N+2) hold y·y and s·y of the pair stored at the last
        ' restart; for method 2 the packed matrix starts after 3N.
        If METHOD = 1 Then
            JGD = JGG + N
            JGC = JGD + N
            JIW = 5 * N
            IWH = JIW + 1
            IYG = JIW + 2
        Else
            JIW = 3 * N
        End If


        '***************************************************************
        '*
        '*  Here we perform the actual calculation
        '*  Calculate gradient at start point X
        '*
        '***************************************************************
ITERATION_LOOP:
        ' Each pass from here restarts with steepest descent at the current x.
        NUMGRAD1(N, x, f, G1)

        If Not Active Then LoopRet = -2 : GoTo TheEnd

        If IsLoopConverged() Then LoopRet = 0 : GoTo TheEnd

        'START STEP WITH SETTING OF VECTOR D AS STEEP DESCENT VECTOR
        IIT = N
        ISG2 = 1
        SAL = 0.0
        SC = 0.0
        For I = 1 To N
            W(I) = -G1(I - 1)
            SC = SC + x(I - 1) ^ 2
            SAL = SAL - G1(I - 1) ^ 2
        Next I
        'Search direction value squared
        SAD = -SAL
        SX = 1.0
        If SC > SX Then SX = SC
        ' For example, |x|^2 = 4 makes SX 4, so stopping needs |g|^2 at most 4e-24.
        If SAD <= CRL02 * CRL02 * SX Then
            LoopRet = 0
            If Not IsLoopConverged() Then LoopRet = -4
            Call DiagnosticMessage("Solved At Minimum", Enums.fntMsgType.fntMessage, 1, 1)
            GoTo TheEnd
        End If

LINEAR_SEARCH_LOOP:
        ' Records f, the step count and, below, the slope along W(1..N) at the start of this
        ' search.
        OP20 = f
        PREVF = NSTEP
        ' Scales the step by the ratio of the previous to the current start slope, using SSL2
        ' before it is overwritten; a fresh steepest-descent direction instead gets unit length,
        ' 1/|g|.
        IL = IL * SSL2 / SAL
        If IIT = 1 Or METHOD = 2 Then IL = 1
        If ISG2 = 1 Then IL = 1 / Sqrt(SAD)
        ' Step 0 becomes the other end of the bracket, with value f and slope SAL.
        TESTP = 0.0
        OPT1P = OP20
        SLSPACE = SAL
        SSL2 = SAL
        PresIter = PresIter + 1
        SL = 0.0
        For I = 1 To N
            SL = SL + W(I) * W(I)
            IW = JG + I
            IWG = JGG + I
            W(IW) = x(I - 1)
            W(IWG) = G1(I - 1)
        Next I
        SL = Sqrt(SL)

        Do While True


            ' A step too small to move x ends the search: from steepest descent this is a failure,
            ' otherwise the outer loop restarts with steepest descent.
            If IL * SL <= 1.0E-20 Then
                If ISG2 = 1 Then
                    Call DiagnosticMessage("Linear Search Failure", Enums.fntMsgType.fntMessage, 1, 1)
                    LoopRet = -1
                    GoTo TheEnd
                End If


                GoTo ITERATION_LOOP

            End If

            For I = 1 To N
                IW = JG + I
                ' Trial points are taken from the saved start point, scaled by DamperLoops.
                x(I - 1) = W(IW) + IL * W(I) * DamperLoops
            Next I

            NUMGRAD1(N, x, f, G1)


            If Not Active Then LoopRet = -2 : GoTo TheEnd

            If IsLoopConverged() Then
                LoopRet = 0
                GoTo TheEnd
            End If

            ' We have done another step
            NSTEP = NSTEP + 1

            If NSTEP > IterationsLoops Then
                Call DiagnosticMessage("Maximum Iterations", Enums.fntMsgType.fntMessage, 1, 1)
                LoopRet = -1
                GoTo TheEnd
            End If

            SLE = 0.0
            For I = 1 To N
                SLE = SLE + G1(I - 1) * W(I)
            Next I

            ' The value rose while the slope is still downhill, so the step is cut to a third and
            ' the bracket is reset to the start point.
            If f > OP20 And SLE < 0.0 Then
                IL = IL / 3.0
                TESTP = 0.0
                OPT1P = OP20
                SLSPACE = SSL2
            Else
                ' And binds tighter than Or here. The step is accepted when f fell by at least
                ' 1e-4 of the predicted decrease, the slope fell to 0.9 of its start value or
                ' less, and for method 1 this is not the first trial unless the slope is already
                ' negligible.
                If Not (f > OP20 + 0.0001 * IL * SSL2 Or Abs(SLE / SSL2) > 0.9 Or NSTEP - PREVF <= 1 And Abs(SLE / SSL2) > CRL02 And METHOD = 1) Then Exit Do

                ' Cubic interpolation through the two latest trials (step, value, slope) gives
                ' PREVSS, the estimated minimiser; a negative discriminant is taken as zero.
                BDBA = SLSPACE + SLE - 3.0 * (OPT1P - f) / (TESTP - IL)
                DBY = BDBA * BDBA - SLSPACE * SLE
                If DBY < 0.0 Then DBY = 0.0
                DBY = Sqrt(DBY)
                PREVSS = IL - (IL - TESTP) * (SLE + DBY - BDBA) / (SLE - SLSPACE + 2.0 * DBY)

                ' Slopes of opposite sign, or a zero slope, bracket a minimum: the cubic estimate
                ' is kept only inside the bracket trimmed by 1%, otherwise the bracket is
                ' bisected; trials 0 and 1 with an estimate of 0.995 give 0.5.
                If Not SLE / SLSPACE > 0.0 Then
                    SALFAL = IL : If TESTP < SALFAL Then SALFAL = TESTP
                    SALPHU = IL : If TESTP > SALPHU Then SALPHU = TESTP
                    If PREVSS < 1.01 * SALFAL Or PREVSS > 0.99 * SALPHU Then PREVSS = 0.5 * (IL + TESTP)
                    GoTo 20
                End If
                SALFAL = IL : If TESTP < SALFAL Then SALFAL = TESTP
                ' Without a bracket, the estimate is kept only if it lies below 0.99 of the
                ' smaller step when uphill, or beyond 1.01 of the larger step when downhill;
                ' otherwise the larger step is doubled or the smaller one halved.
                If SLE > 0.0 And 0.0 < PREVSS And PREVSS < 0.99 * SALFAL Then GoTo 20
                SALPHU = IL : If TESTP > SALPHU Then SALPHU = TESTP
                If SLE <= 0.0 And PREVSS > 1.01 * SALPHU Then GoTo 20
                If SLE <= 0.0 Then
                    PREVSS = 2.0 * SALPHU
                Else : PREVSS = 0.5 * SALFAL
                End If
20:             TESTP = IL
                OPT1P = f
                SLSPACE = SLE
                IL = PREVSS
            End If

        Loop

        ' The stationary test is repeated with the gradient at the accepted point.
        SAD = 0.0
        SC = 0.0
        For I = 1 To N
            SAD = SAD + G1(I - 1) ^ 2
            SC = SC + x(I - 1) ^ 2
        Next I
        SX = 1.0
        If SC > SX Then SX = SC
        If SAD <= CRL02 ^ 2 * SX Then
            Call DiagnosticMessage("Solved At Minimum", Enums.fntMsgType.fntMessage, 1, 1)
            LoopRet = 0
            If Not IsLoopConverged() Then LoopRet = -4
            GoTo TheEnd
        End If

        For I = 1 To N
            ' W(1..N) now holds the step s actually taken.
            W(I) = IL * W(I)
        Next I

        If METHOD = 1 Then
            RED = 0.0
            For I = 1 To N
                IWG = JGG + I
                RED = RED + G1(I - 1) * W(IWG)
            Next I

            ' The stored pair restarts when consecutive gradients are far from orthogonal,
            ' |g_new·g_old| > 0.2|g_new|^2, or after N steps.
            If Abs(RED / SAD) > 0.2 Then IIT = N
            If IIT = N Then
                ' On restart, s and y = g_new - g_old are stored, and y·y and s·y are summed from
                ' zero.
                W(JIW + 1) = 0.0
                W(JIW + 2) = 0.0
                For I = 1 To N
                    IWA = JGC + I
                    IWD = JGD + I
                    IWG = JGG + I
                    W(IWD) = G1(I - 1) - W(IWG)
                    W(IWA) = W(I)
                    W(IWH) = W(IWH) + W(IWD) * W(IWD)
                    W(IYG) = W(IYG) + W(I) * W(IWD)
                Next I
            End If

            BDBA = 0.0
            DBY = 0.0
            For I = 1 To N
                IWA = JGC + I
                IWD = JGD + I
                ' The new direction is -(s·y / y·y) g, corrected by terms in the stored y and s,
                ' which applies an inverse-Hessian update to g without forming a matrix.
                BDBA = BDBA - W(IWA) * G1(I - 1) / W(IWH)
                DBY = DBY + W(IWA) * G1(I - 1) * 2.0 / W(IYG) - W(IWD) * G1(I - 1) / W(IWH)
            Next I

            YAY = W(IYG) / W(IWH)

            For I = 1 To N
                IW = JG + I
                IWA = JGC + I
                IWD = JGD + I
                W(IW) = -YAY * G1(I - 1) - BDBA * W(IWD) - DBY * W(IWA)
            Next I

            ' Between restarts, the current pair is applied on top: W(JGG) gets the stored-pair
            ' product with the current y, DBGMBC its dot product with y, and YAY the current s·y.
            If Not IIT = N Then
                BDBA = 0.0
                DBY = 0.0
                YAY = 0.0
                DBGMBC = 0.0
                For I = 1 To N
                    IWG = JGG + I
                    IWA = JGC + I
                    IWD = JGD + I
                    BDBA = BDBA - (G1(I - 1) - W(IWG)) * W(IWA) / W(IWH)
                    DBY = DBY - (G1(I - 1) - W(IWG)) * W(IWD) / W(IWH) + 2.0 * W(IWA) * (G1(I - 1) - W(IWG)) / W(IYG)
                    YAY = YAY + W(I) * (G1(I - 1) - W(IWG))
                Next I
                SL = 0.0
                For I = 1 To N
                    IWG = JGG + I
                    IWA = JGC + I
                    IWD = JGD + I
                    SL = W(IYG) / W(IWH) * (G1(I - 1) - W(IWG)) + BDBA * W(IWD) + DBY * W(IWA)
                    DBGMBC = DBGMBC + SL * (G1(I - 1) - W(IWG))
                    W(IWG) = SL
                Next I
                BDBA = 0.0
                DBY = 0.0
                For I = 1 To N
                    BDBA = BDBA - W(I) * G1(I - 1) / YAY
                    IWG = JGG + I
                    DBY = DBY + (1.0 + DBGMBC / YAY) * W(I) * G1(I - 1) / YAY - W(IWG) * G1(I - 1) / YAY
                Next I
                For I = 1 To N
                    IWG = JGG + I
                    IW = JG + I
                    W(IW) = W(IW) - BDBA * W(IWG) - DBY * W(I)
                Next I
            End If

            ' SAL is the slope along the new direction; zero or negative counts as descent.
            SAL = 0.0
            For I = 1 To N
                IW = JG + I
                W(I) = W(IW)
                SAL = SAL + W(I) * G1(I - 1)
            Next I

            If SAL <= 0.0 Then
                ' After a restart IIT becomes 1, which forces a unit first trial step in the next
                ' search.
                If IIT = N Then IIT = Nothing
                IIT = IIT + 1
                ISG2 = Nothing 'NEW SEARCH DIRECTION
                GoTo LINEAR_SEARCH_LOOP
            End If

            ' An uphill direction ends the run as a failure rather than a restart.
            Call DiagnosticMessage("Search Vector Failure", Enums.fntMsgType.fntMessage, 1, 1)
            LoopRet = -1
            GoTo TheEnd
        End If

        BDBA = 0.0
        For I = 1 To N
            IWG = JGG + I
            ' Method 2: W(JGG) becomes y, and BDBA becomes s·y.
            W(IWG) = G1(I - 1) - W(IWG)
            BDBA = BDBA + W(I) * W(IWG)
        Next I

        'FORWARD TRANSFORMATION OF SCALE MATRIX
        If ISG2 = 1 Then
            ' After a steepest-descent step, the matrix starts as (s·y / y·y) times the identity,
            ' stored row by row as the upper triangle, and W(JG) is set to H y.
            DBY = 0.0
            For I = 1 To N
                IWG = JGG + I
                DBY = DBY + W(IWG) ^ 2
            Next I

            SAT = 1
            YAY = BDBA / DBY
            For I = 1 To N
                For J = I To N
                    IWH = JIW + SAT
                    W(IWH) = 0.0
                    If I = J Then W(IWH) = YAY
                    SAT = SAT + 1
                Next J
                IW = JG + I
                IWG = JGG + I
                W(IW) = YAY * W(IWG)
            Next I

            DBY = YAY * DBY
        Else
            DBY = 0.0
            For I = 1 To N
                YAY = 0.0
                SAT = I
                If Not I = 1 Then
                    IM1 = I - 1
                    For J = 1 To IM1
                        JWG = JGG + J
                        IWH = JIW + SAT
                        YAY = YAY + W(IWH) * W(JWG)
                        SAT = SAT + N - J
                    Next J
                End If

                For J = I To N
                    IWH = JIW + SAT
                    JWG = JGG + J
                    YAY = YAY + W(IWH) * W(JWG)
                    SAT = SAT + 1
                Next J

                IWG = JGG + I
                DBY = DBY + YAY * W(IWG)
                IW = JG + I
                W(IW) = YAY
            Next I
        End If

        ' BFGS inverse update H += ((1 + yHy/sy) s s' - Hy s' - s Hy')/sy, applied to the upper
        ' triangle through W(JGG) = (1 + yHy/sy) s - Hy.
        DBGMBC = 1.0 + DBY / BDBA

        For I = 1 To N
            IW = JG + I
            IWG = JGG + I
            W(IWG) = DBGMBC * W(I) - W(IW)
        Next I

        SAT = 1
        For I = 1 To N
            IW = JG + I
            YAY = W(I) / BDBA
            DBGMBC = W(IW) / BDBA

            For J = I To N
                IWH = JIW + SAT
                JWG = JGG + J
                W(IWH) = W(IWH) + YAY * W(JWG) - DBGMBC * W(J)
                SAT = SAT + 1
            Next J
        Next I

        SAL = 0.0
        ' The next direction is d = -H g, and SAL = d·g.
        For I = 1 To N
            YAY = 0.0
            SAT = I
            If Not I = 1 Then
                IM1 = I - 1
                For J = 1 To IM1
                    IWH = JIW + SAT
                    YAY = YAY - W(IWH) * G1(J - 1)
                    SAT = SAT + N - J
                Next J
            End If

            For J = I To N
                IWH = JIW + SAT
                YAY = YAY - W(IWH) * G1(J - 1)
                SAT = SAT + 1
            Next J

            SAL = SAL + YAY * G1(I - 1)
            W(I) = YAY
        Next I

        ' A non-descent direction ends the run as at a minimum, returning 0 only if
        ' IsLoopConverged agrees.
        If SAL > 0.0 Then
            LoopRet = 0
            If Not IsLoopConverged() Then LoopRet = -4
            GoTo TheEnd
        End If

        ISG2 = 0
        GoTo LINEAR_SEARCH_LOOP


TheEnd:

        ' Every exit goes through here, so the arrays are zeroed, while the class-level scalars
        ' keep their last values.
        Array.Clear(G1, 0, G1.Length)
        Array.Clear(W, 0, W.Length)

        MINIMIZ2 = LoopRet

    End Function

End Class
