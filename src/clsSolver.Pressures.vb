' Solves the pressure side of a flowsheet network by calling each unit's Pressure method in the
' order of the shared PresSeq collection. Pressure_Loop repeats these passes until a pass makes no
' progress; if units remain unsolved, it turns their unsolved tear-pipe test flows into a penalty
' and reports a recycle. InnerLoop and LoopTearNode combine a property iteration and a pressure
' pass into tear-flow residuals. SolvePressures_SimpleSplit searches one split value for a zero of
' the error returned by Inner_Convergant, and SolvePressures_Complex hands the tear flows to the
' selected Newton, Broyden, minimisation or one-step routine. SetAllAnalyses stores per-scenario
' topology copies, and the remaining routines are dense linear-algebra helpers on 0-based N by N
' arrays.
Option Strict Off
Option Explicit On

Imports ZenviDex.Enums
Imports ZenviDex.Interface_Globals
Imports ZenviDex.modGlobal
Imports ZenviDex.modIface

Partial Public Class clsSolver

    'TOLERANCES AND OPTIONS

    'CALCULATION OPTIONS
    ' $ENCODE-BEGIN$

    'SOLVER VARIABLES

    ' $ENCODE-END$

    '=========================================================================================
    ' PRESSURE SOLVING ROUTINES
    '=========================================================================================

    ' $ENCODE-BEGIN$

    Public Function Pressure_Convergant() As Short
        ' An exception raised inside a unit's Pressure call is skipped and the sweep carries on
        ' with the next unit.
        On Error Resume Next

        Dim U As IUnitOp

        ' Each unit is called once, in PresSeq order, and the Boolean result of Pressure is
        ' ignored here, unlike in Pressure_Loop.
        For Each U In PresSeq
            With U
                .Pressure()
            End With
            Cooperate()
            ' Active is checked after every unit, between two Cooperate calls, so a stop request
            ' ends the sweep with StoppedState before the next unit runs.
            If Active = False Then
                Pressure_Convergant = SolverStates.StoppedState
                Exit Function
            End If
            Cooperate()
        Next U

        Exit Function
    End Function

    ' $ENCODE-END$

    ''' <summary>
    ''' Residuals of the looped solvers for the tear flows x (x(i) belongs to TearPipes(i + 1)).
    ''' Each property iteration balances the network (NewLoopBalance under the simultaneous
    ''' analyser without separators, otherwise BalanceLoop) and then solves the pressures with
    ''' Pressure_Loop into a fresh TearNodeList. F(i) is the pressure error of the tear node that
    ''' closes TearPipes(i + 1) plus the pressure penalty. A balance penalty fills every F(i) and
    ''' sets NastyJacobian. F is left unchanged if the run is stopped. iter is not used.
    ''' </summary>
    Private Sub InnerLoop(ByRef iter As Short, ByRef x() As Double, ByRef F() As Double)

        On Error Resume Next

        Dim Status As Short
        Dim Penalty As Double
        Dim Iteration As Short
        Dim Limit As Short
        Dim i As Integer
        Dim N As Integer
        Dim U As IUnitOp
        Dim Pipe As clsPipe
        Dim Node As IUnitOp
        Dim AtLimit As Boolean

        N = TearPipes.Count
        ' A setting below 1 is raised to 1, so at least one balance and pressure pass runs before
        ' the residuals are formed.
        Limit = IterationsProperties
        If Limit < 1 Then Limit = 1
        ' AtLimit stays True only when no pass left early through a recycle or a property
        ' tolerance hit, and then the limit is traced.
        AtLimit = True

        For Iteration = 1 To Limit
            PropIter = Iteration
            Cooperate()
            If Not Active Then Exit Sub

            ' Cleared on every pass so a balance penalty from an earlier pass is not carried into
            ' this one.
            Penalty = 0
            If LoopWithSeparators = False And LoopAnalyser = SolutionModes.ExtendedSolver Then
                Status = NewLoopBalance(x, Penalty)
            Else
                Status = BalanceLoop(x, Penalty)
            End If
            If Status = SolverStates.StoppedState Or Not Active Then Exit Sub

            If Status = -1 Then
                NastyJacobian = True
                For i = 0 To N - 1
                    F(i) = Penalty
                Next i
                Exit Sub
            End If

            ' Pressures left from the previous pass must not let a unit calculate out of order.
            For Each U In CalcSeq
                If U.ItemType = ObjectTypeConstants.ObjPipe Then
                    Pipe = CType(U, clsPipe)
                    ' The -32767 marker is also what Pressure_Loop tests when it looks for
                    ' unsolved ends, so both ends of every pipe in CalcSeq must start each pass
                    ' unsolved.
                    Pipe.SegRes.Pres(0) = -32767
                    Pipe.SegRes.Pres(1) = -32767
                End If
            Next U

            ' A fresh collection per pass means LoopTearNode only sees entries added during the
            ' last pressure pass.
            TearNodeList = New Collection
            Status = Pressure_Loop(Penalty)
            If Status = SolverStates.StoppedState Or Not Active Then Exit Sub
            ' A pressure recycle leaves ends unsolved, so the properties are not updated from it.
            If Status = SolverStates.IterateState Then
                AtLimit = False
                Exit For
            End If

            ' Scaling by 100 puts the returned change on the percentage scale of
            ' PresTolProperties; for example, a return of 0.0004 becomes 0.04, which ends the
            ' iteration when the tolerance is 0.1.
            If 100 * UpdatePropertyPressures() < PresTolProperties Then
                AtLimit = False
                Exit For
            End If
        Next Iteration

        If AtLimit Then TraceUpdate("Properties Iteration Limit Reached")

        ' Penalty here always holds the value written by Pressure_Loop, which resets it to zero
        ' first, so after a successful balance only a pressure-recycle penalty is added to each
        ' error.
        For i = 0 To N - 1
            Node = LoopTearNode(i + 1)
            If Node Is Nothing Then
                F(i) = Penalty
            Else
                F(i) = Node.Error_Renamed + Penalty
            End If
        Next i

    End Sub

    ''' <summary>
    ''' The node whose pressure error closes TearPipes(Index): the analysed tear node TearNodes(Index)
    ''' if the last pressure pass listed it in TearNodeList, else the first listed node attached to
    ''' that tear pipe, else TearNodes(Index) as it stands.
    ''' </summary>
    Private Function LoopTearNode(ByVal Index As Integer) As IUnitOp

        On Error Resume Next

        Dim Analysed As IUnitOp
        Dim Listed As IUnitOp
        Dim TearPipe As IUnitOp
        Dim k As Integer

        Analysed = Nothing
        ' With fewer tear nodes than Index, Analysed stays Nothing, so only the connected-node
        ' search below can find a node.
        If TearNodes.Count >= Index Then Analysed = TearNodes(Index)
        TearPipe = TearPipes(Index)

        ' Two separate passes ensure the analysed tear node is preferred even when a connected
        ' node appears earlier in the list.
        For Each Listed In TearNodeList
            If Listed Is Analysed Then Return Analysed
        Next Listed

        For Each Listed In TearNodeList
            ' Connections are compared by reference with the tear pipe, for k from 0 to ConCount -
            ' 1.
            For k = 0 To Listed.ConCount - 1
                If Listed.ConObject(k) Is TearPipe Then Return Listed
            Next k
        Next Listed

        ' This may still be Nothing; InnerLoop then uses the penalty alone as the residual.
        Return Analysed

    End Function
    Public Function Pressure_Loop(ByRef Penalty As Double) As Short

        On Error Resume Next

        Dim index As Integer
        Dim Fails As Integer, Finished As Boolean
        Dim i As Integer, N As Integer

        Dim U As IUnitOp
        Dim Pipe As clsPipe
        ' Stays zero unless an unsolved recycle is found after the passes.
        Penalty = 0.0#

        N = PresSeq.Count

        ' An entry becomes True once that unit's Pressure returns True, and such units are not
        ' called again on later passes.
        Dim FailedUnits(N - 1) As Boolean
        For i = 0 To N - 1
            FailedUnits(i) = False
        Next i

        'Keep trying to solve the units in the sequence until none fail in succession.

        Fails = -1

        ' Fails starts at -1 so the first pass can never match it. Each pass counts units still
        ' unfinished and the loop stops when a count repeats. For example, counts 3, 1, 1 stop
        ' after the third pass with Fails = 1, and counts 2, 0, 0 stop with Fails = 0.
        Do
            index = Fails

            Fails = 0

            i = 0

            ' i tracks the position in PresSeq and advances for every unit, skipped or not, so it
            ' stays aligned with FailedUnits.
            For Each U In PresSeq
                If Not Active Then
                    GoTo Kick
                End If

                If Not FailedUnits(i) Then

                    With U
                            ' Reset first so that a Pressure call that raises an error, and is
                            ' skipped by On Error Resume Next, counts as unfinished.
                            Finished = False
                            Finished = .Pressure
                            If Not Finished Then
                                Fails = Fails + 1
                            Else
                                FailedUnits(i) = True
                            End If
                    End With

                    If Not Active Then GoTo Kick

                End If

                i = i + 1

            Next U
        Loop Until Fails = index

        'Find out if we hit a poorly estimated recycle.

        If Fails > 0 Then

            i = 0
            ' Only the first unfinished unit with exactly three connections is examined. For each
            ' of its pipes, the inlet end is checked before the outlet end, and at most one
            ' unsolved end per pipe contributes its absolute test flow.
            For Each U In PresSeq

                If Not Active Then
                    GoTo Kick
                End If
                With U
                    If Not FailedUnits(i) And .ConCount = 3 Then

                        Penalty = 0.0#
                        For index = 0 To 2
                            Pipe = CType(.ConObject(index), clsPipe)
                            If Pipe.SegRes.Pres(0) = -32767 Then
                                Penalty = Penalty + System.Math.Abs(Pipe.SegRes.TestFlow(0))
                            ElseIf Pipe.SegRes.Pres(1) = -32767 Then
                                Penalty = Penalty + System.Math.Abs(Pipe.SegRes.TestFlow(1))
                            End If
                        Next index

                        TraceUpdate("Recycle (Pressure) At : " & .ViewName)

                        Exit For
                    End If
                End With

                i = i + 1

            Next U

            'Encourage the jacobian approximation to be rebuilt.
            Penalty = 0.001 * Math.Sqrt(Penalty)

            NastyJacobian = True

            ' Read by SolvePressures_Complex after its first evaluation to detect a poor starting
            ' estimate.
            CausedRecycle = True

            Pressure_Loop = SolverStates.IterateState

        Else
            CausedRecycle = False
            Pressure_Loop = SolverStates.ConvergedState
        End If

        Exit Function
' Reached from every Active check inside both loops, so any stop request returns StoppedState
' without setting CausedRecycle.
Kick:

        Pressure_Loop = SolverStates.StoppedState
        Exit Function

    End Function


    '------------------------------------------------------------------------------
    'SOLVING PRESSURE CONVERGENT LOOPS
    '------------------------------------------------------------------------------
    ' $ENCODE-BEGIN$
    Private Function SolvePressures_Convergant() As Boolean
        ' Makes a single call to Inner_Convergant with a one-element zero guess and a penalty
        ' factor of 1. The returned error is not used and the result is always True.
        Dim TestError As Double
        Dim Guess(0) As Double
        On Error Resume Next

        Dim PenFact As Double = 1.0#
        Inner_Convergant(Guess, TestError, PenFact)

        Return True

    End Function
    ' $ENCODE-END$

    '------------------------------------------------------------------------------
    'SOLVING PRESSURE LOOPS WITH A SPLIT ADJUSTMENT
    '------------------------------------------------------------------------------

    Private Function SolvePressures_SimpleSplit() As Boolean

        On Error Resume Next
        ' Steps no larger than this are replaced by a step of exactly this size, in the direction
        ' of the bisection step, so the split always moves.
        Dim CriticalStep As Double = 0.0000000001
        Dim Error1 As Double, Error2 As Double, Error3 As Double, Error4 As Double
        Dim Stop1 As Double, Stop2 As Double, Stop3 As Double, Stop4 As Double
        Dim Split1 As Double
        Dim Guess(0) As Double, SplitError(0) As Double
        Dim Aborted As Boolean, Failed As Boolean
        Dim Bracketed As Boolean = True
        Dim i As Double

        Aborted = False
        Failed = False

        ' Both settings are converted from percentages to fractions; for example, PresTolLoops = 1
        ' gives an absolute residual tolerance of 0.01.
        Dim AbsTol As Double = 0.01 * PresTolLoops
        Dim RelTol As Double = 0.01 * MassTol

        Dim ScaledError1 As Double, ScaledError2 As Double
        Dim ScaledStep3 As Double
        Dim Testrange As Double

        ' The split is first evaluated just inside both ends of the range 0 to 1. Both errors must
        ' differ in sign, or be zero, for the root to be bracketed.
        Guess(0) = 0.00000001
        PresIter = 1
        Inner_Convergant(Guess, Error2, 1.0)

        If Not Active Then
            Aborted = True
            GoTo Lab1
        End If

        DiagnosticMessage("Outer Iter = " & String.Format("{0:0}", 1) & _
                                    " : Split = " & String.Format("{0:0.000000}", Guess(0)) & _
                                    " : Error = " & String.Format("{0:0.00000e+000}", Error2), _
                                    fntMsgType.fntMessage, EchoLoops, 1)
        StatusUpdate(Enums.StatusPanelIndex.sbOuterLoopStatus, String.Format("{0:0}", 1) & " : Obj Func = " & String.Format("{0:0.00000e+000}", Error2))

        'Get second error value.
        SplitError(0) = 0.99999999
        PresIter = 2
        Inner_Convergant(SplitError, Error4, 1.0)
        If Not Active Then
            Aborted = True
            GoTo Lab1
        End If

        DiagnosticMessage("Outer Iter = " & String.Format("{0:0}", 2) & _
                                    " : Split = " & String.Format("{0:0.000000}", SplitError(0)) & _
                                    " : Error = " & String.Format("{0:0.00000e+000}", Error4), _
                                    fntMsgType.fntMessage, EchoLoops, 1)

        StatusUpdate(Enums.StatusPanelIndex.sbOuterLoopStatus, String.Format("{0:0}", 2) & " : Obj Func = " & String.Format("{0:0.00000e+000}", Error4))

        ' Equal signs mean no root is bracketed; the jump to Lab1 leaves Failed False, so the
        ' routine reports an outer loop failure.
        If Error2 * Error4 > 0 Then
            Bracketed = False
        End If

        If Not Bracketed Then
            GoTo Lab1
        End If

        ' Error3 is seeded with the current error so that the first iteration's sign test moves
        ' the older point into Split1 and resets the step history to the bracket width.
        Error1 = 0.0
        Error3 = Error4

        For i = 3 To IterationsLoops

            PresIter = i

            'NOW SWAP SO THING IN THE RIGHT ORDER
            If Error4 * Error3 > 0 Then
                'When this is false the third point is swapped with the first one.
                Split1 = Guess(0)
                Error3 = Error2

                Stop2 = SplitError(0) - Guess(0)
                Error1 = Stop2
            End If

            ' After this swap, SplitError holds the point with the smaller absolute error. Guess
            ' and Split1 both take the old best, and Error2 ends up as the error at Guess.
            If System.Math.Abs(Error3) < System.Math.Abs(Error4) Then
                Guess(0) = SplitError(0)
                SplitError(0) = Split1
                Split1 = Guess(0)
                Error2 = Error4
                Error4 = Error3
                Error3 = Error2
            End If

            ' Half the distance from the best point to the far end of the bracket, which is the
            ' bisection step.
            Stop1 = 0.5 * (Split1 - SplitError(0))

            ' Dividing by Guess(0) makes this a relative change. For example, splits 0.5 and
            ' 0.4999 with MassTol 0.1 give 0.0002 < 0.001, so the search ends.
            If Math.Abs((Guess(0) - SplitError(0)) / Guess(0)) < RelTol Then
                Failed = True
                DiagnosticMessage("Solved On Flow", fntMsgType.fntMessage, 1, 1)
                Exit For
            End If

            If Math.Abs(Error4) < AbsTol Then
                ' Failed becomes True whenever a tolerance test ends the search; the check after
                ' Lab1 treats that as success.
                Failed = True
                DiagnosticMessage("Solved On Pressure", fntMsgType.fntMessage, 1, 1)
                Exit For
            End If

            ' Interpolation is tried only when the step before last was not tiny and the last step
            ' reduced the error magnitude; otherwise the routine bisects.
            If Math.Abs(Error1) >= CriticalStep And Math.Abs(Error2) > Math.Abs(Error4) Then
                'Secant Method
                ScaledError2 = Error4 / Error2
                ' When Guess equals Split1 only two distinct points exist, so a secant step is
                ' used; otherwise the three points allow inverse quadratic interpolation.
                If Guess(0) = Split1 Then
                    Stop3 = 2.0 * Stop1 * ScaledError2
                    ScaledStep3 = 1.0 - ScaledError2
                Else 'Inverse quadratic interpolation
                    ScaledStep3 = Error2 / Error3
                    ScaledError1 = Error4 / Error3
                    Stop3 = ScaledError2 * (2.0 * Stop1 * ScaledStep3 * (ScaledStep3 - ScaledError1) - (SplitError(0) - Guess(0)) * (ScaledError1 - 1.0))
                    ScaledStep3 = (ScaledStep3 - 1) * (ScaledError1 - 1) * (ScaledError2 - 1)
                End If

                ' Direction moves into ScaledStep3 so that Stop3 is a magnitude and the proposed
                ' step is Stop3 / ScaledStep3.
                If Stop3 > 0.0 Then ScaledStep3 = -ScaledStep3

                Stop3 = System.Math.Abs(Stop3)

                ' Testrange becomes the smaller of the step-before-last bound and the bracket
                ' bound 3 * Stop1 * ScaledStep3 less a tolerance term. An interpolated step is
                ' kept only when twice its numerator is below this limit; otherwise the routine
                ' bisects.
                Testrange = Math.Abs(Error1 * ScaledStep3)

                Stop4 = 3.0 * Stop1 * ScaledStep3 - Math.Abs(RelTol * ScaledStep3)

                If Testrange > Stop4 Then
                    Testrange = Stop4

                End If
                If 2.0 * Stop3 < Testrange Then
                    ' On acceptance, the previous step moves into Error1 and Stop2 becomes the new
                    ' interpolated step.
                    Error1 = Stop2
                    Stop2 = Stop3 / ScaledStep3
                Else
                    Stop2 = Stop1
                    Error1 = Stop2
                End If
            Else
                Stop2 = Stop1
                Error1 = Stop2
            End If

            ' The current best becomes the previous point before the split moves, which keeps
            ' Guess and Error2 paired for the next secant step.
            Guess(0) = SplitError(0)
            Error2 = Error4

            If System.Math.Abs(Stop2) > CriticalStep Then
                SplitError(0) = SplitError(0) + Stop2
            Else
                SplitError(0) = SplitError(0) + Math.Sign(Stop1) * CriticalStep
            End If

            ' Each iteration costs one Inner_Convergant evaluation; the search ends on a tolerance
            ' hit, a stop request, or after IterationsLoops iterations.
            Inner_Convergant(SplitError, Error4, 1.0)

            If Not Active Then
                Aborted = 1
                GoTo Lab1
            End If

            DiagnosticMessage("Outer Iter = " & String.Format("{0:0}", i) & _
                                        " : Split = " & String.Format("{0:0.000000}", SplitError(0)) & _
                                        " : Error = " & String.Format("{0:0.00000e+000}", Error4), _
                                        fntMsgType.fntMessage, EchoLoops, 1)

            StatusUpdate(Enums.StatusPanelIndex.sbOuterLoopStatus, String.Format("{0:0}", i) & " : Obj Func = " & String.Format("{0:0.00000e+000}", Error4))

        Next i

Lab1:
        StatusUpdate(Enums.StatusPanelIndex.sbOuterLoopStatus, "")

        ' Success needs a tolerance hit without an abort. Running out of iterations or an
        ' unbracketed start gives the warning, and LoopErrors is called in both branches.
        If Not Failed Or Aborted Then
            DiagnosticMessage("Outer Loop Failure", fntMsgType.fntWarning, 1, 1)

            LoopErrors()

            SolvePressures_SimpleSplit = False
        Else
            LoopErrors()
            SolvePressures_SimpleSplit = True
        End If

        Exit Function

    End Function

    '------------------------------------------------------------------------------
    'SOLVING LOOPS WITH A NON-LINEAR EQUATION SOLVER
    '------------------------------------------------------------------------------

    Private Function SolvePressures_Complex() As Boolean

        On Error Resume Next

        Dim index As Integer, DF As Double

        Dim LoopCount As Short

        Dim Status As Short
        Dim N As Short

        ' NN keeps the tear count in a shared field, and Fvec is resized to one residual per tear
        ' pipe.
        N = CShort(TearPipes.Count) 'Total number of recycle pipes

        NN = N

        Dim PreviousFlow(N - 1) As Double
        Dim Delta(N - 1) As Double
        Dim LowerFlow(N - 1) As Double
        Dim UpperFlow(N - 1) As Double

        ReDim Fvec(N - 1)

        Dim BestError As Double

        LoopCount = 1

        ' TearPipes is a 1-based collection while the arrays are 0-based. Each start flow is taken
        ' from the inlet-end test flow, and step limits and bounds come from the same segment
        ' results.
        For index = 0 To N - 1

            With TearPipes.Item(index + 1).SegRes

                PreviousFlow(index) = .TestFlow(0)
                Delta(index) = .MaxStep
                UpperFlow(index) = .MaxFlow
                LowerFlow(index) = .MinFlow

            End With

        Next index

        DF = 1.0

        CausedRecycle = False

        ' Only methods numbered below 2 get an initial objective value here; for the others,
        ' BestError starts at zero. CausedRecycle is cleared just before, so the test below
        ' reflects only this evaluation.
        If LoopMethod < 2 Then BestError = Fmin(LoopCount, PreviousFlow)

        'Solution Tree

        If CausedRecycle Then
            Status = SolverStates.BadStartState
        ElseIf Not Active Then
            Status = SolverStates.StoppedState
        Else
            LoopCount = LoopCount + 1

            ' Set only for the conjugate gradient and quasi-Newton choices, and cleared again as
            ' soon as the chosen solver returns.
            Minimisation = False

            Select Case LoopMethod
                Case Enums.fntLoopSolver.fntNewton
                    Status = NewtonLoop(PreviousFlow, BestError, N, DF, LoopCount, Delta, UpperFlow, LowerFlow)
                Case Enums.fntLoopSolver.fntBroyden
                    Status = BroydenLoop(PreviousFlow, BestError, N, DF, LoopCount, Delta, UpperFlow, LowerFlow)
                Case Enums.fntLoopSolver.fntConjugateGradient
                    Minimisation = True
                    Status = MinLoop(1, PreviousFlow, BestError, N, DF, LoopCount, Delta, UpperFlow, LowerFlow)
                Case Enums.fntLoopSolver.fntQuasiNewton
                    Minimisation = True
                    Status = MinLoop(2, PreviousFlow, BestError, N, DF, LoopCount, Delta, UpperFlow, LowerFlow)

                Case Enums.fntLoopSolver.fntOneStep
                    Status = OneStep(PreviousFlow)

            End Select

            Minimisation = False

        End If
        StatusUpdate(Enums.StatusPanelIndex.sbOuterLoopStatus, "")

        ' Converged runs update tear estimates when UpdateEstimates > 0. Failed runs update them
        ' only when it equals 2 and erase results unless KeepBad is nonzero. Stopped runs always
        ' erase results.
        If Status = SolverStates.ConvergedState Then

            SolvePressures_Complex = True

            DiagnosticMessage("Solved", fntMsgType.fntMessage, 1, 1)
            LoopErrors()

            If UpdateEstimates > 0 Then UpdateTearEstimates()

        ElseIf Status = SolverStates.StoppedState Then

            SolvePressures_Complex = False
            EraseResults()

        Else 'Can't solve loop
            'Report conditions of all streams and units in loop.
            SolvePressures_Complex = False
            Select Case Status

                Case SolverStates.IterateState
                    ' A one-step solve that ends in IterateState is not traced as a failure.
                    If LoopMethod <> Enums.fntLoopSolver.fntOneStep Then TraceUpdate("Outer Loop Failure")

                Case SolverStates.BadStartState

                    DiagnosticMessage("Outer Loop Failure Due To Poor Initial Flow Estimates", fntMsgType.fntWarning, 1, 1)

                Case SolverStates.LocalMinState

                    DiagnosticMessage("Outer Loop Failure Due To Local Minimum", fntMsgType.fntWarning, 1, 1)

            End Select

            LoopErrors()

            If UpdateEstimates = 2 Then UpdateTearEstimates()

            'Clear blackboard pressures
            If KeepBad = 0 Then EraseResults()

        End If
        Exit Function

    End Function

    Private Sub SetAllAnalyses()

        On Error Resume Next

        Dim NoEnd As Integer
        Dim index As Short
        Dim ThisPipe As clsPipe
        Dim NScen As Short
        Dim OrigScenario As Short

        ' The per-scenario arrays are 0-based, with slot index matching scenario index + 1.
        ' Scenarios.Current is switched for each analysis and restored afterwards.
        NScen = CShort(Scenarios.Count)
        OrigScenario = CShort(Scenarios.Current)

        NoRefresh = True

        ReDim NoPoint(CInt(NScen) - 1), BadSepCount(CInt(NScen) - 1), LoopCount(CInt(NScen) - 1), IsLoopCalc(CInt(NScen) - 1)

        ReDim CalcSeqs(CInt(NScen) - 1), PresSeqs(CInt(NScen) - 1), TearNodess(CInt(NScen) - 1), TearPipess(CInt(NScen) - 1)

        ReDim InEnds(CInt(NScen) - 1), TearEnds(CInt(NScen) - 1), BalEnds(CInt(NScen) - 1)

        Dim Sce As clsScenario
        Dim U As IUnitOp
        Dim yup As Boolean = False
        Dim TopUnitKnown As Short

        index = 0
        For Each Sce In Scenarios

            If Not Active Then Exit For

            ' Scenarios with DoMe False keep empty slots, but index still advances, so the slots
            ' stay aligned with scenario order.
            If Sce.DoMe Then
                NoPoint(index) = False
                IsLoopCalc(index) = False
                Scenarios.Current = index + 1

                'This section of code sets up a set of variables from a defined topologies.
                'This means they will be available for solving thermo

                CalcSeqs(index) = New Collection
                PresSeqs(index) = New Collection
                TearNodess(index) = New Collection
                TearPipess(index) = New Collection

                InEnds(index) = New clsNumericCollection
                BalEnds(index) = New clsNumericCollection
                TearEnds(index) = New clsNumericCollection

                ' A LoopAnalyser value of 1 selects the simultaneous analyser; its result is
                ' stored as that scenario's LoopCount status.
                If LoopAnalyser = 1 Then
                    LoopCount(index) = SimultaneousAnalyse(2, True, BadSepCount(index))
                Else
                    LoopCount(index) = Analyse(2, True, BadSepCount(index))
                End If

                If Not Active Then Exit For

                ' NoLoop or CantSolve leaves no sequences for the scenario, and NoPoint is set
                ' unless the status value is exactly 3.
                If LoopCount(index) = SolverStates.NoLoop Or LoopCount(index) = SolverStates.CantSolve Then
                    IsLoopCalc(index) = False
                    CalcSeqs(index) = Nothing
                    PresSeqs(index) = Nothing
                    TearNodess(index) = Nothing
                    TearPipess(index) = Nothing

                    InEnds(index) = Nothing
                    BalEnds(index) = Nothing
                    TearEnds(index) = Nothing

                    If LoopCount(index) - 3 <> 0 Then
                        NoPoint(index) = True
                    End If

                Else

                    If LoopCount(index) > 0 Then
                        IsLoopCalc(index) = True
                    End If

                    ' Units without three connections get -1 in all three end lists, so each list
                    ' stays aligned by position with CalcSeqs.
                    NoEnd = -1

                    For Each U In CalcSeq
                        ' Each scenario gets its own collections holding the same unit references,
                        ' in the same order, as the current shared sequences.
                        CalcSeqs(index).Add(U)
                        If U.ConCount = 3 Then
                            InEnds(index).Add(U.InEnd)
                            BalEnds(index).Add(U.BalEnd)
                            TearEnds(index).Add(U.TearEnd)
                        Else
                            InEnds(index).Add(NoEnd)
                            BalEnds(index).Add(NoEnd)
                            TearEnds(index).Add(NoEnd)
                        End If
                    Next U

                    For Each U In PresSeq
                        PresSeqs(index).Add(U)
                    Next U

                    For Each U In TearNodes
                        TearNodess(index).Add(U)
                    Next U

                    For Each ThisPipe In TearPipes
                        TearPipess(index).Add(ThisPipe)
                    Next ThisPipe

                    If TearNodes.Count = 0 Then
                        yup = True
                        TopUnitKnown = CShort(index)
                    End If
                End If
            End If
            index = index + 1
        Next Sce

        ' Restored even after an early exit on a stop request, because the Exit For statements
        ' jump to this point.
        Scenarios.Current = OrigScenario

        NoRefresh = False

        Exit Sub
    End Sub

    Private Sub FreeAllAnalyses()

        On Error Resume Next

        ' Drops every per-scenario array and the shared sequences so that SetAllAnalyses rebuilds
        ' them all from scratch.
        AllSeq = Nothing
        NoPoint = Nothing
        IsLoopCalc = Nothing
        BadSepCount = Nothing
        LoopCount = Nothing

        CalcSeqs = Nothing
        PresSeqs = Nothing
        TearNodess = Nothing
        TearPipess = Nothing

        TearNodess = Nothing
        TearPipess = Nothing

        InEnds = Nothing
        TearEnds = Nothing
        BalEnds = Nothing

        CalcSeq = Nothing
        TearPipes = Nothing
        TearNodes = Nothing
    End Sub

    Public Sub RefreshTopologyAnalysis()
        On Error Resume Next

        ' SetAllAnalyses leaves its scenario loop as soon as Active is False, so the flag is
        ' raised for the rebuild and lowered afterwards.
        Active = True

        FreeAllAnalyses()

        SetAllAnalyses()

        Active = False

    End Sub

    ''' <summary>
    ''' Factorises a in place into a unit-lower L below the diagonal and U on and above it, with
    ''' partial pivoting on implicitly scaled rows. indx records the row swaps, and d ends as +1 or
    ''' -1 by swap parity. The result is False when a row is all zero.
    ''' </summary>
    Private Function Ludcmp(ByRef a As Double(,), ByRef N As Short, ByRef np As Short, ByRef indx As Short(), ByRef d As Double) As Boolean

        Dim AMax As Double, dum As Double
        Dim i As Integer, Imax As Integer, j As Integer, k As Integer

        Dim VV(N - 1) As Double

        On Error Resume Next

        d = 1.0

        ' VV holds the reciprocal of each row's largest magnitude; for example, the row [2, -8]
        ' gives 0.125, so pivots are compared relative to their own rows.
        For i = 0 To N - 1

            AMax = 0.0

            For j = 0 To N - 1

                If System.Math.Abs(a(i, j)) > AMax Then AMax = System.Math.Abs(a(i, j))
            Next

            If AMax = 0.0 Then
                Ludcmp = False
                DiagnosticMessage("LU Decomposition Failure - Singular Matrix", fntMsgType.fntWarning, 1, 1)
                Exit Function
            End If

            VV(i) = 1.0 / AMax

        Next

        For j = 0 To N - 1

            ' Column by column, U entries above the diagonal are computed first, then candidates
            ' on and below it.
            For i = 0 To j - 1
                dum = a(i, j)

                For k = 0 To i - 1
                    dum = dum - a(i, k) * a(k, j)
                Next

                a(i, j) = dum
            Next

            AMax = 0.0

            For i = j To N - 1

                dum = a(i, j)

                For k = 0 To j - 1
                    dum = dum - a(i, k) * a(k, j)
                Next

                a(i, j) = dum


                dum = VV(i) * System.Math.Abs(dum)

                ' The test uses >=, so among tied scaled candidates the lowest row wins.
                If dum >= AMax Then

                    Imax = i

                    AMax = dum

                End If

            Next

            If j <> Imax Then

                For k = 0 To N - 1

                    dum = a(Imax, k)

                    a(Imax, k) = a(j, k)

                    a(j, k) = dum

                Next

                ' Each swap flips d, so d times the product of U's diagonal gives the determinant.
                d = -d

                VV(Imax) = VV(j)
            End If

            indx(j) = Imax

            ' A zero pivot becomes 1e-20 so that the divisions here and in Lubksb proceed instead
            ' of stopping.
            If a(j, j) = 0.0 Then a(j, j) = 1.0E-20

            If j <> N - 1 Then

                dum = 1.0 / (a(j, j))

                For i = j + 1 To N - 1

                    a(i, j) = a(i, j) * dum

                Next

            End If

        Next

        Ludcmp = True

        Exit Function

    End Function

    ''' <summary>
    ''' Performs a Householder QR factorisation in place. R's strict upper triangle stays in a, its
    ''' diagonal goes to d, and the reflector vectors remain in the lower columns with their
    ''' normalisers in c. sing flags a zero column or a zero last diagonal.
    ''' </summary>
    Private Sub Qrdcmp(ByRef a As Double(,), ByRef N As Short, ByRef np As Short, ByRef c As Double(), ByRef d As Double(), ByRef sing As Boolean)

        Dim scale As Double, sigma As Double, sum As Double, tau As Double
        Dim i As Integer, j As Integer, k As Integer

        On Error Resume Next


        sing = False

        For k = 0 To N - 1 - 1

            ' Scaling the column by its largest magnitude keeps the sum of squares from
            ' overflowing or underflowing.
            scale = 0.0

            For i = k To N - 1

                scale = MaxOf2(scale, System.Math.Abs(a(i, k)))

            Next

            If scale = 0.0 Then

                sing = True

                c(k) = 0.0

                d(k) = 0.0

            Else

                For i = k To N - 1

                    a(i, k) = a(i, k) / (scale)

                Next

                sum = 0.0

                For i = k To N - 1

                    sum = sum + System.Math.Pow(a(i, k), 2)

                Next

                sigma = Sign(System.Math.Sqrt(sum), a(k, k))

                a(k, k) = a(k, k) + sigma

                ' c(k) is the normaliser used to form tau for each later column, and d(k) restores
                ' the column scale on R's diagonal.
                c(k) = sigma * a(k, k)

                d(k) = -scale * sigma

                For j = k + 1 To N - 1

                    sum = 0.0

                    For i = k To N - 1

                        sum = sum + a(i, k) * a(i, j)

                    Next

                    tau = sum / (c(k))

                    For i = k To N - 1

                        a(i, j) = a(i, j) - tau * a(i, k)

                    Next

                Next

            End If

        Next

        ' The last column has no reflector, so its diagonal is taken directly from the reduced
        ' matrix.
        d(N - 1) = a(N - 1, N - 1)

        If d(N - 1) = 0.0 Then

            sing = True


            Dim ts As String = "QR Decomposition Failure"

            TraceUpdate(ts)


        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Updates R and qt after a rank-one change u times v. The first sweep of rotations folds u
    ''' into u(0) while R gains a subdiagonal. Adding u(0) * v to row 0 applies the change, and the
    ''' second sweep restores the triangle.
    ''' </summary>
    Private Sub Qrupdt(ByRef R As Double(,), ByRef qt As Double(,), ByRef N As Short, ByRef np As Short, ByRef u As Double(), ByRef v As Double())

        Dim k As Short, i As Short, j As Short

        On Error Resume Next

        k = N - 1

        ' k finds the last nonzero entry of u, so rotations below it are skipped.
        Do Until k < 0

            If u(k) <> 0.0 Then Exit Do

            k = k - 1

        Loop

        If k < 0 Then k = 1

        For i = k - 1 To 0 Step -1
            Rotate(R, qt, N, np, i, u(i), -u(i + 1))

            ' Replaces u(i) by the length of the pair without overflow; for example, 3 and 4 give
            ' 4 * sqrt(1 + 0.5625) = 5.
            If u(i) = 0.0 Then

                u(i) = Math.Abs(u(i + 1))

            ElseIf System.Math.Abs(u(i)) > System.Math.Abs(u(i + 1)) Then

                u(i) = System.Math.Abs(u(i)) * System.Math.Sqrt(1.0 + System.Math.Pow(u(i + 1) / u(i), 2))

            Else

                u(i) = System.Math.Abs(u(i + 1)) * System.Math.Sqrt(1.0 + System.Math.Pow(u(i) / u(i + 1), 2))

            End If
        Next

        For i = 0 To N - 1

            R(0, i) = R(0, i) + u(0) * v(i)

        Next

        For i = 0 To k - 1

            ' Each rotation zeroes the subdiagonal entry R(i + 1, i) left by the first sweep.
            Rotate(R, qt, N, np, i, R(i, i), -R(i + 1, i))

        Next

        Exit Sub

    End Sub

    ''' <summary>
    ''' Applies a plane rotation to rows i and i + 1 of both R and qt. The cosine and sine are
    ''' formed from a and b by the smaller-over-larger ratio; for example, a = 3 and b = 4 give
    ''' magnitudes 0.6 and 0.8.
    ''' </summary>
    Private Sub Rotate(ByRef R As Double(,), ByRef qt As Double(,), ByRef N As Short, ByRef np As Short, ByRef i As Short, ByRef a As Double, ByRef b As Double)

        Dim cc As Double, fact As Double, s As Double

        Dim j As Short

        On Error Resume Next

        If a = 0.0 Then

            cc = 0.0


            s = Sign(1.0, b)

        ElseIf System.Math.Abs(a) > System.Math.Abs(b) Then

            fact = b / a

            cc = Sign(1.0 / System.Math.Sqrt(1.0 + System.Math.Pow(fact, 2)), a)

            s = fact * cc

        Else

            fact = a / b

            s = Sign(1.0 / System.Math.Sqrt(1.0 + System.Math.Pow(fact, 2)), b)

            cc = fact * s

        End If

        ' Entries left of column i are already zero in both rows of R, so the R update starts at
        ' column i, while qt needs every column.
        For j = i To N - 1

            Dim y As Double, w As Double

            y = R(i, j)

            w = R(i + 1, j)

            R(i, j) = cc * y - s * w

            R(i + 1, j) = s * y + cc * w

        Next

        For j = 0 To N - 1

            Dim y As Double, w As Double

            y = qt(i, j)

            w = qt(i + 1, j)

            qt(i, j) = cc * y - s * w

            qt(i + 1, j) = s * y + cc * w

        Next

        Exit Sub

    End Sub

    ''' <summary>
    ''' Solves the system using the output of Ludcmp, replacing b with the solution. The row swaps
    ''' are applied in the recorded order, followed by forward substitution with L and back
    ''' substitution with U.
    ''' </summary>
    Private Sub Lubksb(ByRef a As Double(,), ByRef N As Short, ByRef np As Short, ByRef indx As Short(), ByRef b As Double())

        Dim ii As Integer, ip As Integer
        Dim i As Integer, j As Integer


        Dim sum As Double

        On Error Resume Next


        ' ii marks the first nonzero entry of the permuted b, so forward substitution skips the
        ' leading zero terms.
        ii = -1

        For i = 0 To N - 1

            ip = indx(i)

            sum = b(ip)

            b(ip) = b(i)

            If ii <> -1 Then

                For j = ii To i - 1

                    sum = sum - a(i, j) * b(j)

                Next

            Else

                If sum <> 0.0 Then ii = i

            End If

            b(i) = sum

        Next

        For i = N - 1 To 0 Step -1

            sum = b(i)

            For j = i + 1 To N - 1

                sum = sum - a(i, j) * b(j)

            Next

            ' Divides by U's diagonal, which Ludcmp never leaves at exactly zero.
            b(i) = sum / a(i, i)

        Next

        Exit Sub

    End Sub

    ''' <summary>
    ''' Back substitution for R x = b, using R's strict upper triangle from a and its diagonal from
    ''' d as Qrdcmp leaves them; b is overwritten with x, starting from the last row.
    ''' </summary>
    Private Sub Rsolv(ByRef a As Double(,), ByRef N As Short, ByRef np As Short, ByRef d As Double(), ByRef b As Double())

        Dim i As Short, j As Short


        Dim sum As Double

        On Error Resume Next

        b(N - 1) = b(N - 1) / d(N - 1)

        i = N - 2

        Do Until i < 0

            sum = 0.0

            For j = i + 1 To N - 1

                sum = sum + a(i, j) * b(j)

                ' adds all the variations of the ith parameter from the testing of the N pipes.

            Next

            b(i) = (b(i) - sum) / d(i)

            i = i - 1

        Loop

        Exit Sub

    End Sub

    ' $ENCODE-END$
End Class
