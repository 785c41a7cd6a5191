' Fills in the unset streams around a three-way tee from the streams already solved, for layouts
' where flows run against the usual direction. One pass over the three connections sorts each
' calculable pipe into known or unset. Each group keeps its pipes and their connection end indexes
' in parallel collections keyed by pipe name. If the known streams are at least as many as the
' unset ones and account for every calculable stream, the one unset stream gets the mixed flow,
' composition and an energy-balanced enthalpy, and is flashed twice. If one stream is known and
' two are not, the missing flow is found by difference, or a recycle penalty is raised instead.
' Along the way it sets the field istee and the solver's DidRecycle and PenaltyCurrent, and passes
' VelBody, PresBody and TempBody to the energy and flash steps.
Option Strict Off
Option Explicit On

Imports System.Math


Partial Public Class clsTee
    Implements IUnitOp

    ''' <summary>
    ''' Balances the tee when the known and unknown streams are not in the usual orientation.
    ''' Returns 1 once unknown flows are set, and 0 when no pattern matches, the recycle check
    ''' fails or a step raises a runtime error, as in BalanceNormal.
    ''' </summary>
    Private Function BalanceWithLoopedSeparators() As Short

        ' Trivial only ever holds +1 or -1 and flips flow signs between pipe ends. iRatio collects
        ' the sum of enthalpy times absolute molar flow over the known streams. Ratio is the
        ' per-mole kinetic energy term added to an outlet enthalpy.
        Dim TotalExitFlow, VolFlow, iRatio, Trivial, Ratio, EnthalpyIn, EnthalpyOut As Double
        Dim cnt, ExitCount, iOutlet As Integer
        ' Each pipe collection is paired with an index collection. ExitStreamsInFlow goes with
        ' ExitStreamsNoFlowIdx, and ExitStreamsNoFlow with ExitStreamsNoFlowVector. Adds and
        ' removes are always made to both members of a pair, so item i of one matches item i of
        ' the other.
        Dim ExitStreamsInFlow, ExitStreamsNoFlow, ExitStreamsNoFlowIdx, ExitStreamsNoFlowVector As Collection
        Dim tmpPipe As clsPipe
        Dim Ph(4) As clsPhase
        Dim Result As Integer
        Dim CntlTemp As Double
        Dim VelRatio As Double

        ' Any runtime error, including a missing collection item or a duplicate key, jumps to L1,
        ' which returns 0 and releases the collections.
        On Error GoTo L1

        InitPhases(Ph)

        ' Cleared here so that only the wrong-way branch can report a recycle for this call.
        Solver.DidRecycle = False

        BalanceWithLoopedSeparators = 0

        ExitStreamsInFlow = New Collection
        ExitStreamsNoFlow = New Collection
        ExitStreamsNoFlowIdx = New Collection
        ExitStreamsNoFlowVector = New Collection
        ' ExitCount is the total number of attached streams with calced flows
        ExitCount = 0
        ' A connection with no pipe, or whose pipe cannot calculate, is skipped and not counted in
        ' ExitCount.
        For iOutlet = 0 To 2
            With lclConnections(iOutlet)
                If Not .Con Is Nothing Then
                    tmpPipe = .Con
                    If tmpPipe.CanCalc Then
                        ExitCount = ExitCount + 1
                        ' A stream is known when its flow sign matches the end it is attached by
                        ' and its first composition fraction is not -32767. That means end 1 with
                        ' positive flow, or end 0 with negative flow other than -32767. For
                        ' example, end 0 with flow -3 and a set composition is known, while end 0
                        ' with flow +3 is not.
                        If .Idx = 1 And tmpPipe.SegRes.MolarFlow > 0 And (Not tmpPipe.SegRes.Phase(.Idx).Composition(1) = -32767) Then
                            ' Both collections are keyed by pipe name. A second connection to the
                            ' same pipe fails the Add, which ends the balance with 0.
                            ExitStreamsInFlow.Add(tmpPipe, tmpPipe.itemName)
                            ExitStreamsNoFlowIdx.Add(.Idx, tmpPipe.itemName)
                        ElseIf .Idx = 0 And tmpPipe.SegRes.MolarFlow < 0 And (Not tmpPipe.SegRes.MolarFlow = -32767) And (Not tmpPipe.SegRes.Phase(.Idx).Composition(1) = -32767) Then
                            ExitStreamsInFlow.Add(tmpPipe, tmpPipe.itemName)
                            ExitStreamsNoFlowIdx.Add(.Idx, tmpPipe.itemName)
                        Else
                            ExitStreamsNoFlow.Add(tmpPipe, tmpPipe.itemName)
                            ExitStreamsNoFlowVector.Add(.Idx, tmpPipe.itemName)
                        End If
                        ' Here the flow test passed but the composition is -32767, so the Else
                        ' above put the pipe in the unset group. Removing it leaves the pipe
                        ' counted in ExitCount but in neither group, which makes the first case's
                        ' count test fail.
                        If .Idx = 1 And tmpPipe.SegRes.MolarFlow > 0 And tmpPipe.SegRes.Phase(.Idx).Composition(1) = -32767 Then
                            ExitStreamsNoFlow.Remove(tmpPipe.itemName)
                            ExitStreamsNoFlowVector.Remove(tmpPipe.itemName)
                        ElseIf .Idx = 0 And tmpPipe.SegRes.MolarFlow < 0 And (Not tmpPipe.SegRes.MolarFlow = -32767) And tmpPipe.SegRes.Phase(.Idx).Composition(1) = -32767 Then
                            ExitStreamsNoFlow.Remove(tmpPipe.itemName)
                            ExitStreamsNoFlowVector.Remove(tmpPipe.itemName)
                        End If
                    End If
                End If
            End With
        Next iOutlet

        ' Example: two known and one unset out of three counted gives 2 >= 1 and 2 + 1 = 3, so the
        ' sweeping case runs. A counted stream dropped by the removal above breaks the sum and
        ' skips this case. If every stream is known, reading ExitStreamsNoFlow(1) raises an error
        ' and the handler returns 0.
        If ExitStreamsInFlow.Count >= ExitStreamsNoFlow.Count And ExitStreamsInFlow.Count > 0 And ExitStreamsInFlow.Count + ExitStreamsNoFlow.Count = ExitCount Then
            ' this is a sweeping tee, and we know where the flows are
            istee = False
            ' Set before the work starts. Any later runtime error still resets it to 0 through the
            ' handler.
            BalanceWithLoopedSeparators = 1

            If ExitStreamsInFlow.Count = 1 Then
                ' push what comes into what leaves, and work out flow direction
                Trivial = 1
                ' Matching end indexes mean opposite sign conventions for the same physical
                ' direction. For example, a known stream on end 1 with flow +4 gives the unset
                ' stream on end 1 a flow of -4, but +4 if it sits on end 0.
                If ExitStreamsNoFlowIdx(1) = ExitStreamsNoFlowVector(1) Then Trivial = -1

                With ExitStreamsNoFlow(1).SegRes
                    .Phase(ExitStreamsNoFlowVector(1), 0).Composition.Copy(ExitStreamsInFlow(1).SegRes.Phase(ExitStreamsNoFlowIdx(1), 0).Composition)
                    .MolarFlow = Trivial * ExitStreamsInFlow(1).SegRes.MolarFlow
                    .MassFlow = Trivial * ExitStreamsInFlow(1).SegRes.MassFlow
                    ' MolWt comes from the composition just copied, so the mass flow above and
                    ' this value describe the same fluid.
                    .MolWt = .Phase(ExitStreamsNoFlowVector(1), 0).Composition.MolWt
                    .RatedFlow = Trivial * ExitStreamsInFlow(1).SegRes.RatedFlow
                End With

            Else  ' presumably, main tee with two sweeps... balance energy, to get pres
                TotalExitFlow = 0
                VolFlow = 0

                ' set No flow composition to total of inflows
                For cnt = 1 To Components.Count
                    ' gblFluidComps is a shared buffer, so its first Components.Count slots must
                    ' be zeroed before the component flows are summed into them.
                    gblFluidComps(cnt - 1) = 0
                Next
                For iOutlet = 1 To ExitStreamsInFlow.Count
                    With ExitStreamsInFlow(iOutlet).SegRes
                        Trivial = 1
                        ' Each known stream is compared against the single unset stream's end, so
                        ' flows entering on opposite conventions are added with consistent signs.
                        If ExitStreamsNoFlowIdx(iOutlet) = ExitStreamsNoFlowVector(1) Then Trivial = -1
                        TotalExitFlow = TotalExitFlow + Trivial * .MolarFlow
                        VolFlow = VolFlow + Trivial * .RatedFlow
                        For cnt = 1 To Components.Count
                            ' Adds fraction times signed molar flow, giving each component's net
                            ' molar flow. Dividing by TotalExitFlow below turns these back into
                            ' fractions.
                            gblFluidComps(cnt - 1) = gblFluidComps(cnt - 1) + .Phase(ExitStreamsNoFlowIdx(iOutlet), 0).Composition.Fraction(cnt) * Trivial * .MolarFlow
                        Next cnt
                    End With
                Next iOutlet
                With ExitStreamsNoFlow(1).SegRes
                    ' A zero net flow, for example +2 and -2, would divide by zero, so the first
                    ' known stream's composition is copied instead.
                    If Not TotalExitFlow = 0 Then
                        For cnt = 1 To Components.Count
                            .Phase(ExitStreamsNoFlowVector(1), 0).Composition.Fraction(cnt) = gblFluidComps(cnt - 1) / TotalExitFlow
                        Next cnt
                    Else
                        .Phase(ExitStreamsNoFlowVector(1), 0).Composition.Copy(ExitStreamsInFlow(1).SegRes.Phase(ExitStreamsNoFlowIdx(1), 0).Composition)
                    End If
                    ' Moves the total off exactly -32767, the value the classification and recycle
                    ' tests check for, so the stored flow is not mistaken for it.
                    If TotalExitFlow = -32767 Then
                        TotalExitFlow = -32767.00001
                    End If
                    .MolarFlow = TotalExitFlow
                    ' Mass flow inherits the sign of the net molar flow.
                    .MassFlow = .MolarFlow * .Phase(ExitStreamsNoFlowVector(1), 0).Composition.MolWt
                    .MolWt = .Phase(ExitStreamsNoFlowVector(1), 0).Composition.MolWt
                    .RatedFlow = VolFlow
                End With

            End If
            ' evaluate exit stream enthalpies
            iRatio = 0
            ' Sums enthalpy times absolute flow at each known stream's connected end. With kinetic
            ' energy on, 0.5·v²·MolWt/1000 is added per mole; for example, v = 10 and MolWt = 20
            ' adds 1.0.
            For iOutlet = 1 To ExitStreamsInFlow.Count
                If Solver.UseKineticEnergy = 1 Then
                    Ratio = 0.5 * ExitStreamsInFlow(iOutlet).SegRes.Velocity(ExitStreamsNoFlowIdx(iOutlet)) ^ 2 * ExitStreamsInFlow(iOutlet).SegRes.MolWt / 1000
                Else
                    Ratio = 0
                End If
                EnthalpyOut = ExitStreamsInFlow(iOutlet).SegRes.Phase(ExitStreamsNoFlowIdx(iOutlet), PhaseConstants.phsFluid).Enthalpy + Ratio
                iRatio = iRatio + EnthalpyOut * Abs(ExitStreamsInFlow(iOutlet).SegRes.MolarFlow)
            Next iOutlet

            ' this is now the inlet, no flow stream flowing outwards
            With ExitStreamsNoFlow(1).SegRes

                ' evaluate inlet enthalpy at same press
                If Solver.UseKineticEnergy = 1 Then
                    ' kg/s * m^2/s^2 / 1000 = kJ/s
                    EnthalpyIn = 0.5 * VelBody ^ 2 * .MolWt / 1000 ' kJ
                Else
                    EnthalpyIn = 0
                End If

                ' Whatever energy the known streams carry, minus the kinetic part, is spread over
                ' the unset stream's flow. For example, iRatio 100, flow magnitude 4 and
                ' EnthalpyIn 0.5 give (100 - 2) / 4 = 24.5. This first pass uses VelBody for the
                ' kinetic term.
                .Phase(ExitStreamsNoFlowVector(1), PhaseConstants.phsFluid).Enthalpy = (iRatio - EnthalpyIn * Abs(.MolarFlow)) / Abs(.MolarFlow)
                ' EnthalpyEnergy uses the signed flow, and Energy then adds the kinetic part back
                ' on with the same sign.
                .EnthalpyEnergy(ExitStreamsNoFlowVector(1)) = .Phase(ExitStreamsNoFlowVector(1), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                .Energy(ExitStreamsNoFlowVector(1)) = .EnthalpyEnergy(ExitStreamsNoFlowVector(1)) + EnthalpyIn * .MolarFlow

            End With

            ' The flash runs on the unset stream's phases with Solver.Enthalpy, PresBody and
            ' TempBody. Result is not inspected here, so a failed flash leaves the return value
            ' unchanged.
            With ExitStreamsNoFlow(1).SegRes

                ' back calc to get pressure
                Result = PHFlash(ViewName, VleMethod(ExitStreamsNoFlow(1)), Solver.Enthalpy, PresBody, TempBody, .Phase(ExitStreamsNoFlowVector(1), 0), .Phase(ExitStreamsNoFlowVector(1), 1), .Phase(ExitStreamsNoFlowVector(1), 2), .Phase(ExitStreamsNoFlowVector(1), 3), .Phase(ExitStreamsNoFlowVector(1), 4), -32767)

            End With

            ' sweeping tee exit pressure problem is solved,
            ' but outlet enthalpy may now have changed due to new pressure
            iRatio = 0
            ' Same sum as the first pass; any change to one loop has to be made to the other as
            ' well.
            For iOutlet = 1 To ExitStreamsInFlow.Count
                If Solver.UseKineticEnergy = 1 Then
                    Ratio = 0.5 * ExitStreamsInFlow(iOutlet).SegRes.Velocity(ExitStreamsNoFlowIdx(iOutlet)) ^ 2 * ExitStreamsInFlow(iOutlet).SegRes.MolWt / 1000
                Else
                    Ratio = 0
                End If
                EnthalpyOut = ExitStreamsInFlow(iOutlet).SegRes.Phase(ExitStreamsNoFlowIdx(iOutlet), PhaseConstants.phsFluid).Enthalpy + Ratio
                iRatio = iRatio + EnthalpyOut * Abs(ExitStreamsInFlow(iOutlet).SegRes.MolarFlow)
            Next iOutlet

            ' this is now the inree flow upstream of the Tee
            With ExitStreamsNoFlow(1).SegRes

                ' evaluate inlet enthalpy at same press
                If Solver.UseKineticEnergy = 1 Then
                    ' kg/s * m^2/s^2 / 1000 = kJ/s
                    EnthalpyIn = 0.5 * .Velocity(ExitStreamsNoFlowVector(1)) ^ 2 * .MolWt / 1000 ' kJ
                Else
                    EnthalpyIn = 0
                End If

                ' Unlike the first pass, the kinetic term here uses the unset stream's own
                ' velocity instead of VelBody.
                .Phase(ExitStreamsNoFlowVector(1), PhaseConstants.phsFluid).Enthalpy = (iRatio - EnthalpyIn * Abs(.MolarFlow)) / Abs(.MolarFlow)
                .EnthalpyEnergy(ExitStreamsNoFlowVector(1)) = .Phase(ExitStreamsNoFlowVector(1), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                .Energy(ExitStreamsNoFlowVector(1)) = .EnthalpyEnergy(ExitStreamsNoFlowVector(1)) + EnthalpyIn * .MolarFlow

            End With

            ' In order to not disturb sweeping tee enthalpy
            ' DO calc BODY condition flash for given BODY enthalpy
            With ExitStreamsNoFlow(1).SegRes

                ' The first known stream's temperature at its connected end becomes the
                ' controlling temperature for the unset stream.
                CntlTemp = ExitStreamsInFlow(1).SegRes.Temp(ExitStreamsNoFlowIdx(1))

                ' Flashes at the stream's own end pressure rather than PresBody, so the
                ' body-condition result above is left as it was.
                Result = PHFlash(ViewName, VleMethod(ExitStreamsNoFlow(1)), Solver.Enthalpy, .PresProp(ExitStreamsNoFlowVector(1)), CntlTemp, .Phase(ExitStreamsNoFlowVector(1), 0), .Phase(ExitStreamsNoFlowVector(1), 1), .Phase(ExitStreamsNoFlowVector(1), 2), .Phase(ExitStreamsNoFlowVector(1), 3), .Phase(ExitStreamsNoFlowVector(1), 4), -32767)

                .VapourFraction(ExitStreamsNoFlowVector(1)) = .Phase(ExitStreamsNoFlowVector(1), 1).Fraction
                ' Written after the flash, so the stored temperature is CntlTemp whatever the
                ' flash itself returned.
                .Temp(ExitStreamsNoFlowVector(1)) = CntlTemp

                ' Transport properties are evaluated at the final pressure and temperature, so
                ' this must stay last in the sequence.
                Result = TransportProperties(.PresProp(ExitStreamsNoFlowVector(1)), .Temp(ExitStreamsNoFlowVector(1)), .Phase(ExitStreamsNoFlowVector(1), 0), .Phase(ExitStreamsNoFlowVector(1), 1), .Phase(ExitStreamsNoFlowVector(1), 2), .Phase(ExitStreamsNoFlowVector(1), 3), .Phase(ExitStreamsNoFlowVector(1), 4))

            End With

        ElseIf ExitStreamsNoFlow.Count = 2 And ExitStreamsInFlow.Count = 1 Then
            ' this is a one in, two wrong way, extraction tee
            ' this is a recycle, with complex reversed flows in/out

            istee = True

            ' for checking purposes
            BalanceWithLoopedSeparators = 0

            ' push WRONG WAY flow
            ExitCount = 0
            ' Counts the unset streams whose flow is not -32767. cnt ends up as the index of the
            ' last such stream, and is only used when exactly one is found.
            For iOutlet = 1 To 2
                If ExitStreamsNoFlow(iOutlet).SegRes.MolarFlow <> -32767 Then
                    ExitCount = ExitCount + 1
                    cnt = iOutlet
                End If
            Next

            ' is just one stream working the wrong way
            If ExitCount = 1 Then

                ' If the one stream that already has a flow carries more than the single known
                ' stream, the flows cannot balance. The return stays 0 and the excess becomes the
                ' penalty; for example, 7 against 5 gives a penalty of 2.
                If Abs(ExitStreamsNoFlow(cnt).SegRes.MolarFlow) > Abs(ExitStreamsInFlow(1).SegRes.MolarFlow) Then
                    Solver.DidRecycle = True
                    Solver.PenaltyCurrent = Abs(Abs(ExitStreamsNoFlow(cnt).SegRes.MolarFlow) - Abs(ExitStreamsInFlow(1).SegRes.MolarFlow))
                Else

                    ' Any error raised in the fill below still turns this into 0 through the
                    ' handler.
                    BalanceWithLoopedSeparators = 1
                    For iOutlet = 1 To 2
                        'add flow back to model if was recycled
                        With ExitStreamsNoFlow(iOutlet).SegRes
                            If .MolarFlow = -32767 Then
                                ' 3 - iOutlet selects the other unset stream. The missing flow is
                                ' the known magnitude minus the other's magnitude, for example 5 -
                                ' 3 = 2, negated when the stream is attached by end 1.
                                .MolarFlow = Abs(ExitStreamsInFlow(1).SegRes.MolarFlow) - Abs(ExitStreamsNoFlow(3 - iOutlet).SegRes.MolarFlow)
                                Trivial = 1
                                If ExitStreamsNoFlowVector(iOutlet) = 1 Then Trivial = -1
                                .MolarFlow = .MolarFlow * Trivial
                            End If

                            ' Both unset streams take the known stream's composition unchanged,
                            ' since splitting one stream does not change its mix.
                            .Phase(ExitStreamsNoFlowVector(iOutlet), 0).Composition.Copy(ExitStreamsInFlow(1).SegRes.Phase(ExitStreamsNoFlowIdx(1), 0).Composition)
                            .MassFlow = .MolarFlow * .Phase(ExitStreamsNoFlowVector(iOutlet), 0).Composition.MolWt
                            .MolWt = .Phase(ExitStreamsNoFlowVector(iOutlet), 0).Composition.MolWt

                            Trivial = 1
                            ' Trivial here flips the energy and rated flow shares, not the molar
                            ' flow set above.
                            If ExitStreamsNoFlowIdx(1) = ExitStreamsNoFlowVector(iOutlet) Then Trivial = -1

                            ' VelRatio is this stream's share of the known flow. The zero test
                            ' avoids dividing by a zero known flow.
                            If ExitStreamsInFlow(1).SegRes.MolarFlow = 0 Then
                                VelRatio = 0
                            Else : VelRatio = Abs(.MolarFlow / ExitStreamsInFlow(1).SegRes.MolarFlow)
                            End If

                            ' The known stream's total energy is scaled by the same flow share,
                            ' for example a share of 0.4 gives 40 % of it.
                            .Energy(ExitStreamsNoFlowVector(iOutlet)) = Trivial * VelRatio * ExitStreamsInFlow(1).SegRes.Energy(ExitStreamsNoFlowIdx(1))
                            If Solver.UseKineticEnergy = 1 Then
                                ' kg/s * m^2/s^2 / 1000 = kJ/s
                                EnthalpyIn = 0.5 * .Velocity(ExitStreamsNoFlowVector(iOutlet)) ^ 2 * 0.001 * .MolWt  ' kW
                            Else
                                EnthalpyIn = 0
                            End If
                            ' With no flow share there is no energy to divide, so the known
                            ' stream's enthalpy is copied instead of dividing by a zero flow.
                            If Not VelRatio = 0 Then

                                .EnthalpyEnergy(ExitStreamsNoFlowVector(iOutlet)) = .Energy(ExitStreamsNoFlowVector(iOutlet)) - EnthalpyIn * .MolarFlow ' kW
                                .Phase(ExitStreamsNoFlowVector(iOutlet), 0).Enthalpy = .EnthalpyEnergy(ExitStreamsNoFlowVector(iOutlet)) / .MolarFlow

                            Else
                                .EnthalpyEnergy(ExitStreamsNoFlowVector(iOutlet)) = 0
                                .Phase(ExitStreamsNoFlowVector(iOutlet), 0).Enthalpy = ExitStreamsInFlow(1).SegRes.Phase(ExitStreamsNoFlowIdx(1), 0).Enthalpy
                            End If

                            ' Rated flow is split by the same share and sign as energy.
                            .RatedFlow = Trivial * VelRatio * ExitStreamsInFlow(1).SegRes.RatedFlow

                        End With
                    Next iOutlet

                    ' assume below calc is successful
                    BalanceWithLoopedSeparators = 1

                    ' evaluate exit stream enthalpies
                    If Solver.UseKineticEnergy = 1 Then
                        ' kg/s * m^2/s^2 / 1000 = kJ/s
                        Ratio = 0.5 * ExitStreamsInFlow(1).SegRes.Velocity(ExitStreamsNoFlowIdx(1)) ^ 2 * ExitStreamsInFlow(1).SegRes.MolWt / 1000 ' kJ
                    Else
                        Ratio = 0
                    End If

                    ' Only the single known stream feeds the body balance, so the sum has one term
                    ' instead of a loop.
                    EnthalpyOut = ExitStreamsInFlow(1).SegRes.Phase(ExitStreamsNoFlowIdx(1), PhaseConstants.phsFluid).Enthalpy + Ratio

                    iRatio = EnthalpyOut * Abs(ExitStreamsInFlow(1).SegRes.MolarFlow)

                    With ExitStreamsNoFlow(1).SegRes

                        ' evaluate inlet enthalpy at same press
                        If Solver.UseKineticEnergy = 1 Then
                            ' kg/s * m^2/s^2 / 1000 = kJ/s
                            EnthalpyIn = 0.5 * VelBody ^ 2 * ExitStreamsInFlow(1).SegRes.MolWt / 1000 ' kJ
                        Else
                            EnthalpyIn = 0
                        End If

                        ' With one known stream this removes the body kinetic term from its own
                        ' enthalpy, using the known MolWt and VelBody. The result is written to
                        ' the first unset stream before the body flash.
                        .Phase(ExitStreamsNoFlowVector(1), PhaseConstants.phsFluid).Enthalpy = (iRatio - EnthalpyIn * Abs(ExitStreamsInFlow(1).SegRes.MolarFlow)) / Abs(ExitStreamsInFlow(1).SegRes.MolarFlow)

                    End With

                    With ExitStreamsNoFlow(1).SegRes

                        ' back calc to get pressure
                        Result = PHFlash(ViewName, VleMethod(ExitStreamsNoFlow(1)), Solver.Enthalpy, PresBody, TempBody, .Phase(ExitStreamsNoFlowVector(1), 0), .Phase(ExitStreamsNoFlowVector(1), 1), .Phase(ExitStreamsNoFlowVector(1), 2), .Phase(ExitStreamsNoFlowVector(1), 3), .Phase(ExitStreamsNoFlowVector(1), 4), -32767)

                    End With

                    ' Both unset streams are then flashed at the known stream's end temperature.
                    CntlTemp = ExitStreamsInFlow(1).SegRes.Temp(ExitStreamsNoFlowIdx(1))

                    For iOutlet = 1 To 2
                        With ExitStreamsNoFlow(iOutlet).SegRes
                            ' this could knock-on to the other connected streams
                            If Solver.UseKineticEnergy = 1 Then
                                ' kg/s * m^2/s^2 / 1000 = kJ/s
                                EnthalpyIn = 0.5 * .Velocity(ExitStreamsNoFlowVector(iOutlet)) ^ 2 * ExitStreamsNoFlow(iOutlet).SegRes.MolWt / 1000  ' kJ
                            Else
                                EnthalpyIn = 0
                            End If
                            ' Each unset stream gets the known stream's total outlet enthalpy
                            ' minus its own kinetic term, so each stream's enthalpy plus kinetic
                            ' energy per mole equals the known stream's.
                            .Phase(ExitStreamsNoFlowVector(iOutlet), PhaseConstants.phsFluid).Enthalpy = EnthalpyOut - EnthalpyIn

                            ' Each stream is flashed at its own end pressure, so the two can
                            ' settle at different phase splits.
                            Result = PHFlash(ViewName, VleMethod(ExitStreamsNoFlow(iOutlet)), Solver.Enthalpy, .PresProp(ExitStreamsNoFlowVector(iOutlet)), CntlTemp, .Phase(ExitStreamsNoFlowVector(iOutlet), 0), .Phase(ExitStreamsNoFlowVector(iOutlet), 1), .Phase(ExitStreamsNoFlowVector(iOutlet), 2), .Phase(ExitStreamsNoFlowVector(iOutlet), 3), .Phase(ExitStreamsNoFlowVector(iOutlet), 4), -32767)

                            .VapourFraction(ExitStreamsNoFlowVector(iOutlet)) = .Phase(ExitStreamsNoFlowVector(iOutlet), 1).Fraction

                            .Temp(ExitStreamsNoFlowVector(iOutlet)) = CntlTemp

                            Result = TransportProperties(.PresProp(ExitStreamsNoFlowVector(iOutlet)), .Temp(ExitStreamsNoFlowVector(iOutlet)), .Phase(ExitStreamsNoFlowVector(iOutlet), 0), .Phase(ExitStreamsNoFlowVector(iOutlet), 1), .Phase(ExitStreamsNoFlowVector(iOutlet), 2), .Phase(ExitStreamsNoFlowVector(iOutlet), 3), .Phase(ExitStreamsNoFlowVector(iOutlet), 4))

                            ' Energies are recomputed from the flashed enthalpy and the signed
                            ' flow, replacing the share-based values set earlier in this branch.
                            .EnthalpyEnergy(ExitStreamsNoFlowVector(iOutlet)) = .Phase(ExitStreamsNoFlowVector(iOutlet), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                            .Energy(ExitStreamsNoFlowVector(iOutlet)) = .EnthalpyEnergy(ExitStreamsNoFlowVector(iOutlet)) + EnthalpyIn * .MolarFlow

                        End With
                    Next iOutlet

                End If

            End If

        End If

' Both normal completion and the error path pass through here, so the collections are always
' released.
exitprocedure:
        ExitStreamsInFlow = Nothing
        ExitStreamsNoFlow = Nothing
        ExitStreamsNoFlowIdx = Nothing
        ExitStreamsNoFlowVector = Nothing
        Exit Function
L1:
        ' Any runtime error gives a 0 return. Changes made to streams before the error are not
        ' rolled back.
        BalanceWithLoopedSeparators = 0
        Resume exitprocedure
    End Function

End Class
