Option Strict Off
Option Explicit On

Imports System.Math
Imports Fnet

Partial Public Class clsSolver

#Region "Data Properties"

#End Region

#Region "Calculation Methods"

    Public Sub Init_Pressures()

        On Error Resume Next

        Dim myPipe As clsPipe
        Dim myUnitOp As IUnitOp
        Dim I As Integer
        Dim MinimumAcceptedPressure As Double
        Dim thisPSV As clsPsv
        Dim thisVLV As clsVlv

        ' During Jacobian evaluation, once pressures are marked complete, the starting values are
        ' kept so they are not reset.
        If Me.InJacobian = True And Me.CompletedPressures = True Then Exit Sub

        MinimumAcceptedPressure = Me.AtmosphericPressure
        ' A set scenario pressure replaces atmospheric pressure even when it is lower; InitPres
        ' can then only raise the floor. Example: atmospheric 1.013, no scenario pressure,
        ' InitPres 5 gives 5.
        If Not Scenarios.Active.Pressure = ErrorVal Then MinimumAcceptedPressure = Scenarios.Active.Pressure
        If Me.InitPres > MinimumAcceptedPressure Then MinimumAcceptedPressure = Me.InitPres

        For Each myUnitOp In CalcSeq
            Select Case myUnitOp.ItemType
                Case ObjectTypeConstants.ObjPipe
                    myPipe = CType(myUnitOp, clsPipe)
                    With myPipe
                        ' The extended solver starts every pipe at the common floor; other modes
                        ' start each pipe at its own Pguess.
                        If Me.LoopAnalyser = SolutionModes.ExtendedSolver Then
                            .SegRes.PresProp(0) = MinimumAcceptedPressure
                            .SegRes.PresProp(1) = MinimumAcceptedPressure
                        Else
                            .SegRes.PresProp(0) = .SegRes.Pguess
                            .SegRes.PresProp(1) = .SegRes.Pguess
                        End If
                        .SegRes.Velocity(0) = 0
                        .SegRes.Velocity(1) = 0
                        ' ErrorVal marks speed of sound as not yet calculated.
                        .SegRes.SpeedOfSound(0) = ErrorVal
                        .SegRes.SpeedOfSound(1) = ErrorVal
                        .InitPseg(MinimumAcceptedPressure)
                    End With
                Case ObjectTypeConstants.objVsep, ObjectTypeConstants.objTee, ObjectTypeConstants.objOrificePlate
                    myUnitOp.PresBody = MinimumAcceptedPressure
                    myUnitOp.VelBody = 0
                    myUnitOp.DenBody = ErrorVal
                    myUnitOp.SonicBody = ErrorVal
                Case ObjectTypeConstants.objHsep, ObjectTypeConstants.objTip
                    myUnitOp.PresBody = MinimumAcceptedPressure
                    myUnitOp.VelBody = 0
                    myUnitOp.DenBody = ErrorVal
                    myUnitOp.SonicBody = ErrorVal
                Case ObjectTypeConstants.objReliefValve
                    thisPSV = CType(myUnitOp, clsPsv)
                    thisPSV.SourceData.PresCalc = MinimumAcceptedPressure
                Case ObjectTypeConstants.objControlValve
                    thisVLV = CType(myUnitOp, clsVlv)
                    thisVLV.SourceData.PresCalc = MinimumAcceptedPressure

            End Select
        Next myUnitOp

    End Sub

    ''' <summary>
    ''' Inner solve of the non-looped and forced convergent paths. Guess(0) is the split fraction
    ''' given to the first tear node (its TearFactor) when there is one. Balance and pressure
    ''' passes repeat, as property iterations, until the largest relative change of the pipe-end
    ''' property pressures is below PresTolProperties percent or IterationsProperties is reached.
    ''' ErrorOut is PenFact times the first tear node's pressure error, or 0 without a tear node;
    ''' it is left at that value if the run is stopped.
    ''' </summary>
    Private Sub Inner_Convergant(ByRef Guess() As Double, ByRef ErrorOut As Double, ByVal PenFact As Double)

        On Error Resume Next

        Dim TearNode As IUnitOp
        Dim Iteration As Short
        Dim Limit As Short
        Dim Converged As Boolean

        ErrorOut = 0
        TearNode = Nothing
        If Not TearNodes Is Nothing Then
            If TearNodes.Count > 0 Then
                TearNode = TearNodes(1)
                TearNode.TearFactor = Guess(0)
            End If
        End If

        Limit = IterationsProperties
        If Limit < 1 Then Limit = 1
        Converged = False

        For Iteration = 1 To Limit
            PropIter = Iteration
            Cooperate()
            If Not Active Then Exit Sub

            If BalanceConvergant(0) = SolverStates.StoppedState Then Exit Sub
            If Not Active Then Exit Sub

            If Pressure_Convergant() = SolverStates.StoppedState Then Exit Sub
            If Not Active Then Exit Sub

            If 100 * UpdatePropertyPressures() < PresTolProperties Then
                Converged = True
                Exit For
            End If
        Next Iteration

        ' Under the split search this runs once per outer iteration, so it only goes to the trace
        ' there.
        If TearNode Is Nothing Then
            If Not Converged Then DiagnosticMessage("Properties Iteration Limit Reached", Enums.fntMsgType.fntWarning, 1, 1)
        Else
            If Not Converged Then TraceUpdate("Properties Iteration Limit Reached")
            ErrorOut = PenFact * TearNode.Error_Renamed
        End If

    End Sub

    ''' <summary>
    ''' Moves the property pressure of every calculated pipe end toward the pressure just
    ''' calculated there, by the pipe's properties damping factor, and stores the relative
    ''' difference found in lastPresError. Returns the largest difference; ends whose pressure is
    ''' still unknown are skipped.
    ''' </summary>
    Private Function UpdatePropertyPressures() As Double

        On Error Resume Next

        Dim U As IUnitOp
        Dim Pipe As clsPipe
        Dim i As Short
        Dim Pres As Double
        Dim PresProp As Double
        Dim Damper As Double
        Dim Change As Double
        Dim Largest As Double

        Largest = 0
        For Each U In CalcSeq
            If U.ItemType = ObjectTypeConstants.ObjPipe Then
                Pipe = CType(U, clsPipe)
                Damper = modIface.DamperProperties(Pipe)
                If Damper <= 0 Then Damper = 1
                For i = 0 To 1
                    Pres = Pipe.SegRes.Pres(i)
                    PresProp = Pipe.SegRes.PresProp(i)
                    If Pres <> -32767 And Pres <> 0 Then
                        If PresProp = -32767 Then
                            Change = 1
                            Pipe.SegRes.PresProp(i) = Pres
                        Else
                            Change = System.Math.Abs((Pres - PresProp) / Pres)
                            Pipe.SegRes.PresProp(i) = PresProp + Damper * (Pres - PresProp)
                        End If
                        Pipe.lastPresError(i) = Change
                        If Change > Largest Then Largest = Change
                    End If
                Next i
            End If
        Next U

        UpdatePropertyPressures = Largest

    End Function
    ''' <summary>
    ''' Returns -2 if the solver is stopped during balancing, otherwise 0.
    ''' </summary>
    Public Function BalanceConvergant(ByRef Inner As Integer) As Short

        On Error Resume Next
        Dim myUnitOp As IUnitOp
        Dim FlipFlag As Boolean

        For Each myUnitOp In CalcSeq
            FlipFlag = False
            myUnitOp.Balance(FlipFlag)
            ' Checked after every unit, so a stop takes effect before the next unit balances.
            If Me.Active = False Then
                BalanceConvergant = -2
                Exit Function
            End If
        Next myUnitOp

    End Function

#End Region

End Class
