' Prepares a network for solution by working out which pipes and nodes can be calculated, getting
' provisional flows and pressures, and fixing a calculation order with tear points for loops.
' SimultaneousAnalyse resets the flags on every node and pipe, then prunes a working dictionary of
' items that lack pressure or usable connections. It solves a linear balance several times to get
' provisional flows, drops pipes whose flow is near zero, and repeats. It then places the items
' into CalcSeq (with PresSeq as its reverse), recording tear nodes and tear pipes along the way.
' ReallyIgnored supports the pruning, and the three Echo routines report the sequence and the
' tears.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class clsSolver

    ''' <summary>
    ''' Returns -1 when Active is False (including the early exit inside pruning), -2 when Found is
    ''' False, -3 when AnyCannotIgnoreSources is True, and otherwise the number of tear nodes. Found
    ''' is set True only when a type-1 item survives into CalcSeq, so a network without one returns
    ''' -2. LoopSeps is filled by AnalyseSeparatorsInLoops and may be zeroed here. EchoTears
    ''' controls whether tears are reported, and DetermineFlowPath runs only when iMode is 2 and no
    ''' tear node was chosen.
    ''' </summary>
    Public Function SimultaneousAnalyse(ByVal iMode As Short, ByVal EchoTears As Boolean, ByRef LoopSeps As Short) As Integer
        ' p1/I1 and p2/I2 each have two slots: the pipes (and their connection index 0..2) around
        ' a type-3/7 item whose provisional flow does not enter it (p1) or does enter it (p2).
        Dim p1(1) As clsPipe
        Dim I1(1) As Integer
        Dim p2(1) As clsPipe
        Dim I2(1) As Integer
        ' With On Error Resume Next, any statement in this function that raises an error is
        ' skipped and execution carries on with the next one.
        On Error Resume Next
        ' Found and AnyCannotIgnoreSources are read at EndFunction to choose the return code, so
        ' every GoTo EndFunction path depends on their values at that moment.
        Dim Found As Boolean
        Dim AnyCannotIgnoreSources As Boolean
        Dim Found1 As Boolean
        Dim TearFound As Boolean
        Dim vleUse As Boolean
        Dim NDim, NEqn, SolveLoop4, NNzero, BestEnd As Short
        Dim N, NBr, NP, Ncode, RtnCode, NCon, NumDone, IT, ii As Integer
        Dim SolveLoop1, SolveLoop2, SolveLoop3, SolveLoop5, SolveLoop6 As Integer
        Dim ConIdx, NTear, LH, NBiggest, n1B, NtearTempT As Integer
        Dim XBalance(), XLast(), XTear(), XTearSoln() As Double
        Dim AMEBalance(), AMETear() As tLinearEquationEntry
        ' TempItems is the working set of calculable items. TempItems1 collects items that are
        ' neither type 0 nor type 1, coll collects type-0 items (pipes), and HoldItems collects
        ' items sequenced from type-1 roots.
        Dim TempItems, coll, TempItems1, HoldItems As Collections.Generic.Dictionary(Of String, IUnitOp)
        Dim obj1, objitem, inode, ConItem1, ConItem2 As IUnitOp
        Dim Pipe As clsPipe
        Dim InitP, PipeVessel As clsSegRes
        Dim CurrentSource As clsSource
        Dim Ttee As clsTee
        Dim dL1, dL2 As Double

        'Start by initialising all objects
        If LogFile.Enabled = True Then
            LogFile.Add("")
            LogFile.Add("TOPOLOGICAL ANALYSIS")
            LogFile.Add("")
        End If
        ' Each node starts without pressure, calculable and untested. A type-1 item that is not
        ' ignored starts with HasPressure True, and PropagatePressureFlag spreads pressure outward
        ' from these starting items.
        For Each obj1 In Nodes
            inode = obj1
            inode.HasPressure = False
            inode.CanCalc = True
            inode.TestDone = False
            Select Case obj1.ItemType
                Case 3 'Tee
                    inode.IsTear = False
                    Ttee = obj1
                    Ttee.QrDamp = False
                Case 7 'Source
                    inode.IsTear = False
                Case 1 'Tank
                    inode.DoneIter = False
                    If inode.Ignored = 1 Then inode.HasPressure = False Else inode.HasPressure = True
            End Select
            inode = Nothing
        Next obj1
        ' Each pipe gets a starting GuessFlow of 1.0 and GuessMw of 25.0 for the first equation
        ' build. Its TestFlow and PresProp at both ends are set to -32767, the value later tests
        ' treat as not yet set.
        For Each Pipe In Pipes
            With Pipe
                .TearLocked = False
                .IsTear = False
                .TestDone = False
                .HasPressure = False
                .CanCalc = True
                .GuessFlow = 1.0
                .GuessMw = 25.0
                InitP = .SegRes
                For ii = 0 To 1
                    InitP.TestFlow(ii) = -32767.0#
                    InitP.PresProp(ii) = -32767.0#
                Next ii
                'Set Pressure to INITIAL PRESSURE.
                InitP.Pguess = InitPres
            End With
        Next Pipe
        '
        'Build a dictionary version of the equivalent collection consisting of
        'nodes that excludes any nodes that have no better than an extrapolated
        'pressure.
        TempItems = New Collections.Generic.Dictionary(Of String, IUnitOp)
        ' Nodes are added first, then pipes, all keyed by Key; Dictionary.Add throws on a
        ' duplicate key, and under Resume Next that Add is skipped.
        For Each obj1 In Nodes
            TempItems.Add(obj1.Key, obj1)
        Next obj1
        For Each obj1 In Pipes
            TempItems.Add(obj1.Key, obj1)
        Next obj1
        '
        For Ncode = 0 To TempItems.Count - 1
            obj1 = TempItems.Values(Ncode)
            ' Pressure flags are propagated in insertion order before any item is judged
            ' calculable.
            If obj1 IsNot Nothing Then obj1.PropagatePressureFlag()
        Next Ncode
        ' Walking backward means removing an item does not shift the indexes still to be visited.
        ' Whatever still lacks pressure becomes non-calculable and leaves the working set.
        For Ncode = TempItems.Count - 1 To 0 Step -1
            obj1 = TempItems.Values(Ncode)
            inode = obj1
            inode.CanCalc = inode.HasPressure
            If inode.CanCalc = False Then TempItems.Remove(inode.Key)
            inode = Nothing
        Next Ncode
        ' The outer loop reruns pruning and the provisional solve whenever the last pass dropped
        ' near-zero-flow pipes, because their removal can strand neighbours.
        Do
            ' Pruning repeats until a full pass removes nothing (RtnCode = 0), since each removal
            ' clears CanCalc and can make a neighbour fail on the next pass. For example, a type-3
            ' item losing one of three pipes still keeps two, but losing a second leaves one, and
            ' it is then removed.
            Do
                ' Cancellation is checked on each pruning pass; jumping out with Active False
                ' gives a result of -1.
                If Active = False Then GoTo EndFunction
                RtnCode = 0
                For Ncode = TempItems.Count - 1 To 0 Step -1
                    obj1 = TempItems.Values(Ncode)
                    Cooperate()
                    With obj1
                        If .CanCalc Then
                            Select Case obj1.ItemType
                                ' Type 4/5 items are dropped if their first connection is empty,
                                ' if ReallyIgnored reports them ignored, or if any connection is
                                ' ignored or already non-calculable.
                                Case 4, 5 'Sink or Source
                                    If .ConObject(0) Is Nothing Then
                                        .CanCalc = False
                                        TempItems.Remove(.Key)
                                        RtnCode = RtnCode + 1
                                    Else
                                        If ReallyIgnored(obj1) = 1 Then
                                            .CanCalc = False
                                            TempItems.Remove(.Key)
                                            RtnCode = RtnCode + 1
                                        Else
                                            NCon = .ConCount
                                            For IT = 1 To NCon
                                                ConItem1 = .ConObject(IT - 1)
                                                If ConItem1.Ignored = 1 Or (Not ConItem1.CanCalc) Then
                                                    .CanCalc = False
                                                    TempItems.Remove(.Key)
                                                    RtnCode = RtnCode + 1
                                                    Exit For
                                                End If
                                            Next IT
                                        End If
                                    End If
                                ' Type 3/7 items survive only with at least two connected items
                                ' that are still calculable; fewer cannot carry flow through them.
                                Case 3, 7 'Tee and source
                                    If .Ignored = 1 Then
                                        .CanCalc = False
                                        TempItems.Remove(.Key)
                                        RtnCode = RtnCode + 1
                                    Else
                                        'ignore unit-ops unit connected to only one
                                        'pipe or unit-op that cannot be included in
                                        'initial solution
                                        NumDone = 0
                                        For IT = 1 To .ConCount
                                            ConItem1 = .ConObject(IT - 1)
                                            If ConItem1 IsNot Nothing Then
                                                If ConItem1.CanCalc Then NumDone = NumDone + 1
                                            End If
                                        Next IT
                                        If NumDone < 2 Then
                                            .CanCalc = False
                                            TempItems.Remove(.Key)
                                            RtnCode = RtnCode + 1
                                        End If
                                    End If
                                ' Any other item is dropped on its first empty connection, or on
                                ' the first connection that ReallyIgnored marks ignored or that
                                ' can no longer be calculated.
                                Case Else
                                    If .Ignored = 1 Then
                                        .CanCalc = False
                                        TempItems.Remove(.Key)
                                        RtnCode = RtnCode + 1
                                    Else
                                        For IT = 1 To .ConCount
                                            ConItem1 = .ConObject(IT - 1)
                                            If ConItem1 Is Nothing Then
                                                .CanCalc = False
                                                TempItems.Remove(.Key)
                                                RtnCode = RtnCode + 1
                                                Exit For
                                            End If
                                            If ReallyIgnored(ConItem1) = 1 Or (Not ConItem1.CanCalc) Then
                                                .CanCalc = False
                                                TempItems.Remove(.Key)
                                                RtnCode = RtnCode + 1
                                                Exit For
                                            End If
                                        Next IT
                                    End If
                            End Select
                        End If
                    End With
                Next Ncode
            Loop While RtnCode <> 0
            ' Seq numbers every surviving item 0..N-1 and indexes XLast. SeqNode counts separately
            ' within TempItems1 (types other than 0 and 1) and within coll (type 0); type-1 items
            ' get only Seq.
            TempItems1 = New Collections.Generic.Dictionary(Of String, IUnitOp)
            coll = New Collections.Generic.Dictionary(Of String, IUnitOp)
            N = 0 '==water eqn index
            NBr = 0
            NP = 0 '==Pipes count
            For Ncode = 0 To TempItems.Count - 1
                obj1 = TempItems.Values(Ncode)
                obj1.Seq = N
                N = N + 1
                If obj1.ItemType <> 0 And obj1.ItemType <> 1 Then
                    obj1.SeqNode = NBr
                    TempItems1.Add(obj1.Key, obj1)
                    NBr = NBr + 1
                ElseIf obj1.ItemType <> 1 Then
                    obj1.SeqNode = NP
                    coll.Add(obj1.Key, obj1)
                    NP = NP + 1
                End If
            Next Ncode
            ' There are 25 fixed passes. Each pass builds and solves the balance, writes the
            ' provisional flows and pressures onto the pipes, then solves the second system for
            ' GuessMw; the next pass rebuilds from the values written here.
            For SolveLoop1 = 1 To 25
                NDim = 3 * TempItems.Count
                ReDim AMEBalance(NDim - 1)
                ReDim XBalance(TempItems.Count - 1)
                ReDim XLast(TempItems.Count - 1)
                DumbUser = False
                SolveLoop4 = 0
                ' If the first solve fails (returns 0), DumbUser is set and the equations are
                ' rebuilt and solved again. On that second attempt the Else branch clears DumbUser
                ' whatever the result, so the loop stops there. The warning is posted only on the
                ' first of the 25 passes.
                Do
                    SolveLoop4 = SolveLoop4 + 1
                    '...Build mass balance equations
                    NDim = TempItems.Count
                    ReDim AMEBalance(3 * NDim - 1)
                    ReDim XBalance(NDim - 1)
                    ReDim XLast(NDim - 1)
                    NEqn = 0
                    ' ZeroSourceKludge is reset before each build so every coefficient pass starts
                    ' from the same value.
                    ZeroSourceKludge = 0.00000001
                    For SolveLoop5 = 0 To TempItems.Count - 1
                        obj1 = TempItems.Values(SolveLoop5)
                        Cooperate()
                        obj1.SetEquationCoefficients(NEqn, AMEBalance, XBalance)
                    Next SolveLoop5
                    ' AMEBalance is trimmed to the NEqn entries left after the coefficient calls
                    ' before it is handed to the solver.
                    ReDim Preserve AMEBalance(NEqn - 1)
                    ' The first elements are passed so the solver works on the whole arrays; NDim
                    ' unknowns are solved into XLast.
                    If SolveLinearEquations(NEqn, NDim, AMEBalance(0), XBalance(0), XLast(0), 1) = 0 And DumbUser = False Then
                        DumbUser = True
                        If SolveLoop1 = 1 Then MessageUpdate(2, "Loop", "Unable To Initialise With User Estimates In Scenario '" & Trim(Scenarios.Active.itemName) & "'")
                    Else
                        DumbUser = False
                    End If  '...error message for bad initial values
                Loop Until (DumbUser = False Or SolveLoop4 = 3)
                If SolveLoop4 = 3 Then
                    Found = False
                    GoTo EndFunction
                End If  'bad user initial pressure values

                '...Set pipe pressures and flows from XLast
                N = 0
                ' XLast at a pipe's Seq is read as its flow, and at a node's Seq as a pressure.
                ' GuessFlow is relaxed by averaging, so an old 1.0 and a solved 3.0 give 2.0. Both
                ' TestFlow ends take the solved flow, and Pguess is the mean of the values at the
                ' two end items.
                For SolveLoop6 = 0 To TempItems.Count - 1
                    obj1 = TempItems.Values(SolveLoop6)
                    If obj1.ItemType = 0 Then
                        Pipe = obj1
                        Pipe.GuessFlow = 0.5 * (XLast(Pipe.Seq) + Pipe.GuessFlow)
                        InitP = Pipe.SegRes
                        InitP.TestFlow(0) = XLast(Pipe.Seq)
                        InitP.TestFlow(1) = XLast(Pipe.Seq)
                        ConItem1 = Pipe.ConObject(0)
                        ConItem2 = Pipe.ConObject(1)
                        InitP.Pguess = 0.5 * (XLast(ConItem1.Seq) + XLast(ConItem2.Seq))
                    End If
                    N = N + 1
                Next SolveLoop6
                ' The GuessMw system is sized at three entries per pipe and two unknowns per
                ' TempItems1 item, then trimmed to the counts the coefficient calls leave in NEqn
                ' and NDim.
                ReDim AMETear(3 * coll.Count - 1)
                ReDim XTear(2 * TempItems1.Count - 1)
                ReDim XTearSoln(2 * TempItems1.Count - 1)
                NDim = 0
                NEqn = 0
                For SolveLoop6 = 0 To TempItems.Count - 1
                    obj1 = TempItems.Values(SolveLoop6)
                    Cooperate()
                    obj1.SetMwEquationCoefficients(NDim, NEqn, AMETear, XTear)
                Next SolveLoop6
                ReDim Preserve AMETear(NEqn - 1)
                ReDim Preserve XTear(NDim - 1)
                ReDim Preserve XTearSoln(NDim - 1)
                ' GuessMw is updated only when the solve returns 1. Each pipe reads its value at
                ' its SeqNode, its position in coll.
                If SolveLinearEquations(NEqn, NDim, AMETear(0), XTear(0), XTearSoln(0), 1) = 1 Then
                    N = 0
                    For NTear = 0 To coll.Count - 1
                        Pipe = coll.Values(NTear)
                        Pipe.GuessMw = XTearSoln(Pipe.SeqNode)
                        N = N + 1
                    Next NTear
                End If
            Next SolveLoop1
            XLast = Nothing
            XBalance = Nothing
            AMEBalance = Nothing
            XTearSoln = Nothing
            XTear = Nothing
            AMETear = Nothing
            NNzero = 0
            ' Pipes whose provisional flow magnitude is under 1e-10 have their TestFlow reset to
            ' -32767, become non-calculable and are removed. NNzero counts them so the outer loop
            ' prunes and solves again.
            For Ncode = TempItems.Count - 1 To 0 Step -1
                obj1 = TempItems.Values(Ncode)
                objitem = obj1
                If obj1.ItemType = 0 Then 'A Pipe
                    Pipe = obj1
                    PipeVessel = Pipe.SegRes
                    If Math.Abs(PipeVessel.TestFlow(0)) < 0.0000000001 Then
                        PipeVessel.TestFlow(0) = -32767.0#
                        PipeVessel.TestFlow(1) = -32767.0#
                        NNzero = NNzero + 1
                        Pipe.CanCalc = False
                        TempItems.Remove(objitem.Key)
                    End If
                End If
                objitem = Nothing
            Next Ncode
        Loop While NNzero <> 0
        CalcSeq = Nothing
        CalcSeq = New Collection()
        TearNodes = Nothing
        TearNodes = New Collection()
        TearPipes = Nothing
        TearPipes = New Collection()
        HoldItems = Nothing
        HoldItems = New Collections.Generic.Dictionary(Of String, IUnitOp)
        ' Sequencing is seeded here. Types 4/5 go straight into CalcSeq with SeqList 0, and type-1
        ' items go into HoldItems with SeqList 1; both are marked TestDone so their neighbours can
        ' attach to them.
        For Ncode = TempItems.Count - 1 To 0 Step -1
            obj1 = TempItems.Values(Ncode)
            With obj1
                If .ItemType = 4 Or .ItemType = 5 Then '...find sources and sinks
                    .TestDone = True
                    .SeqList = 0
                    CalcSeq.Add(obj1, .Key)
                    TempItems.Remove(.Key)
                End If
                If .ItemType = 1 Then
                    .TestDone = True
                    .SeqList = 1
                    HoldItems.Add(.Key, obj1)
                    TempItems.Remove(.Key)
                End If
            End With
        Next Ncode
        Found1 = False
        '...Set solution sequence of node internal pressures
        Do
            RtnCode = 0
            For SolveLoop2 = TempItems.Count - 1 To 0 Step -1
                obj1 = TempItems.Values(SolveLoop2)
                Cooperate()
                With obj1
                    NCon = .ConCount
                    ' Items other than type 3/7 are placed on their first TestDone connection, and
                    ' then their BalEnd is set from that connection.
                    If .ItemType <> 3 And .ItemType <> 7 Then        'ignore tees and sources for now
                        For SolveLoop3 = 1 To NCon
                            ConIdx = SolveLoop3 - 1
                            ConItem1 = .ConObject(ConIdx)
                            If ConItem1.TestDone Then
                                If ConItem1.SeqList = 0 Then
                                    CalcSeq.Add(obj1, .Key)
                                Else
                                    HoldItems.Add(.Key, obj1)
                                End If
                                obj1.SeqList = ConItem1.SeqList
                                TempItems.Remove(.Key)
                                RtnCode = RtnCode + 1
                                .TestDone = True
                                ' BalEnd follows the sign of the provisional flow: TestFlow(0) >=
                                ' 0 gives 1, so 0 flow also gives 1, while -2.5 gives 0.
                                If .ItemType = 0 Then     'set working direction according
                                    'to provisional solution
                                    Pipe = obj1
                                    If Pipe.SegRes.TestFlow(0) >= 0.0# Then
                                        Pipe.BalEnd = 1
                                    Else
                                        Pipe.BalEnd = 0
                                    End If
                                Else
                                    ' For a node, the connecting pipe's flow decides BalEnd. In
                                    ' list 0 it is 1 when obj1(ConIdx) is 1 with positive flow, or
                                    ' 0 with negative flow. In list 1 the pipe's ConIndex entry is
                                    ' used. A flow still at -32767 leaves BalEnd unchanged.
                                    Pipe = obj1.ConObject(ConIdx)
                                    PipeVessel = Pipe.SegRes
                                    If obj1.SeqList = 0 Then
                                        If (obj1(ConIdx) = 1 And PipeVessel.TestFlow(0) > 0.0) Or (obj1(ConIdx) = 0 And PipeVessel.TestFlow(0) < 0.0) Then
                                            .BalEnd = 1
                                        Else
                                            .BalEnd = 0
                                        End If
                                    Else
                                        If PipeVessel.TestFlow(0) > 0.0 Then
                                            .BalEnd = Pipe.ConIndex(0)
                                        ElseIf PipeVessel.TestFlow(0) <> -32767.0# Then
                                            .BalEnd = Pipe.ConIndex(1)
                                        End If
                                    End If
                                End If
                                Exit For
                            End If
                        Next SolveLoop3
                    Else          'Unit operation is a tee or source
                        ' Type 3/7 items are handled by how many calculable connections they have.
                        NumDone = 0
                        For NTear = 1 To NCon
                            ConItem1 = .ConObject(NTear - 1)
                            If ConItem1 IsNot Nothing Then
                                If ConItem1.CanCalc Then NumDone = NumDone + 1
                            End If
                        Next NTear
                        ' With exactly two calculable connections, the item is placed like a plain
                        ' node on its first TestDone slot. BestEnd is the first slot that is empty
                        ' or non-calculable. BalEnd is then the first other slot whose flow
                        ' leaves, where obj1(slot)=0 needs positive flow and 1 needs negative
                        ' flow.
                        If NumDone = 2 Then       'Special case of tee/source connected to two pipes which can
                            'be solved before other node&pipe values are known
                            For NTear = 0 To 2
                                ConItem1 = .ConObject(NTear)
                                If ConItem1 IsNot Nothing Then
                                    If ConItem1.TestDone Then
                                        If ConItem1.SeqList = 0 Then
                                            CalcSeq.Add(obj1, .Key)
                                        Else
                                            HoldItems.Add(.Key, obj1)
                                        End If
                                        obj1.SeqList = ConItem1.SeqList
                                        TempItems.Remove(.Key)
                                        RtnCode = RtnCode + 1
                                        obj1.TestDone = True
                                        Exit For
                                    End If
                                End If
                            Next NTear
                            '...find BalEnd of tee/source...
                            If obj1.TestDone = True Then
                                For NTear = 0 To 2
                                    Pipe = .ConObject(NTear)
                                    If Pipe IsNot Nothing Then
                                        PipeVessel = Pipe.SegRes
                                        If Pipe.CanCalc = False Then
                                            BestEnd = NTear
                                            Exit For
                                        End If
                                    Else
                                        BestEnd = NTear
                                        Exit For
                                    End If
                                Next NTear
                                For NTear = 0 To 2
                                    If NTear <> BestEnd Then
                                        Pipe = .ConObject(NTear)
                                        If Pipe IsNot Nothing Then
                                            PipeVessel = Pipe.SegRes
                                            If obj1(NTear) = 0 And PipeVessel.TestFlow(0) > 0.0 Then
                                                .BalEnd = NTear
                                                Exit For
                                            ElseIf obj1(NTear) = 1 And PipeVessel.TestFlow(0) < 0.0 Then
                                                .BalEnd = NTear
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next NTear
                            End If
                        Else    'Unit op is a tee or Source
                            ' Otherwise each calculable pipe is sorted by provisional flow into
                            ' entering (p2/I2, counted by NumDone) or leaving (p1/I1, counted by
                            ' NBiggest). LH counts entering pipes already TestDone.
                            LH = 0
                            NumDone = 0
                            NBiggest = 0
                            n1B = 0
                            NtearTempT = 0
                            For NTear = 0 To 2
                                Pipe = .ConObject(NTear)
                                If Pipe IsNot Nothing Then
                                    If Pipe.CanCalc Then
                                        PipeVessel = Pipe.SegRes
                                        '...find pipe whose flow always enters unit-op
                                        If (obj1(NTear) = 1 And PipeVessel.TestFlow(1) > 0.0) Or (obj1(NTear) = 0 And PipeVessel.TestFlow(0) < 0.0) Then
                                            NumDone = NumDone + 1
                                            p2(NtearTempT) = Pipe
                                            I2(NtearTempT) = NTear
                                            NtearTempT = NtearTempT + 1
                                            If Pipe.TestDone Then LH = LH + 1
                                        Else
                                            NBiggest = NBiggest + 1
                                            p1(n1B) = Pipe
                                            I1(n1B) = NTear
                                            n1B = n1B + 1
                                        End If
                                    End If
                                End If
                            Next NTear
                            ' With two entering pipes, the item is placed only when both are
                            ' already sequenced. For example, with slots 0 and 2 entering and slot
                            ' 1 leaving, InEnd is 0, TearEnd is 2 and BalEnd is 1.
                            If NumDone = 2 Then       'set BalEnd of tee
                                If LH = 2 Then
                                    CalcSeq.Add(obj1, .Key)
                                    obj1.SeqList = 0
                                    TempItems.Remove(.Key)
                                    RtnCode = RtnCode + 1
                                    .TestDone = True
                                    .TearEnd = I2(1)
                                    .BalEnd = I1(0)
                                    .InEnd = I2(0)
                                End If
                            Else                            'possible solution loops
                                ' With one entering pipe, and only after a pass has stalled
                                ' (Found1), the item becomes a tear node once that pipe is
                                ' sequenced. TearEnd and BalEnd take the two leaving slots, and
                                ' InEnd takes the entering one.
                                If NumDone = 1 And Found1 Then
                                    If LH = 1 Then            'choose tear in pipes with smallest flow error
                                        CalcSeq.Add(obj1, .Key)
                                        obj1.SeqList = 0
                                        TempItems.Remove(.Key)
                                        RtnCode = RtnCode + 1
                                        .TestDone = True
                                        TearNodes.Add(obj1, .Key)
                                        .IsTear = True
                                        .TearEnd = I1(0)
                                        .BalEnd = I1(1)
                                        .InEnd = I2(0)
                                        TearFound = False
                                        ' The first leaving pipe whose Estimate is neither -32767
                                        ' nor 0 becomes the tear pipe and takes that Estimate as
                                        ' its flow. TearPipes is keyed by the node's key, giving
                                        ' one tear pipe per tear node.
                                        For NTear = 0 To 1
                                            If Not (p1(NTear).SegRes.Estimate = -32767.0#) And Not (p1(NTear).SegRes.Estimate = 0.0#) Then
                                                Pipe = p1(NTear)
                                                PipeVessel = Pipe.SegRes
                                                TearPipes.Add(Pipe, obj1.Key)
                                                p1(NTear).IsTear = True
                                                PipeVessel.TestFlow(0) = PipeVessel.Estimate
                                                PipeVessel.TestFlow(1) = PipeVessel.Estimate
                                                TearFound = True
                                                Exit For
                                            End If
                                        Next NTear
                                        ' Without a usable estimate, the pipe with the smaller dL
                                        ' wins if its CannotTear is 0; for example dL1 = 120 and
                                        ' dL2 = 80 picks p1(1). On a tie or a blocked choice,
                                        ' p1(0) is taken if its TestFlow(0) is larger and
                                        ' CannotTear is 0; otherwise the final fallback takes
                                        ' p1(1).
                                        If Not TearFound Then
                                            With p1(0)
                                                dL1 = .Length + (.Koffset + .Kmultiply * 0.014) * .Internal / 0.014
                                            End With
                                            With p1(1)
                                                dL2 = .Length + (.Koffset + .Kmultiply * 0.014) * .Internal / 0.014
                                            End With
                                            If (dL1 < dL2) And (p1(0).SegRes.CannotTear = 0) Then
                                                Pipe = p1(0)
                                                TearPipes.Add(Pipe, obj1.Key)
                                                p1(0).IsTear = True
                                                TearFound = True
                                            ElseIf (dL2 < dL1) And (p1(1).SegRes.CannotTear = 0) Then
                                                Pipe = p1(1)
                                                TearPipes.Add(Pipe, obj1.Key)
                                                p1(1).IsTear = True
                                                TearFound = True
                                            Else
                                                dL1 = p1(0).SegRes.TestFlow(0)
                                                dL2 = p1(1).SegRes.TestFlow(0)
                                                If (dL1 > dL2) And (p1(0).SegRes.CannotTear = 0) Then
                                                    Pipe = p1(0)
                                                    TearPipes.Add(Pipe, obj1.Key)
                                                    p1(0).IsTear = True
                                                    TearFound = True
                                                Else
                                                    Pipe = p1(1)
                                                    TearPipes.Add(Pipe, obj1.Key)
                                                    p1(1).IsTear = True
                                                    TearFound = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            Next SolveLoop2
            ' The first pass that places nothing switches on tear selection and forces one more
            ' pass by setting RtnCode to -1.
            If RtnCode = 0 And Found1 = False Then
                Found1 = True
                RtnCode = -1
            End If
        Loop Until (RtnCode = 0 And Found1 = True)
        ' Items sequenced from type-1 roots are appended after every list-0 item, in reverse order
        ' of their placement.
        Dim sl As Integer = HoldItems.Count
        For SolveLoop1 = sl - 1 To 0 Step -1
            obj1 = HoldItems.Values(SolveLoop1)
            CalcSeq.Add(obj1, obj1.Key)
        Next SolveLoop1
        HoldItems.Clear()
        HoldItems = Nothing
        ' Type-1 items whose first connection cannot be calculated are taken out of the sequence.
        For Each obj1 In CalcSeq
            If obj1.ItemType = 1 Then                 'tank
                If obj1.ConObject(0).CanCalc = False Then
                    CalcSeq.Remove(obj1.Key)
                End If
            End If
        Next obj1
        ' Found records whether any type-1 item remains; without one, the function ends here and
        ' returns -2.
        Found = False
        For Each obj1 In CalcSeq
            If obj1.ItemType = 1 Then
                Found = True
                Exit For
            End If
        Next obj1
        If Not Found Then
            GoTo EndFunction   'calc sequence set
        Else
            EchoSequenceToTrace()
            EchoSequenceToLog()
            ' PresSeq holds the same items as CalcSeq under the same keys, in reverse order.
            PresSeq = Nothing
            PresSeq = New Collection()
            For SolveLoop5 = CalcSeq.Count To 1 Step -1
                PresSeq.Add(CalcSeq(SolveLoop5), CalcSeq(SolveLoop5).Key)
            Next SolveLoop5
            'Establish if machinery has actually got a job to do
            AnyCannotIgnoreSources = True
            For Each obj1 In CalcSeq
                If obj1.ItemType = 5 Or obj1.ItemType = 4 Then
                    If obj1.SourceData.MassFlow > 0.0# Then AnyCannotIgnoreSources = False
                End If
            Next obj1
            If AnyCannotIgnoreSources = True Then GoTo EndFunction

            ' Unless the separator analysis returns -1, LoopSeps is zeroed when vle is 0 and no
            ' pipe has a VleMethod above 0.
            RtnCode = AnalyseSeparatorsInLoops(LoopSeps)
            If Not RtnCode = -1 Then
                vleUse = True
                If Not vle = 0 Then
                    vleUse = False
                Else
                    For Each Pipe In Pipes
                        'VleMethod
                        If Pipe.VleMethod > 0 Then
                            vleUse = False
                            Exit For
                        End If
                    Next Pipe
                End If
                If vleUse Then LoopSeps = 0
            End If
            If TearPipes.Count > 0 And EchoTears Then
                EchoTearsToTrace()
                EchoTearsToMessages()
            End If
            ' Each source's node object has its FlowPath cleared and released, so
            ' DetermineFlowPath starts from empty paths.
            For Each CurrentSource In Nodes.Sources
                'Nodes can now accurately "know" what ROOT SOURCES are tributary to them.
                'Such physical insight must be born by nodes not pipes
                If CurrentSource.NodeObject.SourceData.FlowPath IsNot Nothing Then
                    CurrentSource.NodeObject.SourceData.FlowPath.Clear()
                    CurrentSource.NodeObject.SourceData.FlowPath = Nothing
                End If
                Cooperate()
            Next CurrentSource
            ' The flow path is built only in mode 2 and only when no tear node was needed.
            If TearNodes.Count > 0 Or iMode <> 2 Then GoTo EndFunction
            DetermineFlowPath()
        End If
EndFunction:
        ' gblCannotIgnore is cleared on every exit, since all exits pass through this label. The
        ' checks run in order, so cancellation (-1) takes precedence over -2 and -3.
        gblCannotIgnore = False
        If Active = False Then
            SimultaneousAnalyse = -1
        ElseIf Found = False Then
            SimultaneousAnalyse = -2
        ElseIf AnyCannotIgnoreSources = True Then
            SimultaneousAnalyse = -3
        Else
            SimultaneousAnalyse = TearNodes.Count
        End If
        Cooperate()
    End Function

    ''' <summary>
    ''' For types 4/5, a CalcIgnoredSources of 1 makes every such source count as not ignored (0);
    ''' otherwise the source's SourceData.Ignored flag decides. All other types return their own
    ''' Ignored value, and callers compare the result with 1.
    ''' </summary>
    Friend Function ReallyIgnored(ByRef UnitOp As IUnitOp) As Integer
        On Error Resume Next
        Select Case UnitOp.ItemType
            Case 4, 5 'Unit source, variable source
                If CalcIgnoredSources = 1 Then
                    ReallyIgnored = 0
                Else
                    ReallyIgnored = UnitOp.SourceData.Ignored
                End If
            Case Else
                ReallyIgnored = UnitOp.Ignored
        End Select
    End Function

    ''' <summary>
    ''' Runs only when tracesequence is set. It writes a header, then one line per CalcSeq item: a
    ''' three-digit position followed directly by the item's ViewName, so item 7 starts with "007".
    ''' </summary>
    Private Sub EchoSequenceToTrace()
        On Error Resume Next
        Dim i As Integer
        Dim UnitOp As IUnitOp
        Dim StrText As String
        If Not tracesequence Then Exit Sub
        StrText = "Calculation Sequence For Scenario " & Scenarios.Active.itemName
        TraceUpdate(StrText)
        For i = 1 To CalcSeq.Count
            UnitOp = CalcSeq(i)
            StrText = String.Format("{0:000}", i) & UnitOp.ViewName
            TraceUpdate(StrText)
        Next i
    End Sub

    ''' <summary>
    ''' Writes three trace lines per tear pipe: the provisional flow in kgmole/hr, the same flow
    ''' times 2.2046 in lbmole/hr (10.000 shows as 22.046), and the pipe's ViewName.
    ''' </summary>
    Private Sub EchoTearsToTrace()
        On Error Resume Next
        Dim StrText As String
        Dim pipe As clsPipe
        StrText = "Tear Pipes For Scenario " & Scenarios.Active.itemName
        TraceUpdate(StrText)
        For Each pipe In TearPipes
            StrText = Pad(pipe.ViewName) & " : Estimated Flow = " & String.Format("{0:0.000}", pipe.SegRes.TestFlow(0)) & " kgmole/hr"
            TraceUpdate(StrText)
            StrText = Pad(pipe.ViewName) & " : Estimated Flow = " & String.Format("{0:0.000}", pipe.SegRes.TestFlow(0) * 2.2046) & " lbmole/hr"
            TraceUpdate(StrText)
            StrText = pipe.ViewName
            TraceUpdate(StrText)
        Next pipe
    End Sub

    ''' <summary>
    ''' Posts a header and then one line per tear pipe. When LoopMethod is 2, only the pipe name is
    ''' shown; otherwise Units 0 shows kgmole/hr to two decimals and other units show lbmole/hr to
    ''' three. The local variables swap roles between branches, but every call passes 2, "Loop",
    ''' then the text.
    ''' </summary>
    Private Sub EchoTearsToMessages()
        On Error Resume Next
        Dim LH As Short
        Dim Ltotal, StrText As String
        Dim pipe As clsPipe
        LH = 2
        Ltotal = "Loop"
        StrText = "Tear Objects For Scenario '" & Trim(Scenarios.Active.itemName) & "'"
        MessageUpdate(LH, Ltotal, StrText)
        For Each pipe In TearPipes
            If LoopMethod <> 2 Then
                If (Preferences.Units = 0) Then
                    LH = 2
                    StrText = "Loop"
                    Ltotal = pipe.ViewName & " : Estimated Flow = " & String.Format("{0:0.00}", pipe.SegRes.TestFlow(0)) & " kgmole/hr"
                    MessageUpdate(LH, StrText, Ltotal)
                Else
                    LH = 2
                    Ltotal = "Loop"
                    StrText = pipe.ViewName & " : Estimated Flow = " & String.Format("{0:0.000}", pipe.SegRes.TestFlow(0) * 2.2046) & " lbmole/hr"
                    MessageUpdate(LH, Ltotal, StrText)
                End If
            Else
                LH = 2
                StrText = "Loop"
                Ltotal = pipe.ViewName
                MessageUpdate(LH, StrText, Ltotal)
            End If
        Next pipe
    End Sub
End Class
