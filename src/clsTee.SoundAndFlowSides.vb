' Works out the sound pressure level carried across a three-way tee, and sorts the tee's connected
' pipes by flow direction for pressure work. CalculateSPL uses the sign of each pipe's mass flow,
' and which end (Idx 0 or 1) touches the tee, to decide whether the pipe feeds the tee or leaves
' it. It then combines or copies the SPL onto the leaving pipes. PressureAnalyse does the same
' sorting on molar flow, and PressureConAnalyse maps its two lists back to connection slots and
' finds slot 2, the branch. The value -32767 marks unset data throughout, and an SPL of -255 is
' handled apart from real levels.
Imports Initialisation.MathFunctions
Imports Initialisation.FnetFunctions

Partial Public Class clsTee
Implements IUnitOp
    ''' <summary>Calculate the SPL after a tee split</summary>
    ''' <returns>True if calculated</returns>
    ''' <remarks>If Splitting at confluence then SPL probably available because source of the change (No other solutions)</remarks>
    Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL
        Dim OutPipe As clsPipe

        Dim ValidMiller As New List(Of clsPipe)
        Dim ValidMillerIdx As New List(Of Integer)
        Dim OutletlMiller As New List(Of clsPipe)
        Dim OutletlMillerIdx As New List(Of Integer)

        Dim OutletsCount As Integer
        Dim IsConfluence As Boolean = False
        'Search for Outlets and Get Index
        OutletsCount = 0
        ' A pipe end with Idx 1 and non-negative flow, or Idx 0 and non-positive flow, feeds the
        ' tee; the opposite signs leave it. For example, Idx 0 with flow 5 is an outlet.
        For i = 0 To 2
            If lclConnections(i).Con Is Nothing = False Then
                OutletsCount += 1
                OutPipe = lclConnections(i).Con
                ' A pipe with unset flow still counts in OutletsCount but goes in neither list.
                If OutPipe.SegRes.MassFlow = -32767 Then Continue For
                If ((lclConnections(i).Idx = 1 And OutPipe.SegRes.MassFlow >= 0)) Then
                    ValidMiller.Add(OutPipe)
                    ValidMillerIdx.Add(lclConnections(i).Idx)
                ElseIf (lclConnections(i).Idx = 0 And OutPipe.SegRes.MassFlow <= 0) Then
                    ValidMiller.Add(OutPipe)
                    ValidMillerIdx.Add(lclConnections(i).Idx)
                ElseIf lclConnections(i).Idx = 0 And OutPipe.SegRes.MassFlow > 0 Then
                    'Confluence
                    OutletlMiller.Add(OutPipe)
                    OutletlMillerIdx.Add(lclConnections(i).Idx)
                ElseIf (lclConnections(i).Idx = 1 And OutPipe.SegRes.MassFlow < 0) Then
                    'Confluence
                    OutletlMiller.Add(OutPipe)
                    OutletlMillerIdx.Add(lclConnections(i).Idx)
                End If
            End If
        Next
        ' Every feeding end must already have an SPL; otherwise nothing is written and False is
        ' returned.
        For i = 0 To ValidMiller.Count - 1
            If ValidMiller(i).SegRes.SPL(ValidMillerIdx(i)) = -32767 Then Return False
        Next
        ' Two or more feeding pipes means flows merge here, so their levels are added by energy
        ' rather than copied.
        IsConfluence = (ValidMiller.Count > 1) '2 or more must have SPL
        If IsConfluence Then
            Dim MillerSPL = -32767.0
            Dim MillSum As Double = 0
            For i = 0 To ValidMiller.Count - 1
                Dim MillSpl2 = ValidMiller(i).SegRes.SPL(ValidMillerIdx(i))
                If MillSpl2 = -255 Then
                    If MillerSPL = -32767 Then MillerSPL = -255.0
                Else
                    ' An end running at Mach above 0.999 gets 6 dB added before summing.
                    If ValidMiller(i).SegRes.MachNoUsed(ValidMillerIdx(i)) > 0.999 Then MillSpl2 += 6
                    ' For example, two 80 dB inputs give 10^8 + 10^8 = 2e8, and 10*log10(2e8) is
                    ' about 83.0 dB.
                    MillSum += 10.0 ^ (MillSpl2 / 10.0)
                End If
            Next
            ' If every input was -255, the sum stays 0 and the result stays -255.
            If MillSum > 0 Then
                MillerSPL = 10 * System.Math.Log10(MillSum)
            Else
                MillerSPL = -255.0
            End If
            ' The attenuation is skipped when it is unset or when the level is -255.
            If CustomAIVAttenuation <> -32767 AndAlso MillerSPL <> -255 Then
                MillerSPL -= CustomAIVAttenuation
            End If
            ' Only the first leaving pipe receives the combined level.
            If OutletlMiller.Count > 0 Then OutletlMiller(0).SegRes.SPL(OutletlMillerIdx(0)) = MillerSPL
        Else
            If ValidMiller.Count = 0 Then Return False
            Dim MillSpl2 = ValidMiller(0).SegRes.SPL(ValidMillerIdx(0))
            If MillSpl2 <> -255 Then
                If ValidMiller(0).SegRes.MachNoUsed(ValidMillerIdx(0)) > 0.999 Then MillSpl2 += 6
            End If
            If CustomAIVAttenuation <> -32767 AndAlso MillSpl2 <> -255 Then
                MillSpl2 -= CustomAIVAttenuation
            End If
            ' With a single feed, the same adjusted level is copied to every leaving end.
            For i = 0 To OutletlMiller.Count - 1
                OutletlMiller(i).SegRes.SPL(OutletlMillerIdx(i)) = MillSpl2
            Next
        End If
        Return True
    End Function
    Private Sub PressureAnalyse(ByRef LstInlet As Collection, ByRef LstInletIdx As Collection, ByRef LstOutlet As Collection, ByRef LstOutletIdx As Collection)
        ' Any runtime error, such as a connection that is not a clsPipe, is ignored and execution
        ' moves on.
        On Error Resume Next
        ' The ByRef lists are replaced, so whatever the caller passed in is discarded.
        LstInlet = New Collection
        LstInletIdx = New Collection
        LstOutlet = New Collection
        LstOutletIdx = New Collection
        For i As Short = 0 To 2
            With lclConnections(i)
                If .Con Is Nothing = False Then
                    Dim lPipe As clsPipe = CType(.Con, clsPipe)
                    If lPipe.CanCalc = True Then
                        'Set Inlet
                        If .Idx = 1 And lPipe.SegRes.MolarFlow >= 0 Then
                            LstInlet.Add(lPipe)
                            LstInletIdx.Add(.Idx)
                        ' Unset flow (-32767) must be excluded here because it satisfies <= 0; the
                        ' Idx 1 test above needs no such check because -32767 is negative.
                        ElseIf .Idx = 0 And lPipe.SegRes.MolarFlow <= 0 And lPipe.SegRes.MolarFlow <> -32767 Then
                            LstInlet.Add(lPipe)
                            LstInletIdx.Add(.Idx)
                        ElseIf .Idx = 0 And lPipe.SegRes.MolarFlow > 0 Then
                            LstOutlet.Add(lPipe)
                            LstOutletIdx.Add(.Idx)
                        ElseIf .Idx = 1 And lPipe.SegRes.MolarFlow < 0 And lPipe.SegRes.MolarFlow <> -32767 Then
                            LstOutlet.Add(lPipe)
                            LstOutletIdx.Add(.Idx)
                        End If
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Con1 and Con2 are filled from index 1, matching the 1-based Collection order, so each needs
    ''' room up to its list's count. Branch is the position of the slot-2 pipe in its list,
    ''' BranchLoc is 0 for Lst1 and 1 for Lst2, and Dbranch is that pipe's Internal.
    ''' </summary>
    Private Sub PressureConAnalyse(ByRef Lst1 As Collection, ByRef Con1() As Int16, ByRef Lst2 As Collection, ByRef Con2() As Int16, ByRef Branch As Int16, ByRef BranchLoc As Int16, ByRef Dbranch As Double, ByRef ValidMiller As Boolean)
        'Function to determine connected pipes on each side of the tee
        On Error Resume Next
        ' These defaults remain when the slot-2 pipe is in neither list.
        Dbranch = -32767 'Default Value
        Branch = -1
        BranchLoc = -1
        Dim ToApp As Int16 = 0
        For Each pipe1 As clsPipe In Lst1
            ToApp += 1
            For n As Int16 = 0 To 2
                If pipe1 Is lclConnections(n).Con Then
                    Con1(ToApp) = n 'Set Index
                    Exit For
                End If
            Next
            If pipe1 Is lclConnections(2).Con Then
                Branch = ToApp
                BranchLoc = 0
                Dbranch = pipe1.Internal
            End If
        Next
        ToApp = 0
        For Each pipe1 As clsPipe In Lst2
            ToApp += 1
            For n As Int16 = 0 To 2
                If pipe1 Is lclConnections(n).Con Then
                    Con2(ToApp) = n 'Set Index
                    Exit For
                End If
            Next
            If pipe1 Is lclConnections(2).Con Then
                Branch = ToApp
                BranchLoc = 1
                Dbranch = pipe1.Internal
            End If
        Next
        ' ValidMiller becomes False when one side holds two pipes and the first pipe on the other
        ' side is the branch.
        ValidMiller = True
        If Lst1.Count = 2 Then
            If Lst2(1) Is lclConnections(2).Con Then ValidMiller = False
        ElseIf Lst2.Count = 2 Then
            If Lst1(1) Is lclConnections(2).Con Then ValidMiller = False
        End If
    End Sub
End Class
