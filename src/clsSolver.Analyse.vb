' Orders the network's pipes and nodes into a calculation sequence, tearing loops where needed. It
' then seeds test flows through that sequence. Analyse resets every item's analysis flags and
' seeds a head list from control and relief valves and a tail list from tips. It then grows both
' lists by propagating HEAD and TAIL directions through neighbouring pipes and nodes. When
' propagation stalls inside loops, one three-connection node is forced into the head list, and
' usually it and one of its pipes are torn, until nothing more can be placed. The head list
' followed by the reversed tail list becomes CalcSeq, and PresSeq is its reverse. Test flows are
' seeded in CalcSeq order, and the whole pass repeats if a tear pipe ends up with zero flow.
Option Strict Off
Option Explicit On

Partial Public Class clsSolver
	
	''' <summary>
	''' Direction flags stored in each item's AnalysisDir: HEAD marks items reached from the valve
	''' side, TAIL marks items reached from the tip side, and FREE marks items not yet placed. HEAD
	''' times TAIL is -1, so the product of two connections' flags identifies a head/tail pair.
	''' </summary>
	Private Const HEAD As Short = 1
	Private Const TAIL As Short = -1
	Private Const FREE As Short = 0
	''' <summary>
	''' Returns -1 when Active is false at the end, -3 when no relief or control valve in the
	''' sequence has positive source mass flow, and otherwise the number of tear nodes. iMode 1 sets
	''' gblCannotIgnore during the analysis, and iMode 2 allows flow-path tracing when no tears were
	''' needed. EchoTears only governs whether tear results are written out.
	''' </summary>
	Function Analyse(ByVal iMode As Short, ByVal EchoTears As Boolean, ByRef LoopSeps As Short) As Integer
		Dim Pipe As clsPipe
		Dim p As clsUnitOps
		
		' Any runtime error skips to the following statement. A failed cast, a missing collection
		' key or a duplicate key therefore does not stop the analysis, and the affected assignment
		' simply does not happen.
		On Error Resume Next
		
		Dim n As Integer
		Dim j As Integer
		Dim i As Integer
		
		Dim v As Double
		Dim otherobj As Integer
		Dim err_Renamed As Double
		Dim jnontear As Integer
		Dim POut As clsPipe
		Dim Source As clsSource
		Dim TF As Double
		Dim k As Integer
		
		Dim co As IUnitOp
		Dim Nde As IUnitOp
		Dim TUnit As IUnitOp
		
		Dim TPipe As clsPipe
		Dim itail As Short
		Dim ihead As Short
		Dim ibal As Short
		
		Dim x As clsTee
		
		If LogFile.Enabled Then
			LogFile.Add("")
			LogFile.Add("TOPOLOGICAL ANALYSIS")
			LogFile.Add("")
		End If
		
		' Seeds the avoid-tearing flag from CannotTear once, before the retry loop. Flags set to 1
		' by a zero-flow retry therefore survive into later passes.
		For Each Pipe In Pipes
			With Pipe
				.trynottotear = .SegRes.CannotTear
			End With
		Next Pipe
		
		' Created once, outside the retry loop, so it gathers the uncalculable items of every
		' pass.
		Dim Cfaild As New Collection
		' Each pass builds a complete sequence. The loop is left only through Exit Do, after a
		' sequence is built and no tear pipe has zero test flow.
		Do
			
			If iMode = 1 Then gblCannotIgnore = True
			
			'Set direction to 0 for all nodes etc.
			For Each co In Nodes
				With co
					.AnalysisDir = 0
					' Nodes go back to FREE and unanalysed. Tees and Hsep items also lose their
					' tear mark, tees drop QrDamp, and tips clear DoneIter, so nothing carries
					' over from a previous pass.
					Select Case co.ItemType
						Case ObjectTypeConstants.objTee
							.Analysed = False
							.CanCalc = False
							.TestDone = False
							.IsTear = False
							x = CType(co, clsTee)
							x.QrDamp = False
						Case ObjectTypeConstants.objHsep
							.Analysed = False
							.CanCalc = False
							.TestDone = False
							.IsTear = False
						Case ObjectTypeConstants.objTip
							.Analysed = False
							.CanCalc = False
							.TestDone = False
							.DoneIter = False
						Case Else
							.Analysed = False
							.CanCalc = False
							.TestDone = False
					End Select
				End With
			Next co
			
			For Each Pipe In Pipes
				With Pipe
					.AnalysisDir = 0
					.IsTear = False
					.Analysed = False
					.CanCalc = False
					.TestDone = False
					With Pipe.SegRes
						For i = 0 To 1
							' -32767 is the unknown-value sentinel, set on both pipe ends (index 0
							' and 1) for test flow and pressure propagation.
							.TestFlow(i) = -32767
							.PresProp(i) = -32767
						Next i
					End With
				End With
			Next Pipe
			
			' Receives the pospipes and posnodes pools that the sequencing below draws from. Items
			' are removed from these pools as they are placed, and whatever remains at the end is
			' reported as uncalculable.
			EliminateDeadObjects(pospipes, posnodes, p, Cfaild)
			
			If LogFile.Enabled Then
				LogFile.Add("")
				LogFile.Add("SEQUENCING")
				LogFile.Add("")
			End If


            Dim TopOk As New Microsoft.VisualBasic.Collection
            For Each Pipe In Pipes
                If Not Pipe.SegRes.Estimate = -32767 And Pipe.CanCalc Then
                    TopOk.Add(Pipe, Pipe.itemName, Nothing, Nothing)
                End If
            Next Pipe

            'For each node attached to a reservoir add the pipe to the sequence and set flag (direction)
			TearNodes = Nothing
			' Tear collections are rebuilt each pass, so a retry starts with no tears.
			TearNodes = New Collection
			TearPipes = Nothing
			TearPipes = New Collection
            Dim TailList As New Microsoft.VisualBasic.Collection
			' Tips seed the tail list: they are marked TAIL and removed from the pool before any
			' pipe is examined.
			For Each co In posnodes
				If co.ItemType() = ObjectTypeConstants.objTip Then
					co.AnalysisDir = TAIL
					TailList.Add(co, co.itemName)
					posnodes.Remove(co.itemName)
					If LogFile.Enabled Then
						LogFile.Add("Added To Tail List : " & co.ViewName)
					End If
				End If
			Next co
            Dim HeadList As New Microsoft.VisualBasic.Collection
			' Control and relief valves seed the head list the same way, marked HEAD.
			For Each co In posnodes
				If co.ItemType() = ObjectTypeConstants.objControlValve Or co.ItemType() = ObjectTypeConstants.objReliefValve Then
					co.AnalysisDir = HEAD
					HeadList.Add(co, co.itemName)
					posnodes.Remove(co.itemName)
                    If LogFile.Enabled Then
                        LogFile.Add("Added To Head List : " & co.ViewName)
                    End If
                End If
			Next co
            Dim cEndList As New Microsoft.VisualBasic.Collection
            Dim ConIndex(2) As Short
            Dim canseq As Boolean
            Dim arrindex As Short
            Dim dodiff As Boolean
            ' Sequencing loop: propagate directions until nothing more moves, then force one node
            ' into place and propagate again. It ends when the pool is empty or no node can be
            ' forced.
            Do
                Do
                    ' i counts the items placed in one sweep over pipes and nodes. The sweep
                    ' repeats while anything was placed, because each placement can unblock its
                    ' neighbours.
                    i = 0
                    For Each Pipe In pospipes
                        n = 0
                        j = 0
                        ' j counts pipe ends attached to a TAIL item and n counts ends attached to
                        ' a HEAD item. A pipe with two ends on the same side, or none, stays in
                        ' the pool for a later sweep.
                        For k = 0 To 1
                            With CType(Pipe.ConObject(k), IUnitOp)
                                If .AnalysisDir = TAIL Then
                                    j = j + 1
                                ElseIf .AnalysisDir = HEAD Then
                                    n = n + 1
                                End If
                            End With
                        Next k
                        
                        ' One end on a TAIL item extends the tail chain, and BalEnd becomes the
                        ' end opposite the FREE one. Example: end 0 on a tail and end 1 free gives
                        ' k = 1 and BalEnd = 0.
                        If j = 1 And n = 0 Then
                            i = i + 1
                            Pipe.AnalysisDir = TAIL
                            TailList.Add(Pipe, Pipe.itemName)
                            pospipes.Remove(Pipe.itemName)
                            ' Set the balancing end and tear
                            ' end of the pipe and record the index
                            ' of each
                            For k = 0 To 1
                                With Pipe.ConObject(k)
                                    If .AnalysisDir = FREE Then
                                        Pipe.BalEnd = 1 - k
                                        Exit For
                                    End If
                                End With
                            Next k
                            If LogFile.Enabled Then
                                LogFile.Add("Added To Tail List : " & Pipe.ViewName)
                            End If
                        ElseIf n = 1 And j = 0 Then
                            i = i + 1
                            Pipe.AnalysisDir = HEAD
                            HeadList.Add(Pipe, Pipe.itemName)
                            pospipes.Remove(Pipe.itemName)
                            ' Set the balancing end and tear
                            ' end of the pipe and record the index
                            '  of each
                            For k = 0 To 1
                                With Pipe.ConObject(k)
                                    If .AnalysisDir = FREE Then
                                        Pipe.BalEnd = k
                                        Exit For
                                    End If
                                End With
                            Next k
                            If LogFile.Enabled Then
                                LogFile.Add("Added To Head List : " & Pipe.ViewName)
                            End If
                        ElseIf n = 1 And j = 1 Then
                            ' A HEAD item at one end and a TAIL item at the other give the product
                            ' -1; such a pipe joins the tail list.
                            If Pipe.ConObject(0).AnalysisDir * Pipe.ConObject(1).AnalysisDir = -1 Then
                                i = i + 1
                                Pipe.AnalysisDir = TAIL
                                TailList.Add(Pipe, Pipe.itemName)
                                pospipes.Remove(Pipe.itemName)
                                'Set the balancing end and tear
                                ' end of the pipe and record the index
                                '  of each
                                For k = 0 To 1
                                    With Pipe.ConObject(k)
                                        If .AnalysisDir = FREE Then
                                            Pipe.BalEnd = 1 - k
                                            Exit For
                                        End If
                                    End With
                                Next k
                                If LogFile.Enabled Then
                                    LogFile.Add("Added To Tail List : " & Pipe.ViewName)
                                End If
                            Else
                                Cfaild.Add(Pipe, Pipe.itemName)
                                If LogFile.Enabled Then
                                    LogFile.Add("Cannot Calculate : " & Pipe.ViewName)
                                End If
                            End If
                        End If
                    Next Pipe
                    
                    For Each Nde In posnodes
                        ' Two-connection nodes follow the same rules as pipes, using connections 0
                        ' and 1.
                        If Nde.ConCount = 2 Then
                            n = 0
                            j = 0
                            For k = 0 To 1
                                With Nde.ConObject(k)
                                    If .AnalysisDir = TAIL Then
                                        j = j + 1
                                    ElseIf .AnalysisDir = HEAD Then
                                        n = n + 1
                                    End If
                                End With
                            Next k
                            
                            If j = 1 And n = 0 Then
                                i = i + 1
                                Nde.AnalysisDir = TAIL
                                TailList.Add(Nde, Nde.itemName)
                                posnodes.Remove(Nde.itemName)
                                For k = 0 To 1
                                    With Nde.ConObject(k)
                                        If .AnalysisDir = FREE Then
                                            Nde.BalEnd = 1 - k
                                            Exit For
                                        End If
                                    End With
                                Next k
                                If LogFile.Enabled Then
                                    LogFile.Add("Added To Tail List : " & Nde.ViewName)
                                End If
                            ElseIf n = 1 And j = 0 Then
                                i = i + 1
                                Nde.AnalysisDir = HEAD
                                HeadList.Add(Nde, Nde.itemName)
                                posnodes.Remove(Nde.itemName)
                                For k = 0 To 1
                                    With Nde.ConObject(k)
                                        If .AnalysisDir = FREE Then
                                            Nde.BalEnd = k
                                            Exit For
                                        End If
                                    End With
                                Next k
                                If LogFile.Enabled Then
                                    LogFile.Add("Added To Head List : " & Nde.ViewName)
                                End If
                            ElseIf n = 1 And j = 1 Then
                                If Nde.ConObject(0).AnalysisDir * Nde.ConObject(1).AnalysisDir = -1 Then
                                    i = i + 1
                                    Nde.AnalysisDir = TAIL
                                    TailList.Add(Nde, Nde.itemName)
                                    posnodes.Remove(Nde.itemName)
                                    For k = 0 To 1
                                        With Nde.ConObject(k)
                                            If .AnalysisDir = FREE Then
                                                Nde.BalEnd = 1 - k
                                                Exit For
                                            End If
                                        End With
                                    Next k
                                    If LogFile.Enabled Then
                                        LogFile.Add("Added To Tail List : " & Nde.ViewName)
                                    End If
                                Else
                                    Cfaild.Add(Nde, Nde.itemName)
                                    If LogFile.Enabled Then
                                        LogFile.Add("Cannot Calculate : " & Nde.ViewName)
                                    End If
                                End If
                            End If
                        Else
                            n = 0
                            j = 0
                            ' For three-connection nodes, ConIndex records in order which
                            ' connections already carry a direction. canseq stays true only if all
                            ' three connections exist and every connected object is calculable.
                            canseq = True
                            arrindex = -1
                            For k = 0 To 2
                                If Not Nde.ConObject(k) Is Nothing Then
                                    If Nde.ConObject(k).AnalysisDir = TAIL Then
                                        arrindex = arrindex + 1
                                        ConIndex(arrindex) = k
                                        j = j + 1
                                    ElseIf Nde.ConObject(k).AnalysisDir = HEAD Then
                                        arrindex = arrindex + 1
                                        ConIndex(arrindex) = k
                                        n = n + 1
                                    End If
                                    If Nde.ConObject(k).CanCalc = False Then
                                        canseq = False
                                    End If
                                Else
                                    canseq = False
                                End If
                            Next k
                            If canseq = False Then
                                ' Single TAIL connection: BalEnd is that connection, and the FREE
                                ' connections fill InEnd then TearEnd in index order. A value left
                                ' at -1 means fewer FREE connections existed.
                                If j = 1 And n = 0 Then
                                    i = i + 1
                                    Nde.AnalysisDir = TAIL
                                    TailList.Add(Nde, Nde.itemName)
                                    posnodes.Remove(Nde.itemName)
                                    Nde.BalEnd = -1
                                    Nde.InEnd = -1
                                    Nde.TearEnd = -1
                                    For k = 0 To 2
                                        If Not Nde.ConObject(k) Is Nothing Then
                                            If Nde.ConObject(k).AnalysisDir = TAIL Then
                                                Nde.BalEnd = k
                                            ElseIf Nde.ConObject(k).AnalysisDir = FREE Then
                                                If Nde.InEnd = -1 Then
                                                    Nde.InEnd = k
                                                Else
                                                    Nde.TearEnd = k
                                                End If
                                            End If
                                        End If
                                    Next k
                                    If LogFile.Enabled Then
                                        LogFile.Add("Added To Tail List : " & Nde.ViewName)
                                    End If
                                ElseIf n = 1 And j = 0 Then
                                    ' Single HEAD connection: InEnd is the head side, BalEnd is a
                                    ' FREE connection whose object is calculable, and TearEnd is
                                    ' the empty connection slot.
                                    i = i + 1
                                    Nde.AnalysisDir = HEAD
                                    HeadList.Add(Nde, Nde.itemName)
                                    posnodes.Remove(Nde.itemName)
                                    For k = 0 To 2
                                        If Not Nde.ConObject(k) Is Nothing Then
                                            If Nde.ConObject(k).AnalysisDir = HEAD Then
                                                Nde.InEnd = k
                                            ElseIf Nde.ConObject(k).AnalysisDir = FREE And Nde.ConObject(k).CanCalc Then
                                                Nde.BalEnd = k
                                            End If
                                        Else
                                            Nde.TearEnd = k
                                        End If
                                    Next k
                                    If LogFile.Enabled Then
                                        LogFile.Add("Added To Head List : " & Nde.ViewName)
                                    End If
                                ElseIf n = 1 And j = 1 Then
                                    ' ConIndex(0) and ConIndex(1) are the two directed connections
                                    ' found above, so this is the same head-times-tail test used
                                    ' for pipes.
                                    If Nde.ConObject(ConIndex(0)).AnalysisDir * Nde.ConObject(ConIndex(1)).AnalysisDir = -1 Then
                                        i = i + 1
                                        Nde.AnalysisDir = TAIL
                                        TailList.Add(Nde, Nde.itemName)
                                        posnodes.Remove(Nde.itemName)
                                        Nde.InEnd = -1
                                        Nde.TearEnd = -1
                                        For k = 0 To 2
                                            If Not Nde.ConObject(k) Is Nothing Then
                                                If Nde.ConObject(k).AnalysisDir = TAIL Then
                                                    Nde.BalEnd = k
                                                ElseIf Nde.ConObject(k).AnalysisDir = FREE Then
                                                    If Nde.InEnd = -1 Then
                                                        Nde.InEnd = k
                                                    Else
                                                        Nde.TearEnd = k
                                                    End If
                                                End If
                                            End If
                                        Next k
                                        If LogFile.Enabled Then
                                            LogFile.Add("Added To Tail List : " & Nde.ViewName)
                                        End If
                                    Else
                                        Cfaild.Add(Nde, Nde.itemName)
                                        If LogFile.Enabled Then
                                            LogFile.Add("Cannot Calculate : " & Nde.ViewName)
                                        End If
                                    End If
                                End If
                            Else
                                ' With all three connections present and calculable, the node is
                                ' placed only once two of them lead from HEAD items. Those two
                                ' become InEnd and TearEnd in index order, and the other becomes
                                ' BalEnd. Example: connections 0 and 2 HEAD gives InEnd 0, TearEnd
                                ' 2, BalEnd 1. A node with a single HEAD connection waits for the
                                ' tearing step.
                                If n = 2 Then
                                    i = i + 1
                                    Nde.AnalysisDir = HEAD
                                    HeadList.Add(Nde, Nde.itemName)
                                    posnodes.Remove(Nde.itemName)
                                    ' The node may have been listed as a tear candidate in an
                                    ' earlier round. Removing it keeps a placed node from being
                                    ' chosen as a tear node.
                                    If cEndList.Count > 0 Then
                                        cEndList.Remove(Nde.itemName)
                                    End If
                                    Nde.BalEnd = -1
                                    Nde.InEnd = -1
                                    Nde.TearEnd = -1
                                    For k = 0 To 2
                                        If Nde.ConObject(k).AnalysisDir = 1 Then
                                            If Nde.InEnd = -1 Then
                                                Nde.InEnd = k
                                            Else
                                                Nde.TearEnd = k
                                            End If
                                        Else
                                            Nde.BalEnd = k
                                        End If
                                    Next k
                                    If LogFile.Enabled Then
                                        LogFile.Add("Added To Head List : " & Nde.ViewName)
                                    End If
                                End If
                            End If
                        End If
                    Next Nde
                Loop While i > 0
                ' Propagation has stalled with items still pooled (a non-zero count counts as
                ' true), so one node must now be forced into place.
                If pospipes.Count + posnodes.Count Then
                    dodiff = False
                    ' Tear candidates are three-connection nodes with exactly one HEAD connection
                    ' and no connected pipe flagged trynottotear = 1. The HEAD side becomes InEnd,
                    ' and the other two become BalEnd and TearEnd in index order. cEndList lives
                    ' across rounds, so candidates stay listed until placed.
                    For Each Nde In posnodes
                        If Nde.ConCount = 3 Then
                            Dim cen As Boolean
                            cen = True
                            For k = 0 To 2
                                Pipe = CType(Nde.ConObject(k), clsPipe)
                                If Not Pipe Is Nothing Then
                                    If Pipe.trynottotear = 1 Then
                                        cen = False
                                        Exit For
                                    End If
                                End If
                            Next k
                            If cen Then
                                n = 0
                                j = 0
                                For k = 0 To 2
                                    If Not Nde.ConObject(k) Is Nothing Then
                                        If Nde.ConObject(k).AnalysisDir = TAIL Then
                                            j = j + 1
                                        ElseIf Nde.ConObject(k).AnalysisDir = HEAD Then
                                            n = n + 1
                                        End If
                                    End If
                                Next k
                                If n = 1 Then
                                    Nde.BalEnd = -1
                                    Nde.InEnd = -1
                                    Nde.TearEnd = -1
                                    For k = 0 To 2
                                        If Nde.ConObject(k).AnalysisDir = HEAD Then
                                            Nde.InEnd = k
                                        ElseIf Nde.BalEnd = -1 Then
                                            Nde.BalEnd = k
                                        Else
                                            Nde.TearEnd = k
                                        End If
                                    Next k
                                    cEndList.Add(Nde, Nde.itemName)
                                End If
                            End If
                        End If
                    Next Nde
                    If (cEndList.Count = 0) Then
                        Dim workdodiff As Boolean
                        ' No plain candidate exists, so this looks for a node touching a flagged
                        ' pipe that has one HEAD and at least one TAIL connection. The first such
                        ' node becomes a tear node, and its TAIL-side pipe (the last one found) is
                        ' torn.
                        workdodiff = False
                        For Each Nde In posnodes
                            If Nde.ConCount = 3 Then
                                Dim cen As Boolean
                                cen = False
                                For k = 0 To 2
                                    Pipe = CType(Nde.ConObject(k), clsPipe)
                                    If Pipe.trynottotear = 1 Then
                                        cen = True
                                        Exit For
                                    End If
                                Next k
                                n = 0
                                j = 0
                                If cen = True Then
                                    For k = 0 To 2
                                        If Not Nde.ConObject(k) Is Nothing Then
                                            If Nde.ConObject(k).AnalysisDir = TAIL Then
                                                j = j + 1
                                                TPipe = CType(Nde.ConObject(k), clsPipe)
                                                itail = k
                                            ElseIf Nde.ConObject(k).AnalysisDir = HEAD Then
                                                n = n + 1
                                                ihead = k
                                            End If
                                        End If
                                    Next k
                                End If
                                If n = 1 And j >= 1 Then
                                    Nde.AnalysisDir = HEAD
                                    HeadList.Add(Nde, Nde.itemName)
                                    posnodes.Remove(Nde.itemName)
                                    TearNodes.Add(Nde, Nde.itemName)
                                    Nde.IsTear = True
                                    ' ibal is the index that is neither the tail nor the head
                                    ' connection. Example: tail 0 and head 2 give ibal 1.
                                    For k = 0 To 2
                                        If k <> itail And k <> ihead Then
                                            ibal = k
                                            Exit For
                                        End If
                                    Next k
                                    Nde.TearEnd = itail
                                    Nde.BalEnd = ibal
                                    POut = TPipe
                                    TearPipes.Add(POut, POut.itemName)
                                    POut.IsTear = True
                                    cEndList.Remove(Nde.itemName)
                                    If LogFile.Enabled Then
                                        LogFile.Add("Added To Head List : " & Nde.ViewName)
                                    End If
                                    workdodiff = True
                                    Exit For
                                End If
                            End If
                        Next Nde
                        If (workdodiff = False) Then
                            ' Still nothing: the first three-connection node with exactly one HEAD
                            ' connection is placed as a head item, and nothing is torn.
                            For Each Nde In posnodes
                                If Nde.ConCount = 3 Then
                                    n = 0
                                    j = 0
                                    For k = 0 To 2
                                        If Not Nde.ConObject(k) Is Nothing Then
                                            If Nde.ConObject(k).AnalysisDir = TAIL Then
                                                j = j + 1
                                                TPipe = CType(Nde.ConObject(k), clsPipe)
                                            ElseIf Nde.ConObject(k).AnalysisDir = HEAD Then
                                                n = n + 1
                                            End If
                                        End If
                                    Next k
                                    If n = 1 Then
                                        Nde.AnalysisDir = HEAD
                                        HeadList.Add(Nde, Nde.itemName)
                                        posnodes.Remove(Nde.itemName)
                                        If LogFile.Enabled Then
                                            LogFile.Add("Added To Head List : " & Nde.ViewName)
                                        End If
                                        workdodiff = True
                                        Exit For
                                    End If
                                End If
                            Next Nde
                        End If
                        ' If neither fallback placed a node, the sequencing loop stops, and the
                        ' remaining pool is reported as uncalculable.
                        If (workdodiff = False) Then
                            dodiff = True
                        End If
                    Else
                        Dim iIn As Integer
                        ' Prefers the first candidate with a connected pipe whose flow Estimate is
                        ' known and which is not HEAD-directed, so that the torn pipe can take
                        ' that estimate as its test flow. Otherwise the first candidate in the
                        ' list is used.
                        iIn = -1
                        TUnit = cEndList(1)
                        For Each Nde In cEndList
                            For k = 0 To 2
                                Pipe = CType(Nde.ConObject(k), clsPipe)
                                If Not Pipe.SegRes.Estimate = -32767 And Not Pipe.AnalysisDir = HEAD Then iIn = k : TUnit = Nde : Exit For
                            Next k
                            If iIn <> -1 Then Exit For
                        Next Nde
                        TUnit.AnalysisDir = HEAD
                        HeadList.Add(TUnit, TUnit.itemName)
                        posnodes.Remove(TUnit.itemName)
                        If LogFile.Enabled Then
                            LogFile.Add("Added To Head List : " & TUnit.ViewName)
                        End If
                        TearNodes.Add(TUnit, TUnit.itemName)
                        TUnit.IsTear = True
                        ' The HEAD-side connection is excluded from iIn, so this swap only ever
                        ' exchanges the BalEnd and TearEnd roles.
                        If Not TUnit.TearEnd = iIn And iIn <> -1 Then
                            n = TUnit.TearEnd
                            TUnit.TearEnd = iIn
                            TUnit.BalEnd = n
                        End If
                        ' The pipe on TearEnd becomes the tear pipe, and the node leaves the
                        ' candidate list.
                        Pipe = CType(TUnit.ConObject(TUnit.TearEnd), clsPipe)
                        TearPipes.Add(Pipe, Pipe.itemName)
                        Pipe.IsTear = True
                        cEndList.Remove(TUnit.itemName)
                    End If
                Else
                    ' The pool is empty, so every item is placed.
                    dodiff = True
                End If
            Loop Until dodiff
			
			' Add remaining pipes to failed list
			
			If pospipes.Count + posnodes.Count Then
                ' Leftover items are reported as uncalculable. No Exit Do is taken on this branch,
                ' so the outer loop goes round again from the reset.
                For Each Pipe In pospipes
                    Cfaild.Add(Pipe, Pipe.itemName)
                    If LogFile.Enabled Then
                        LogFile.Add("Cannot Calculate : " & Pipe.ViewName)
                    End If
                Next Pipe
                ' Record nodes not yet added to sequence
                For Each Nde In posnodes
                    Cfaild.Add(Nde, Nde.itemName)
                    If LogFile.Enabled Then
                        LogFile.Add("Cannot Calculate : " & Nde.ViewName)
                    End If
                Next Nde
            Else
                CalcSeq = Nothing
                ' CalcSeq is the head list in order found, then the tail list reversed, and
                ' PresSeq is CalcSeq reversed. Example: heads H1, H2 and tails T1, T2, T3 give
                ' CalcSeq H1, H2, T3, T2, T1 and PresSeq T1, T2, T3, H2, H1.
                CalcSeq = New Collection
                For n = 1 To HeadList.Count
                    CalcSeq.Add(HeadList(n), HeadList(n).itemName)
                Next n
                For n = TailList.Count To 1 Step -1
                    CalcSeq.Add(TailList(n), TailList(n).itemName)
                Next n
                
                PresSeq = Nothing
                PresSeq = New Collection
                For n = CalcSeq.Count To 1 Step -1
                    PresSeq.Add(CalcSeq(n), CalcSeq(n).itemName)
                Next n
                For Each co In Pipes
                    With co
                        If .CanCalc Then
                            k = k + 1
                        End If
                    End With
                Next co
                For Each co In Nodes
                    With co
                        If .CanCalc Then
                            k = k + 1
                        End If
                    End With
                Next co
                
                ' LoopSeps is passed on by reference, so any value set here reaches the caller.
                AnalyseSeparatorsInLoops(LoopSeps)
                Dim SkipLoopCalculations As Boolean = True
                ' Loop calculations apply when vle is non-zero or any pipe has a VleMethod above
                ' 0.
                If vle <> 0 Then
                    SkipLoopCalculations = False
                Else
                    For Each Pipe In Pipes
                        If Pipe.VleMethod > 0 Then
                            SkipLoopCalculations = False
                            Exit For
                        End If
                    Next Pipe
                End If

                Dim LoopFlowTest As Double
                ' This is the fraction of the incoming test flow given to a tear pipe with no
                ' estimate. It is 0.1 when separators exist and loop calculations apply, and 0.5
                ' otherwise.
                If TotalSeps > 0 And SkipLoopCalculations = False Then
                    LoopFlowTest = 0.1
                Else
                    LoopFlowTest = 0.5
                End If

                ' Ordinary items and non-tear three-connection nodes call TestBalanceConvergant.
                ' Each tear node instead splits the flow on its InEnd pipe between its TearEnd and
                ' BalEnd pipes.
                For n = 1 To CalcSeq.Count
                    If CalcSeq(n).ConCount < 3 Or (CalcSeq(n).ConCount = 3 And CalcSeq(n).IsTear = False) Then
                        CalcSeq(n).TestBalanceConvergant()
                    Else
                        'find end of tear pipe
                        TF = CalcSeq(n).ConObject(CalcSeq(n).InEnd).SegRes.TestFlow(CalcSeq(n).ConIndex(CalcSeq(n).InEnd))
                        ' The node's own ConIndex gives, for each connection, the pipe end index
                        ' used into TestFlow. TF is the incoming pipe's flow at that end, and
                        ' jnontear keeps that end number.
                        jnontear = CalcSeq(n).ConIndex(CalcSeq(n).InEnd)
                        
                        POut = CalcSeq(n).ConObject(CalcSeq(n).TearEnd)
                        
                        otherobj = CalcSeq(n).ConIndex(CalcSeq(n).TearEnd)


                        v = 1
                        ' v flips sign when the tear pipe meets the node at the same end number as
                        ' the incoming pipe.
                        If otherobj = jnontear Then v = -1
                        With POut.SegRes
                            'check if flow is known
                            If Not .Estimate = -32767 Then
                                .TestFlow(otherobj) = .Estimate
                            Else
                                .TestFlow(otherobj) = v * LoopFlowTest * TF
                            End If
                            ' err is the part of TF the tear pipe does not take. Example: with TF
                            ' = 10, no estimate and 0.5, tear pipe at end 1 and incoming at end 0
                            ' give v = 1, TestFlow(1) = 5 and err = 5.
                            err_Renamed = TF - v * .TestFlow(otherobj)
                        End With

                        ' The balancing pipe takes the remainder with the same end-number sign
                        ' rule. Example: continuing the case above, a balancing pipe met at end 0
                        ' gets v = -1 and TestFlow(0) = -5.
                        POut = CalcSeq(n).ConObject(CalcSeq(n).BalEnd)
                        
                        otherobj = CalcSeq(n).ConIndex(CalcSeq(n).BalEnd)

                        v = 1
                        If otherobj = jnontear Then v = -1
                        With POut.SegRes
                            .TestFlow(otherobj) = v * err_Renamed
                        End With
                    End If
                Next n


                Dim repeatLoop As Boolean = False
                ' A tear pipe with exactly zero test flow at end 0 is flagged trynottotear = 1,
                ' and the analysis reruns. Only the first such pipe is flagged per pass, and the
                ' flag keeps its nodes out of the plain tear candidates.
                For Each POut In TearPipes
                    If POut.SegRes.TestFlow(0) = 0 Then
                        POut.trynottotear = 1
                        repeatLoop = True
                        Exit For
                    End If
                Next POut
                If repeatLoop = True Then
                    If LogFile.Enabled Then
                        LogFile.Add("")
                        LogFile.Add("CALCULATION SEQUENCE RETRY - TEARING ZERO FLOW")
                        LogFile.Add("")
                    End If
                Else
                    ' A full sequence with no zero-flow tear pipe ends the retries.
                    Exit Do
                End If
            End If
		Loop
		
		' Pressure propagation values are cleared again after the final pass.
		For Each Pipe In Pipes
			With Pipe.SegRes
				.PresProp(0) = -32767
				.PresProp(1) = -32767
			End With
		Next Pipe
		Dim NoFlowOut As Boolean
		' Stays true unless a relief or control valve in the sequence has positive source mass
		' flow. It decides whether the follow-up steps run and whether -3 is returned.
		NoFlowOut = True

		For Each TUnit In CalcSeq
			If TUnit.ItemType() = ObjectTypeConstants.objReliefValve Or TUnit.ItemType() = ObjectTypeConstants.objControlValve Then
				If TUnit.SourceData.MassFlow > 0 Then NoFlowOut = False
			End If
		Next TUnit

		If Not NoFlowOut Then
			'Write some result information to the trace file

			If TearPipes.Count > 0 And EchoTears Then
				EchoTearsToTrace()
				EchoTearsToMessages()
			End If
			
			'Clear all source flowpath information
			For Each Source In Nodes.Sources
				' Each source's flow path is emptied and released, with Cooperate called after
				' each one.
				Source.NodeObject.SourceData.FlowPath.Clear()
				Source.NodeObject.SourceData.FlowPath = Nothing
				Cooperate()
			Next Source
			
			' Flow paths are traced only when no tear node was needed and iMode is 2.
			If (TearNodes.Count = 0) And (iMode = 2) Then
				DetermineFlowPath()
			End If
		End If

		' Cleared on every return, whichever iMode set it.
		gblCannotIgnore = False
		
		' Active is checked only here, so the full analysis runs even when -1 is returned.
		If Not Active Then
			Analyse = -1
		Else
			If NoFlowOut Then
				Analyse = -3
			Else
				Analyse = TearNodes.Count
			End If
		End If
		Cooperate()
	End Function
	
End Class
