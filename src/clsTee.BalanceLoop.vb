' Balances a three-port tee during a loop solve. It first works out which connected pipes feed the
' tee and which the tee feeds. It then writes flow, composition and energy into the outlet pipe
' results. Each calculable pipe is sorted by the connected end, the sign of its flow and its
' BalanceLoopDone state. Two mixing layouts (one in/one out, two in/one out) and one splitting
' layout (one in/two out, only with Mode 1) are handled, and any other pattern returns False with
' nothing written. Outlet states are finished with PHFlash and TransportProperties, and BlDone
' limits the work to one successful pass.
Imports System.Math
Partial Public Class clsTee
    Implements IUnitOp

    ''' <summary>
    ''' Returns True only when a recognized layout was balanced; False means it was already done, no
    ''' layout matched, or a runtime error occurred.
    ''' </summary>
    Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop
        Dim tmpFlowIn As Collection = New Collection
        Dim tmpFlowInIdx As Collection = New Collection
        Dim tmpFlowOut As Collection = New Collection
        Dim tmpFlowOutIdx As Collection = New Collection
        Dim Pipe As clsPipe
        Dim UnitOp As IUnitOp
        Dim seg(1) As clsSegRes, seg1(1) As clsSegRes
        Dim i, j As Integer
        Dim Cnt As Integer
        Dim CntIn As Short
        Dim Q, qq, Dir, hi, ho, Ki, Ko, UsedFlow, RatedFlow, T As Double
        Dim UpdateOk As Boolean

        On Error GoTo ErrHandler
        ' Once BlDone is set at the end of a successful run, every later call returns False here
        ' before any pipe is touched.
        If BlDone = True Then
            BalanceLoop = False
            Exit Function
        End If

        ' Cnt counts calculable pipes over the three port slots and, with the inlet and outlet
        ' counts, picks the layout; later it only holds flash results.
        Cnt = 0
        For j = 0 To 2
            With lclConnections(j)
                If Not .Con Is Nothing Then
                    Pipe = .Con
                    If Pipe.CanCalc = True Then Cnt = Cnt + 1
                End If
            End With
        Next

        For j = 0 To 2
            With lclConnections(j)
                If Not .Con Is Nothing Then
                    Pipe = .Con
                    UnitOp = .Con

                    ' A pipe at BalanceLoopDone -1 has a known flow and is an inlet when that flow
                    ' points into the tee; one at 0 is an outlet judged by its TestFlow(0) value.
                    ' Flow is positive from end 0 to end 1, so end 1 with positive flow or end 0
                    ' with negative flow feeds the tee.
                    If Pipe.CanCalc = True Then
                        'Output is given by the process.
                        If .Idx = 1 And Pipe.SegRes.MolarFlow >= 0 And UnitOp.BalanceLoopDone = -1 Then
                            tmpFlowIn.Add(Pipe)
                            tmpFlowInIdx.Add(.Idx)
                        ' The value -32767 is excluded, so it is never taken as a real negative
                        ' inflow.
                        ElseIf .Idx = 0 And Pipe.SegRes.MolarFlow < 0 And Not Pipe.SegRes.MolarFlow = -32767 And UnitOp.BalanceLoopDone = -1 Then
                            tmpFlowIn.Add(Pipe)
                            tmpFlowInIdx.Add(.Idx)
                        ElseIf .Idx = 0 And Pipe.SegRes.TestFlow(0) >= 0 And UnitOp.BalanceLoopDone = 0 Then
                            tmpFlowOut.Add(Pipe)
                            tmpFlowOutIdx.Add(.Idx)
                        ElseIf .Idx = 1 And Pipe.SegRes.TestFlow(0) < 0 And Not Pipe.SegRes.TestFlow(0) = -32767 And UnitOp.BalanceLoopDone = 0 Then
                            tmpFlowOut.Add(Pipe)
                            tmpFlowOutIdx.Add(.Idx)
                        End If
                    End If
                End If
            End With
        Next

        CntIn = -1

        ' Example: three calculable pipes with two inlets and one outlet select mixing (CntIn 1),
        ' while one inlet and two outlets select splitting only when Mode is 1.
        If Cnt = 2 And tmpFlowIn.Count = 1 And tmpFlowOut.Count = 1 Then
            CntIn = 1 : istee = False
        ElseIf Cnt = 3 And tmpFlowIn.Count = 2 And tmpFlowOut.Count = 1 Then
            CntIn = 1 : istee = False
        ElseIf Cnt = 3 And tmpFlowIn.Count = 1 And tmpFlowOut.Count = 2 And Mode = 1 Then
            CntIn = 2 : istee = True
        End If

        If CntIn = -1 Then
            BalanceLoop = False
            Exit Function
        End If

        StatusUpdate(0, "B : " & ViewName)

        If CntIn = 1 Then
            If tmpFlowIn.Count = 1 Then
                Dir = 1
                ' Dir flips the sign when both pipes meet the tee at the same end number. For
                ' example, an inlet at end 1 carrying +5 and an outlet also at end 1 give the
                ' outlet MolarFlow -5.
                If tmpFlowInIdx(1) = tmpFlowOutIdx(1) Then Dir = -1

                With tmpFlowOut(1).SegRes
                    .Phase(tmpFlowOutIdx(1), 0).Composition.Copy(tmpFlowIn(1).SegRes.Phase(tmpFlowInIdx(1), 0).Composition)
                    .MolarFlow = Dir * tmpFlowIn(1).SegRes.MolarFlow
                    ' Both TestFlow entries are set to the flow just written, so the outlet's test
                    ' values match its result.
                    .TestFlow(0) = .MolarFlow
                    .TestFlow(1) = .MolarFlow
                    .MassFlow = Dir * tmpFlowIn(1).SegRes.MassFlow
                    .MolWt = .Phase(tmpFlowOutIdx(1), 0).Composition.MolWt
                    .RatedFlow = Dir * tmpFlowIn(1).SegRes.RatedFlow
                End With
            Else
                UsedFlow = 0
                Q = 0
                ' gblFluidComps is a shared scratch array holding per-component molar flows, so it
                ' is cleared before summing.
                For i = 1 To Components.Count
                    gblFluidComps(i - 1) = 0
                Next

                For j = 1 To tmpFlowIn.Count
                    With tmpFlowIn(j).SegRes
                        Dir = 1
                        If tmpFlowInIdx(j) = tmpFlowOutIdx(1) Then Dir = -1
                        'Calculate total flow in ----
                        Q += Dir * .MolarFlow
                        'Used flow ------
                        UsedFlow += Dir * .RatedFlow

                        'totalize components-
                        For i = 1 To Components.Count
                            ' Each component adds fraction times signed flow. Dividing by Q below
                            ' gives mixed fractions: 2 at 0.5 plus 3 at 0.2 gives 1.6 / 5 = 0.32.
                            gblFluidComps(i - 1) += .Phase(tmpFlowInIdx(j), 0).Composition.Fraction(i) * Dir * .MolarFlow
                        Next
                    End With
                Next
                '
                With tmpFlowOut(1).SegRes
                    ' With zero net flow the fractions cannot be averaged, so the first inlet's
                    ' composition is copied instead.
                    If Not Q = 0.0# Then
                        For i = 1 To Components.Count
                            .Phase(tmpFlowOutIdx(1), 0).Composition.Fraction(i) = gblFluidComps(i - 1) / Q
                        Next
                    Else
                        .Phase(tmpFlowOutIdx(1), 0).Composition.Copy(tmpFlowIn(1).SegRes.Phase(tmpFlowInIdx(1), 0).Composition)
                    End If
                    .MolarFlow = Q
                    .TestFlow(0) = Q
                    .TestFlow(1) = Q
                    ' Mass flow comes from the new mixed molecular weight rather than from summing
                    ' the inlet mass flows.
                    .MassFlow = .MolarFlow * .Phase(tmpFlowOutIdx(1), 0).Composition.MolWt
                    .MolWt = .Phase(tmpFlowOutIdx(1), 0).Composition.MolWt
                    .RatedFlow = UsedFlow
                End With
            End If

            'Always fixed enthalpy on inlet.
            hi = 0
            ' Total inflow energy is each inlet's fluid enthalpy plus its kinetic term, weighted
            ' by absolute molar flow so that direction signs cannot cancel it.
            For j = 1 To tmpFlowIn.Count
                If Solver.UseKineticEnergy = 1 Then
                    ' The kinetic term 0.5·v²·MolWt/1000 is added to the per-mole enthalpy only
                    ' when the solver includes kinetic energy.
                    Ki = 0.5 * (tmpFlowIn(j).SegRes.Velocity(tmpFlowInIdx(j)) ^ 2) * tmpFlowIn(j).SegRes.MolWt / 1000
                Else
                    Ki = 0.0#
                End If

                ho = (tmpFlowIn(j).SegRes.Phase(tmpFlowInIdx(j), PhaseConstants.phsFluid).Enthalpy + Ki)
                hi = hi + ho * Abs(tmpFlowIn(j).SegRes.MolarFlow)

            Next

            With tmpFlowOut(1).SegRes
                If Solver.UseKineticEnergy = 1 Then
                    ' This first pass uses the tee body velocity VelBody for the outlet kinetic
                    ' term and then flashes at the body pressure and temperature.
                    Ko = (0.5 * VelBody ^ 2 * .MolWt) / 1000
                Else
                    Ko = 0
                End If

                ' Outlet enthalpy is the energy balance divided by the outlet flow; for example hi
                ' 500, Ko 0 and |F| 10 give 50.
                .Phase(tmpFlowOutIdx(1), PhaseConstants.phsFluid).Enthalpy = (hi - (Ko * Abs(.MolarFlow))) / Abs(.MolarFlow)
                .EnthalpyEnergy(tmpFlowOutIdx(1)) = .Phase(tmpFlowOutIdx(1), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                .Energy(tmpFlowOutIdx(1)) = .EnthalpyEnergy(tmpFlowOutIdx(1)) + (Ko * .MolarFlow)
            End With

            With tmpFlowOut(1).SegRes
                UpdateOk = PHFlash(ViewName, modIface.VleMethod(tmpFlowOut(1)), Solver.Enthalpy,
                    PresBody, TempBody, .Phase(tmpFlowOutIdx(1), 0), .Phase(tmpFlowOutIdx(1), 1), .Phase(tmpFlowOutIdx(1), 2),
                                            .Phase(tmpFlowOutIdx(1), 3), .Phase(tmpFlowOutIdx(1), 4), -32767.0#)
                Cnt = UpdateOk
            End With

            ' The inlet energy sum is rebuilt, and the balance is repeated with the outlet pipe's
            ' own velocity so that the final state refers to pipe conditions.
            hi = 0
            For j = 1 To tmpFlowIn.Count
                If Solver.UseKineticEnergy = 1 Then
                    Ki = 0.5 * (tmpFlowIn(j).SegRes.Velocity(tmpFlowInIdx(j)) ^ 2) * tmpFlowIn(j).SegRes.MolWt / 1000
                Else
                    Ki = 0.0#
                End If

                ho = (tmpFlowIn(j).SegRes.Phase(tmpFlowInIdx(j), PhaseConstants.phsFluid).Enthalpy + Ki)
                hi = hi + ho * Abs(tmpFlowIn(j).SegRes.MolarFlow)

            Next

            With tmpFlowOut(1).SegRes
                If Solver.UseKineticEnergy = 1 Then
                    Ko = 0.5 * (.Velocity(tmpFlowOutIdx(1)) ^ 2) * .MolWt / 1000
                Else
                    Ko = 0
                End If

                .Phase(tmpFlowOutIdx(1), PhaseConstants.phsFluid).Enthalpy = (hi - (Ko * Abs(.MolarFlow))) / Abs(.MolarFlow)
                .EnthalpyEnergy(tmpFlowOutIdx(1)) = .Phase(tmpFlowOutIdx(1), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                .Energy(tmpFlowOutIdx(1)) = .EnthalpyEnergy(tmpFlowOutIdx(1)) + (Ko * .MolarFlow)
            End With

            With tmpFlowOut(1).SegRes
                ' The first inlet's temperature seeds T for the flash at the outlet pipe pressure,
                ' and T is then stored as the outlet temperature.
                T = tmpFlowIn(1).SegRes.Temp(tmpFlowInIdx(1))
                Cnt = PHFlash(ViewName, modIface.VleMethod(tmpFlowOut(1)), Solver.Enthalpy, .PresProp(tmpFlowOutIdx(1)), T,
                        .Phase(tmpFlowOutIdx(1), 0), .Phase(tmpFlowOutIdx(1), 1), .Phase(tmpFlowOutIdx(1), 2),
                                            .Phase(tmpFlowOutIdx(1), 3), .Phase(tmpFlowOutIdx(1), 4), -32767.0#)
                ' Vapour fraction is read from the fraction of phase 1 after the flash.
                .VapourFraction(tmpFlowOutIdx(1)) = .Phase(tmpFlowOutIdx(1), 1).Fraction
                .Temp(tmpFlowOutIdx(1)) = T
                UpdateOk = TransportProperties(.PresProp(tmpFlowOutIdx(1)), .Temp(tmpFlowOutIdx(1)), .Phase(tmpFlowOutIdx(1), 0),
                    .Phase(tmpFlowOutIdx(1), 1), .Phase(tmpFlowOutIdx(1), 2),
                                            .Phase(tmpFlowOutIdx(1), 3), .Phase(tmpFlowOutIdx(1), 4))
                Cnt = UpdateOk
            End With

            ' For loss methods 2 and 3, an inlet velocity above 100 switches QrDamp on and marks
            ' that inlet's QrLast slot with -32767. Only the first such inlet is marked, because
            ' QrDamp is already True afterwards.
            If LossMethod = 2 Or LossMethod = 3 Then

                For j = 1 To tmpFlowIn.Count
                    qq = tmpFlowIn(j).SegRes.Velocity(tmpFlowInIdx(j))
                    If qq > 100 And Not QrDamp Then QrDamp = True : QrLast(j - 1) = -32767
                Next
            End If
        Else
            ' For a split, Q is the inlet flow magnitude and RatedFlow becomes rated flow per unit
            ' mass, so each outlet gets a share in proportion to its own mass flow.
            Q = Abs(tmpFlowIn(1).SegRes.MolarFlow)
            If tmpFlowIn(1).SegRes.RatedFlow = 0 Then
                RatedFlow = 0
            Else
                RatedFlow = Abs(tmpFlowIn(1).SegRes.RatedFlow / (tmpFlowIn(1).SegRes.MassFlow))
            End If
            With tmpFlowOut(1).SegRes
                ' Outlet 1 takes its own TestFlow(0) value as its flow, and outlet 2 receives the
                ' remainder.
                .MolarFlow = .TestFlow(0)
                .TestFlow(1) = .MolarFlow
                .Phase(tmpFlowOutIdx(1), 0).Composition.Copy(tmpFlowIn(1).SegRes.Phase(tmpFlowInIdx(1), 0).Composition)
                .MolWt = .Phase(tmpFlowOutIdx(1), 0).Composition.MolWt
                .MassFlow = .MolarFlow * .MolWt
                .RatedFlow = RatedFlow * .MassFlow
            End With

            With tmpFlowOut(2).SegRes
                ' The remainder's sign follows the connected end: positive when leaving through
                ' end 0, negative through end 1. For example, Q 10 with outlet 1 at -4 gives 6 at
                ' end 0 or -6 at end 1.
                If tmpFlowOutIdx(2) = 0 Then
                    .MolarFlow = (Q - Abs(tmpFlowOut(1).SegRes.MolarFlow))
                Else
                    .MolarFlow = -(Q - Abs(tmpFlowOut(1).SegRes.MolarFlow))
                End If
                .TestFlow(0) = .MolarFlow
                .TestFlow(1) = .MolarFlow
                ' Splitting does not change composition, so both outlets copy the inlet
                ' composition.
                .Phase(tmpFlowOutIdx(2), 0).Composition.Copy(tmpFlowIn(1).SegRes.Phase(tmpFlowInIdx(1), 0).Composition)
                .MolWt = .Phase(tmpFlowOutIdx(2), 0).Composition.MolWt
                .MassFlow = .MolarFlow * .MolWt
                .RatedFlow = RatedFlow * .MassFlow
            End With

            If Solver.UseKineticEnergy = 1 Then
                Ki = 0.5 * (tmpFlowIn(1).SegRes.Velocity(tmpFlowInIdx(1)) ^ 2) * tmpFlowIn(1).SegRes.MolWt / 1000
            Else
                Ki = 0.0#
            End If

            ' ho is the inlet's per-mole total energy, and each outlet later receives ho minus its
            ' own kinetic term.
            ho = tmpFlowIn(1).SegRes.Phase(tmpFlowInIdx(1), PhaseConstants.phsFluid).Enthalpy + Ki
            hi = ho * Abs(tmpFlowIn(1).SegRes.MolarFlow)
            With tmpFlowOut(1).SegRes
                If Solver.UseKineticEnergy = 1 Then
                    Ko = (0.5 * VelBody ^ 2 * tmpFlowIn(1).SegRes.MolWt) / 1000
                Else
                    Ko = 0
                End If

                ' Since hi equals ho times the inlet flow, this reduces to ho - Ko, using the body
                ' velocity and the inlet molecular weight.
                .Phase(tmpFlowOutIdx(1), PhaseConstants.phsFluid).Enthalpy = (hi - (Ko * Abs(tmpFlowIn(1).SegRes.MolarFlow))) / Abs(tmpFlowIn(1).SegRes.MolarFlow)
            End With

            With tmpFlowOut(1).SegRes
                ' Outlet 1 is first flashed at the tee body pressure and temperature before both
                ' outlets are finished at pipe conditions.
                UpdateOk = PHFlash(ViewName, modIface.VleMethod(tmpFlowOut(1)), Solver.Enthalpy, PresBody, TempBody,
                        .Phase(tmpFlowOutIdx(1), 0), .Phase(tmpFlowOutIdx(1), 1), .Phase(tmpFlowOutIdx(1), 2),
                                            .Phase(tmpFlowOutIdx(1), 3), .Phase(tmpFlowOutIdx(1), 4), -32767.0#)
                Cnt = UpdateOk
            End With

            For j = 1 To 2
                With tmpFlowOut(j).SegRes
                    'Kinetic energy
                    If Solver.UseKineticEnergy = 1 Then
                        Ko = 0.5 * (.Velocity(tmpFlowOutIdx(j)) ^ 2) * tmpFlowOut(j).SegRes.MolWt / 1000
                    Else
                        Ko = 0
                    End If

                    ' Each outlet gets the inlet total energy less its own kinetic term, then is
                    ' flashed at its pipe pressure starting from the inlet temperature.
                    .Phase(tmpFlowOutIdx(j), PhaseConstants.phsFluid).Enthalpy = ho - Ko
                    T = tmpFlowIn(1).SegRes.Temp(tmpFlowInIdx(1))

                    UpdateOk = PHFlash(ViewName, modIface.VleMethod(tmpFlowOut(j)), Solver.Enthalpy, .PresProp(tmpFlowOutIdx(j)), T, .Phase(tmpFlowOutIdx(j), 0),
                                            .Phase(tmpFlowOutIdx(j), 1), .Phase(tmpFlowOutIdx(j), 2), .Phase(tmpFlowOutIdx(j), 3),
                                            .Phase(tmpFlowOutIdx(j), 4), -32767.0#)
                    Cnt = UpdateOk

                    .VapourFraction(tmpFlowOutIdx(j)) = .Phase(tmpFlowOutIdx(j), 1).Fraction
                    .Temp(tmpFlowOutIdx(j)) = T
                    UpdateOk = TransportProperties(.PresProp(tmpFlowOutIdx(j)), .Temp(tmpFlowOutIdx(j)), .Phase(tmpFlowOutIdx(j), 0),
                                           .Phase(tmpFlowOutIdx(j), 1), .Phase(tmpFlowOutIdx(j), 2),
                                            .Phase(tmpFlowOutIdx(j), 3), .Phase(tmpFlowOutIdx(j), 4))
                    Cnt = UpdateOk

                    .EnthalpyEnergy(tmpFlowOutIdx(j)) = .Phase(tmpFlowOutIdx(j), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                    ' Stored energy adds the kinetic part back onto the enthalpy energy, both
                    ' signed by the outlet molar flow.
                    .Energy(tmpFlowOutIdx(j)) = .EnthalpyEnergy(tmpFlowOutIdx(j)) + (Ko * .MolarFlow)
                End With
            Next
        End If
        ' BlDone is set only after a successful balance, so the next call exits early.
        BlDone = True

        BalanceLoop = True
        Exit Function

' Any runtime error ends the method with False, and BlDone stays unset.
ErrHandler:
        BalanceLoop = False
    End Function

End Class
