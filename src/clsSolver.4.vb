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
    ''' Returns -2 if the solver is stopped during balancing, otherwise 0.
    ''' </summary>
    Private Sub Inner_Convergant(ByRef Guess() As Double, ByRef ErrorOut As Double, ByVal PenFact As Double)
        Throw New NotImplementedException("Inner_Convergant is written by the issue [SOLVER]")
    End Sub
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
