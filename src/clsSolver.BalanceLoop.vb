' Evaluates a flow network for one set of tear-pipe molar flows x, returning 1 when every unit
' balances, -1 with a Penalty when it cannot, and -2 as soon as Active turns False. Pipe flows are
' first reset to the sentinel -32767 and tear pipes are seeded from x. Known flows are then pushed
' through the connections until a pass assigns nothing new. With LoopWithSeparators the units in
' CalcSeq are then balanced directly; otherwise tip flow direction is checked, units are balanced
' in repeated passes while NewSeq records the order they succeeded in, and stuck tees get a
' guessed pipe state that is later compared with the result. DidRecycle, NastyJacobian,
' CausedRecycle and NewSeq are shared solver state that this method sets.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class clsSolver

    ''' <summary>
    ''' x holds one molar flow per tear pipe, with x(i) feeding TearPipes(i + 1) because the
    ''' collection is 1-based; Penalty is reset here and accumulated for the caller.
    ''' </summary>
    Public Function BalanceLoop(ByRef x() As Double, ByRef Penalty As Double) As Short

        ' A runtime error skips to the next statement instead of leaving, so a failing assignment
        ' leaves the previous value in place and the code carries on with it.
        On Error Resume Next

        ' 0 is returned if no later branch sets a result.
        BalanceLoop = 0
        Penalty = 0
        HeatBalIter = 1

        Dim Pipe As clsPipe

        Dim i As Integer
        Dim c As Integer
        Dim OK As Boolean
        Dim iConObj As Integer
        Dim j As Integer
        Dim FlowCheck As Double
        Dim N As Integer
        Dim Array1() As Double
        Dim Array2() As Double
        Dim Diff As Double
        Dim Balanced() As Boolean
        Dim Index As Short
        Dim T2 As Short
        Dim NGood As Integer

        Dim TempUnit As IUnitOp

        Dim VarField As Integer
        Dim SR As clsSegRes
        Dim NoUnknown As Short
        Dim FlowRatio As Double
        Dim FixedPipes As Collection
        Dim desc As String
        Dim Severity As Enums.fntMsgType

        ' Two strategies: propagate MolarFlow directly and call Balance(False), or propagate
        ' per-end TestFlow values and call Balance(True).
        If LoopWithSeparators = True Then

            ' Balanced(i) tracks CalcSeq.Item(i + 1), so a unit that balanced in an earlier pass
            ' is not balanced again.
            ReDim Balanced(CalcSeq.Count - 1)
            For i = 0 To CalcSeq.Count - 1
                Balanced(i) = False
            Next

            For Each Pipe In Pipes
                Pipe.NoErase = False
                If Pipe.CanCalc Then
                    SR = Pipe.SegRes
                    ' -32767 marks an unknown flow; the propagation below only fills pipes still
                    ' holding it.
                    SR.MolarFlow = -32767
                    For i = 0 To 1
                        SR.Phase(i, 0).Composition.Clear()
                    Next
                End If
            Next

            ' N is the upper bound of x, so N + 1 tear pipes are seeded.
            N = UBound(x)

            For i = 0 To N
                With (TearPipes(i + 1)).SegRes
                    ' A zero entry is replaced by 0.00001, e.g. x(0) = 0 gives TearPipes(1) a flow
                    ' of 0.00001 rather than 0.
                    If x(i) = 0 Then
                        .MolarFlow = 0.00001
                    Else
                        .MolarFlow = x(i)
                    End If
                End With

            Next

            j = 0
            ' Repeats until a pass assigns no flows. Only flows still at -32767 are set, so known
            ' flows are never changed.
            Do
                j = NGood
                NGood = 0

                For Each Pipe In Pipes

                    If Active = False Then
                        BalanceLoop = -2
                        Exit Function
                    End If

                    If Pipe.CanCalc Then

                        If Pipe.SegRes.MolarFlow <> -32767 Then

                            ' Each pipe has two ends, 0 and 1, each joined to a connection object
                            ' whose ConObject list holds the pipes meeting there.
                            For iConObj = 0 To 1

                                NoUnknown = 0
                                With Pipe.ConObject(iConObj)
                                    For i = 0 To .ConCount - 1
                                        If Not .ConObject(i) Is Nothing Then
                                            If .ConObject(i).CanCalc Then
                                                NoUnknown = NoUnknown + 1
                                            End If
                                        End If
                                    Next
                                End With

                                ' A count of 2 means only this pipe and one other calculable pipe
                                ' meet at the node, so the other's flow follows from this one;
                                ' nodes with three or more calculable pipes are not resolved here.
                                If NoUnknown = 2 Then
                                    For i = 0 To Pipe.ConObject(iConObj).ConCount - 1
                                        If Not Pipe.ConObject(iConObj).ConObject(i) Is Nothing Then
                                            If Pipe.ConObject(iConObj).ConObject(i).CanCalc Then
                                                FlowRatio = 1
                                                ' When the node's entry i equals iConObj, the other
                                                ' pipe meets the node by the same end number, so its
                                                ' positive direction is opposite: e.g. both attached
                                                ' by end 1 with this flow 5 gives the other -5.
                                                If Pipe.ConObject(iConObj)(i) = iConObj Then
                                                    FlowRatio = -1
                                                End If

                                                ' This pipe is counted too, but its own flow is
                                                ' already known and so is never overwritten.
                                                If Pipe.ConObject(iConObj).ConObject(i).SegRes.MolarFlow _
                                                = -32767 Then
                                                    Pipe.ConObject(iConObj).ConObject(i).SegRes.MolarFlow = FlowRatio * Pipe.SegRes.MolarFlow
                                                    NGood = NGood + 1
                                                End If

                                            End If
                                        End If
                                    Next
                                End If

                            Next

                        End If

                    End If

                Next Pipe
            Loop Until NGood = 0

            NGood = 0
            ' NGood accumulates across passes; the loop ends when a whole pass balances nothing
            ' new (NGood = j).
            Do
                j = NGood

                If Active = False Then
                    BalanceLoop = -2
                    Exit Function
                End If

                For i = 0 To CalcSeq.Count - 1

                    If Active = False Then
                        BalanceLoop = -2
                        Exit Function
                    End If

                    If Balanced(i) = False Then
                        ' DidRecycle is cleared before each Balance call so only that unit's call
                        ' can set it.
                        DidRecycle = False
                        If CalcSeq.Item(i + 1).Balance(False) = 1 Then
                            Balanced(i) = True
                            NGood = NGood + 1
                        ElseIf DidRecycle = True Then
                            Penalty = Penalty + PenaltyCurrent
                            Exit For
                        End If
                    End If

                Next i

            Loop Until NGood = j

            ' A recycle takes precedence over an incomplete balance, and its message is only
            ' raised when not minimising.
            If DidRecycle = True Then
                BalanceLoop = -1
                CausedRecycle = True
                NastyJacobian = True
                If Minimisation = False Then
                    desc = "Recycle (Balance) At : " & Trim$(CalcSeq.Item(i + 1).ViewName)
                    Severity = Enums.fntMsgType.fntMessage
                    DiagnosticMessage(desc, Severity, EchoLoops, 1)
                End If
            ElseIf NGood <> CalcSeq.Count Then
                BalanceLoop = -1
                CausedRecycle = True
                NastyJacobian = True
                Penalty = 10000
            Else
                BalanceLoop = 1
            End If

        Else

            ' Here each pipe carries two test flows, one per end, both reset to the sentinel.
            For Each Pipe In Pipes
                Pipe.NoErase = False
                For i = 0 To 1
                    If Pipe.CanCalc Then
                        SR = Pipe.SegRes
                        SR.TestFlow(i) = -32767
                    End If
                Next
            Next

            N = UBound(x)

            For i = 0 To N
                With (TearPipes(i + 1)).SegRes
                    If x(i) = 0 Then
                        .MolarFlow = 0.00001
                    Else
                        .MolarFlow = x(i)
                    End If
                    ' Tear pipes get the same flow at both ends, so propagation can start from
                    ' either end.
                    .TestFlow(0) = .MolarFlow
                    .TestFlow(1) = .MolarFlow
                End With

            Next

            ' The TestBalanceLoop returns are summed per pass over CalcSeq, and a pass whose
            ' returns sum to 0 ends the propagation.
            Do
                If Active = False Then
                    BalanceLoop = -2
                    Exit Function
                End If
                NGood = 0
                For i = 1 To CalcSeq.Count
                    VarField = CalcSeq.Item(i).TestBalanceLoop
                    NGood = NGood + VarField
                Next i

            Loop Until NGood = 0

            Penalty = 0

            'Deal With Tips
            For Each TempUnit In PresSeq
                Cooperate()
                ' For a tip, TempUnit(0) gives the end of its pipe that touches the tip, and the
                ' test flow at that end is checked for direction.
                If TempUnit.ItemType = ObjectTypeConstants.objTip Then
                    Pipe = TempUnit.ConObject(0)
                    FlowCheck = Pipe.SegRes.TestFlow(TempUnit(0))

                    'Flow should be out of Pipe
                    If FlowCheck <> -32767 Then
                        ' A negative flow at end 1 or a positive flow at end 0 runs into the tip;
                        ' each such tip adds the absolute flow to Penalty, e.g. -2.5 at end 1 adds
                        ' 2.5.
                        If FlowCheck < 0 And TempUnit(0) = 1 Then
                            BalanceLoop = -1
                            Penalty = Penalty + Abs(FlowCheck)
                            NastyJacobian = True
                            desc = "Inflow For Tip '" & Trim$(TempUnit.ViewName) & "'"
                            Severity = Enums.fntMsgType.fntMessage
                            DiagnosticMessage(desc, Severity, 1, 1)
                        ElseIf FlowCheck > 0 And TempUnit(0) = 0 Then
                            BalanceLoop = -1
                            Penalty = Penalty + Abs(FlowCheck)
                            NastyJacobian = True
                            desc = "Inflow For Tip '" & Trim$(TempUnit.ViewName) & "'"
                            Severity = Enums.fntMsgType.fntMessage
                            DiagnosticMessage(desc, Severity, 1, 1)
                        End If
                    End If
                End If
            Next TempUnit

            ' Any tip inflow returns -1 here with the summed penalty, before the balancing below.
            If BalanceLoop = -1 Then
                CausedRecycle = True
                Exit Function
            End If

            For Each Pipe In Pipes
                SR = Pipe.SegRes
                For iConObj = 0 To 1
                    With SR.Phase(iConObj, 0).Composition
                        .Clear()
                    End With
                Next
            Next

            T2 = TearPipes.Count
            FixedPipes = New Collection

            ' Array1 and Array2 hold, per entry in FixedPipes, the guessed temperature and mass
            ' flow, sized by the tear-pipe count.
            ReDim Array1(T2 - 1)
            ReDim Array2(T2 - 1)
            Index = 0
            ' Index counts tips in CalcSeq; tips are left out of the completion test below and
            ' appended at the end.
            For Each TempUnit In CalcSeq
                If (TempUnit.ItemType = ObjectTypeConstants.objTip) Then
                    Index = Index + 1
                End If
            Next TempUnit

            For HeatBalIter = 1 To 1

                If HeatBalIter = 1 Then

                    ReDim Balanced(CalcSeq.Count - 1)
                    NewSeq = New Collection

                    ' Outer loop: balance everything possible, then unblock one stuck tee with a
                    ' guess, and repeat until every non-tip unit is in NewSeq.
                    Do
                        Do
                            ' j records NewSeq's size so the inner pass repeats until no new unit
                            ' balances.
                            j = NewSeq.Count
                            Cooperate()

                            For i = 0 To CalcSeq.Count - 1
                                If Balanced(i) = False Then
                                    If CalcSeq.Item(i + 1).Balance(True) = 1 Then
                                        Balanced(i) = True

                                        ' NewSeq keeps the order in which units first balanced.
                                        NewSeq.Add(CalcSeq.Item(i + 1))
                                    End If
                                End If

                                If Not Active Then
                                    BalanceLoop = -2
                                    Exit Function
                                End If
                            Next i
                        Loop Until j = NewSeq.Count

                        For i = 0 To CalcSeq.Count - 1
                            If Balanced(i) = False Then
                                If CalcSeq.Item(i + 1).ItemType = ObjectTypeConstants.objTee Then
                                    Dim tee As clsTee = CType(CalcSeq.Item(i + 1), clsTee)
                                    ' When Balance returns -1, the first connected pipe
                                    ' (connections 0 to 2) that is neither GoodPipe1 nor GoodPipe2
                                    ' receives a guess.
                                    If CalcSeq.Item(i + 1).Balance(True) = -1 Then
                                        j = 0
                                        Do
                                            If CalcSeq.Item(i + 1).ConObject(j) Is tee.GoodPipe1 = False And CalcSeq.Item(i + 1).ConObject(j) Is tee.GoodPipe2 = False Then
                                                Dim tempPlace As Integer = CInt(CalcSeq.Item(i + 1).ConIndex(j))
                                                With CalcSeq.Item(i + 1).ConObject(j).SegRes
                                                    ' The guess sets the pipe's temperature at its
                                                    ' tee-side end (ConIndex(j)) to 15, gives it
                                                    ' GoodPipe1's end-0 composition and flashes it at
                                                    ' that end's pressure to fill the phases.
                                                    .Temp(tempPlace) = 15
                                                    .Phase(tempPlace, 0).Composition.Copy(tee.GoodPipe1.SegRes.Phase(0, 0).Composition)
                                                    Call PTFlash(CalcSeq.Item(i + 1).ConObject(j).ViewName, VleMethod(CalcSeq.Item(i + 1).ConObject(j)), Enthalpy, .PresProp(CalcSeq.Item(i + 1).ConIndex(j)), .Temp(tempPlace), .Phase(tempPlace, 0), .Phase(tempPlace, 1), .Phase(tempPlace, 2), .Phase(tempPlace, 3), .Phase(tempPlace, 4))

                                                    ' The guess is recorded: Array1 gets 15 and Array2
                                                    ' the mass flow MolWt times MolarFlow, e.g. 18 times
                                                    ' 2 gives 36.
                                                    FixedPipes.Add(CalcSeq.Item(i + 1).ConObject(j))
                                                    Array2(FixedPipes.Count - 1) = .Phase(tempPlace, 0).Composition.MolWt * CalcSeq.Item(i + 1).ConObject(j).SegRes.MolarFlow
                                                    Array1(FixedPipes.Count - 1) = 15
                                                    ' Leaving the unit scan after one tee makes the
                                                    ' outer loop rebalance with the new guess before any
                                                    ' other tee is touched.
                                                    Exit For
                                                End With

                                            End If
                                            j = j + 1
                                        Loop While j <= 2
                                    End If
                                End If
                            End If
                        Next i

                    Loop Until CalcSeq.Count = NewSeq.Count + Index

                    ' Calculable tips are appended last, after all other units.
                    For i = 1 To CalcSeq.Count
                        If CalcSeq.Item(i).ItemType = ObjectTypeConstants.objTip And CalcSeq.Item(i).CanCalc = True Then
                            NewSeq.Add(CalcSeq.Item(i))
                        End If
                    Next
                Else
                    For i = 1 To NewSeq.Count
                        c = NewSeq.Item(i).Balance(True)
                        If Not Active = True Then
                            BalanceLoop = -2
                            Exit Function
                        End If
                    Next
                End If

                OK = True

                ' The guesses are checked against what balancing produced at each fixed pipe's
                ' BalEnd; the first mismatch stops the check.
                For i = 1 To FixedPipes.Count
                    ' Temperature must be within 0.01 of the guess.
                    If System.Math.Abs(Array1(i - 1) - FixedPipes(i).SegRes.Temp(FixedPipes(i).BalEnd)) > 0.01 Then
                        OK = False
                        Exit For
                    End If
                    ' A mass flow within 1 of the guess passes outright; otherwise the relative
                    ' difference in percent must be within MassTol.
                    If Math.Abs(Array2(i - 1) - FixedPipes(i).SegRes.MassFlow) < 1 Then
                    Else
                        ' The divisor is the computed mass flow, else the guess, else 1, so it is
                        ' never zero: guess 100 against computed 98 gives 2 / 98 * 100, about 2.04
                        ' percent.
                        If FixedPipes(i).SegRes.MassFlow <> 0 Then
                            Diff = FixedPipes(i).SegRes.MassFlow
                        ElseIf Array2(i - 1) <> 0 Then
                            Diff = Array2(i - 1)
                        Else
                            Diff = 1
                        End If
                        If Math.Abs((Array2(i - 1) - FixedPipes(i).SegRes.MassFlow) / Diff * 100) > MassTol Then
                            OK = False
                            Exit For
                        End If
                    End If
                    If Not OK Then
                        Exit For
                    End If
                Next i

                ' With no fixed pipes the check passes trivially and 1 is returned.
                If OK Then
                    BalanceLoop = 1
                    Exit For
                End If

                ' On a mismatch the computed values become the next guesses, and BalanceLoop is
                ' still 0 on this path.
                For i = 1 To FixedPipes.Count
                    Array1(i - 1) = FixedPipes(i).SegRes.Temp(FixedPipes(i).BalEnd)
                    Array2(i - 1) = FixedPipes(i).SegRes.MassFlow
                Next

            Next
        End If
    End Function

End Class
