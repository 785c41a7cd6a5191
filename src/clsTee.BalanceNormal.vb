' Solves the material and energy balance across a three-way tee when flow is not zero. Each
' connected pipe end is sorted into feeds (flow entering the tee) and receivers (flow leaving, or
' not yet set). In a loop system the sorting goes by flow sign; otherwise it goes by the BalEnd
' and TearEnd choices. One or two feeds into one receiver are mixed by summing component flows and
' enthalpy fluxes, while one feed into two receivers is split by trial flows or a tear factor.
' Each receiver end is then PH-flashed and given transport properties. The result is 1 after a
' balance, -1 for a loop tee with one feed and one receiver found, and 0 otherwise or on any
' runtime error.
#Region "Imports"

Imports System
Imports System.Math

#End Region

Partial Public Class clsTee
    Implements IUnitOp

    ''' <summary>
    ''' LoopSys chooses how connections are classified: by the sign of each pipe's MolarFlow when
    ''' True, or by the tee's BalEnd and TearEnd settings when False.
    ''' </summary>
    Private Function BalanceNormal(ByRef LoopSys As Boolean) As Short

        ' Perform material balance for normal flow (not zero flow)

        Dim GoodConnections As Integer, I As Integer
        Dim K As Integer, PipeList As New Collection, ConList As New Collection
        Dim BadPipeList As New Collection, BadConList As New Collection
        Dim PresFac As Double, Direction As Double, CurrentPipe As clsPipe
        Dim KinEnergy As Double, TotFlowMix As Double
        Dim EnthalpyMix As Double, EB As Double, ErrorVleCalc As Integer
        Dim Temp As Double, Frac As Double, TotalRated As Double
        Dim SegRes(1) As clsSegRes, SegResB(1) As clsSegRes

        ' Any runtime error stops the balance and returns 0, so later steps do not run on stale
        ' or partial values.
        On Error GoTo L1

        ' Set the initial flow in the tee branches

        If LoopSys Then

            ' Loop system so do everything

            GoodConnections = 0

            ' For each of the three connections, .Idx is the end of the pipe that meets the tee,
            ' and positive MolarFlow runs from end 0 to end 1.
            For I = 0 To 2
                With lclConnections(I)
                    If .Con IsNot Nothing Then
                        CurrentPipe = .Con
                        If CurrentPipe.CanCalc Then
                            'assume min of Segres filled
                            GoodConnections = GoodConnections + 1
                            ' End 1 with flow of zero or more, or end 0 with flow of zero or less,
                            ' means fluid enters the tee; -32767 marks an unset value. Up to the
                            ' second heat-balance iteration a feed also needs a set composition,
                            ' and a receiver is only taken while its composition is still unset.
                            If .Idx = 1 And CurrentPipe.SegRes.MolarFlow >= 0 And _
                            (CurrentPipe.SegRes.Phase(.Idx, 0).Composition(1) _
                            <> -32767 Or Solver.HeatBalIter > 1) Then
                                ' Connection into tee
                                PipeList.Add(CurrentPipe)
                                ConList.Add(.Idx)
                            ElseIf .Idx = 0 And CurrentPipe.SegRes.MolarFlow <= 0 And _
                            CurrentPipe.SegRes.MolarFlow <> -32767 And (CurrentPipe.SegRes.Phase(.Idx, 0).Composition(1) _
                            <> -32767 Or Solver.HeatBalIter > 1) Then
                                ' Connection into tee
                                PipeList.Add(CurrentPipe)
                                ConList.Add(.Idx)
                            ' The mirror cases are end 0 with positive flow and end 1 with
                            ' negative flow: fluid leaves the tee into this pipe, so its values
                            ' are computed here.
                            ElseIf .Idx = 0 And CurrentPipe.SegRes.MolarFlow > 0 And (CurrentPipe.SegRes.Phase(.Idx, 0).Composition(1) _
                            = -32767 Or Solver.HeatBalIter > 1) Then
                                ' Flow out of tee, or not established, set composition of MolarFlow
                                BadPipeList.Add(CurrentPipe)
                                BadConList.Add(.Idx)
                            ElseIf .Idx = 1 And CurrentPipe.SegRes.MolarFlow < 0 And _
                            CurrentPipe.SegRes.MolarFlow <> -32767 And (CurrentPipe.SegRes.Phase(.Idx, 0).Composition(1) _
                            = -32767 Or Solver.HeatBalIter > 1) Then
                                ' Flow out of tee, or not established, set composition of MolarFlow
                                BadPipeList.Add(CurrentPipe)
                                BadConList.Add(.Idx)
                            End If
                        End If
                    End If
                End With
            Next I

            ' See if there are any preceding connections
            K = 0
            For I = 1 To BadPipeList.Count
                If BadPipeList.Item(I).SegRes.MassFlow _
                <> -32767 Then K = K + 1
            Next I
        Else
            ' First pass through solution reading equations
            If Not IsTear Then

                ' Not tear so use everything

                For I = 0 To 2
                    ' Outside a loop the BalEnd connection is always the one to compute and is
                    ' added without the Nothing or CanCalc checks the feeds get.
                    If BalEnd = I Then
                        BadPipeList.Add(lclConnections(I).Con)
                        BadConList.Add(lclConnections(I).Idx)
                    Else
                        If lclConnections(I).Con IsNot Nothing Then
                            If lclConnections(I).Con.CanCalc Then
                                ' Connection into tee
                                PipeList.Add(lclConnections(I).Con)
                                ConList.Add(lclConnections(I).Idx)
                            End If
                        End If
                    End If
                Next I

            Else
                For I = 0 To 2
                    ' At a tear tee both BalEnd and TearEnd are computed, and the single remaining
                    ' connection is the feed.
                    If BalEnd = I Or TearEnd = I Then
                        ' Tear point 
                        BadPipeList.Add(lclConnections(I).Con)
                        BadConList.Add(lclConnections(I).Idx)
                    Else
                        ' Connection into tee
                        PipeList.Add(lclConnections(I).Con)
                        ConList.Add(lclConnections(I).Idx)
                    End If
                Next I
            End If
        End If
        'this approach seems similar to non-loop heat balance iteration
        ' Assume flows further downstream are established 
        ' need to check if any are ready as now calc order is not set
        BalanceNormal = 0
        ' With no feed to take values from, or no receiver to fill, the function returns 0 with no
        ' pipe changed.
        If PipeList.Count = 0 Then GoTo exitprocedure
        If BadPipeList.Count = 0 Then GoTo exitprocedure

        ' Material balance
        If PipeList.Count = 1 And BadPipeList.Count = 1 And GoodConnections = 3 Then
            GoodPipe1 = PipeList.Item(1)
            GoodPipe2 = BadPipeList.Item(1)
            Return -1
        End If
        ' Both lists are non-empty and hold at most three entries between them. This branch
        ' therefore covers one or two feeds into one receiver, and the Else branch is exactly one
        ' feed into two receivers.
        If Not (PipeList.Count < BadPipeList.Count) Then
            ' Incoming connections mix into the outgoing connection
            If PipeList.Count = 1 Then
                Direction = 1
                ' When feed and receiver meet the tee at the same pipe end, the receiver's flow
                ' runs the opposite way along its pipe. A feed of 5 at end 1 into a receiver at
                ' end 1 gives the receiver -5.
                If ConList(1) = BadConList(1) Then Direction = -1
                With BadPipeList.Item(1).SegRes
                    .Phase(BadConList(1), 0).Composition.Copy(PipeList.Item(1).SegRes.Phase(ConList(1), 0).Composition)
                    .MolarFlow = Direction * PipeList.Item(1).SegRes.MolarFlow
                    .MassFlow = Direction * PipeList.Item(1).SegRes.MassFlow
                    .MolWt = .Phase(BadConList(1), 0).Composition.MolWt
                    .RatedFlow = Direction * PipeList.Item(1).SegRes.RatedFlow
                End With
                BalanceNormal = 1
            Else
                ' gblFluidComps is shared scratch for component molar flows and is cleared first.
                ' For example, feeds of 3 at end 1 and -2 at end 0 into a receiver at end 0 get
                ' directions +1 and -1, so TotFlowMix = 3 + 2 = 5. Each receiver fraction is then
                ' the signed sum of x times flow, divided by 5.
                TotFlowMix = 0
                TotalRated = 0
                For I = 1 To Components.Count
                    gblFluidComps(I - 1) = 0
                Next I
                For K = 1 To PipeList.Count
                    With PipeList.Item(K).SegRes
                        Direction = 1
                        If ConList(K) = BadConList(1) Then Direction = -1
                        TotFlowMix = TotFlowMix + Direction * .MolarFlow
                        TotalRated = TotalRated + Direction * .RatedFlow
                        For I = 1 To Components.Count
                            gblFluidComps(I - 1) = gblFluidComps(I - 1) + .Phase(ConList(K), 0).Composition.Fraction(I) * Direction * .MolarFlow
                        Next I
                    End With
                Next K
                With BadPipeList.Item(1).SegRes
                    ' A zero total would divide by zero, so the first feed's composition is copied
                    ' instead.
                    If TotFlowMix <> 0 Then
                        For I = 1 To Components.Count
                            .Phase(BadConList(1), 0).Composition.Fraction(I) = gblFluidComps(I - 1) / TotFlowMix
                        Next I
                    Else
                        .Phase(BadConList(1), 0).Composition.Copy(PipeList.Item(1).SegRes.Phase(ConList(1), 0).Composition)
                    End If
                    .MolarFlow = TotFlowMix
                    .MassFlow = .MolarFlow * .Phase(BadConList(1), 0).Composition.MolWt()
                    .MolWt = .Phase(BadConList(1), 0).Composition.MolWt()
                    .RatedFlow = TotalRated
                End With
                BalanceNormal = 1
            End If

            ' The enthalpy flux uses absolute flows so that pipe sign conventions cannot cancel.
            ' Kinetic energy per mole is 0.5·v²·MolWt/1000 when Solver.UseKineticEnergy is 1.
            EnthalpyMix = 0
            For K = 1 To PipeList.Count
                If Solver.UseKineticEnergy = 1 Then KinEnergy = 0.5 * PipeList.Item(K).SegRes.Velocity(ConList(K)) ^ 2 * _
                PipeList.Item(K).SegRes.MolWt / 1000 Else KinEnergy = 0
                EnthalpyMix = EnthalpyMix + (PipeList.Item(K).SegRes.Phase(ConList(K), PhaseConstants.phsFluid).Enthalpy + KinEnergy) * Abs(PipeList.Item(K).SegRes.MolarFlow)
            Next K

            With BadPipeList.Item(1).SegRes

                ' The first estimate uses the tee body velocity and is flashed at the body
                ' pressure and temperature. With EnthalpyMix 500, |F| 5 and KE 2, the receiver
                ' enthalpy is (500 − 10)/5 = 98.
                If Solver.UseKineticEnergy = 1 Then KinEnergy = (0.5 * (VelBody ^ 2) * .MolWt) / 1000 Else KinEnergy = 0
                .Phase(BadConList(1), PhaseConstants.phsFluid).Enthalpy = (EnthalpyMix - KinEnergy * Abs(.MolarFlow)) / Abs(.MolarFlow)
                .EnthalpyEnergy(BadConList(1)) = .Phase(BadConList(1), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                'assume same level for pressure calculations............... check for head...
                .Energy(BadConList(1)) = .EnthalpyEnergy(BadConList(1)) + KinEnergy * .MolarFlow
            End With

            'Because there is no velocity degree of freedom the KE energy calculated is fixed. i.e. Based on the velocity calculated in the 2M column
            'This is consistent with the pressure balance ignoring KE above
            With BadPipeList.Item(1).SegRes
                ErrorVleCalc = CInt(PHFlash(ViewName, modIface.VleMethod(BadPipeList.Item(1)), Solver.Enthalpy, PresBody, TempBody, .Phase(BadConList(1), 0), .Phase(BadConList(1), 1), .Phase(BadConList(1), 2), .Phase(BadConList(1), 3), _
                      .Phase(BadConList(1), 4), -32767))
            End With

            ' The flux is summed again, and this time the kinetic-energy term uses the receiver
            ' pipe's own velocity at its tee end, so the stored enthalpy and Energy match that
            ' pipe.
            EnthalpyMix = 0
            For K = 1 To PipeList.Count
                If Solver.UseKineticEnergy = 1 Then KinEnergy = 0.5 * PipeList.Item(K).SegRes.Velocity(ConList(K)) ^ 2 * _
                PipeList.Item(K).SegRes.MolWt / 1000 Else KinEnergy = 0
                EnthalpyMix = EnthalpyMix + (PipeList.Item(K).SegRes.Phase(ConList(K), PhaseConstants.phsFluid).Enthalpy + KinEnergy) * Abs(PipeList.Item(K).SegRes.MolarFlow)
            Next K

            With BadPipeList.Item(1).SegRes
                If Solver.UseKineticEnergy = 1 Then KinEnergy = 0.5 * .Velocity(BadConList(1)) ^ 2 * .MolWt / 1000 Else KinEnergy = 0
                .Phase(BadConList(1), PhaseConstants.phsFluid).Enthalpy = (EnthalpyMix - KinEnergy * Abs(.MolarFlow)) / Abs(.MolarFlow)

                .EnthalpyEnergy(BadConList(1)) = .Phase(BadConList(1), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                .Energy(BadConList(1)) = .EnthalpyEnergy(BadConList(1)) + KinEnergy * .MolarFlow
            End With

            With BadPipeList.Item(1).SegRes
                ' Temp starts as the first feed's end temperature and is passed to the flash at
                ' the receiver's end pressure. The vapour fraction is then read from phase 1, and
                ' transport properties are computed at the resulting state.
                Temp = PipeList.Item(1).SegRes.Temp(ConList(1))
                ErrorVleCalc = CInt(PHFlash(ViewName, modIface.VleMethod(BadPipeList.Item(1)), Solver.Enthalpy, .PresProp(BadConList(1)), Temp, .Phase(BadConList(1), 0), .Phase(BadConList(1), 1), .Phase(BadConList(1), 2), .Phase(BadConList(1), 3), _
                      .Phase(BadConList(1), 4), -32767))
                .VapourFraction(BadConList(1)) = .Phase(BadConList(1), 1).Fraction
                .Temp(BadConList(1)) = Temp
                ErrorVleCalc = CInt(TransportProperties(.PresProp(BadConList(1)), .Temp(BadConList(1)), .Phase(BadConList(1), 0), .Phase(BadConList(1), 1), .Phase(BadConList(1), 2), .Phase(BadConList(1), 3), _
                      .Phase(BadConList(1), 4)))
            End With

            'Use input parameter to turn OFF Damping
            If LossMethod = 2 Or LossMethod = 3 Then
                For K = 1 To PipeList.Count
                    'with force at least one pass above 100 m/s this should only happen if a gd guess would go mach
                    If PipeList.Item(K).SegRes.Velocity(ConList.Item(K)) > 100 And Not QrDamp Then
                        QrDamp = True
                        QrLast(K - 1) = -32767
                    End If
                Next K
            End If
        Else
            ' Incoming connection splits into the outgoing connections
            If LoopSys Then
                ' In a loop split, each receiver takes its own TestFlow(0) as its MolarFlow, and
                ' rated flow is shared by the ratio of test flows. For example, feed TestFlow 10
                ' and receiver TestFlow 4 give Frac 0.4, so the receiver gets ±0.4 of the feed's
                ' RatedFlow; a zero feed test flow gives 0.
                For I = 1 To 2
                    With BadPipeList.Item(I).SegRes
                        .MolarFlow = .TestFlow(0)
                        .Phase(BadConList(I), 0).Composition.Copy(PipeList.Item(1).SegRes.Phase(ConList(1), 0).Composition)
                        .MassFlow = .MolarFlow * .Phase(BadConList(I), 0).Composition.MolWt
                        .MolWt = .Phase(BadConList(I), 0).Composition.MolWt
                        Direction = 1
                        If ConList(1) = BadConList(I) Then Direction = -1
                        If PipeList.Item(1).SegRes.TestFlow(0) = 0 Then
                            Frac = 0
                        Else
                            Frac = Abs(.TestFlow(0) / PipeList.Item(1).SegRes.TestFlow(0))
                        End If
                        .RatedFlow = Direction * Frac * PipeList.Item(1).SegRes.RatedFlow
                    End With
                Next I
                BalanceNormal = 1
            Else
                istee = True
                ' Outside a loop, the first tear node's TearFactor splits the feed: receiver 1
                ' gets 1 − PresFac and receiver 2 gets PresFac. With PresFac 0.3 and a feed of 10,
                ' the receivers get 7 and 3, signed by Direction. A zero share becomes 0.0001, and
                ' RatedFlow scales by each receiver's share of the feed's mass flow.
                PresFac = Solver.TearNodes(1).TearFactor
                SegRes(0) = PipeList.Item(1).SegRes
                For I = 1 To BadPipeList.Count
                    SegResB(I - 1) = BadPipeList.Item(I).SegRes
                    SegResB(I - 1).Phase(BadConList(I), 0).Composition.Copy(SegRes(0).Phase(ConList(1), 0).Composition)
                    Direction = 1
                    If ConList(1) = BadConList(I) Then Direction = -1
                    With SegResB(I - 1)
                        If I = 1 Then
                            Frac = 1 - PresFac
                        Else
                            Frac = PresFac
                        End If
                        If Frac = 0 Then Frac = 0.0001
                        .MolarFlow = Direction * Frac * SegRes(0).MolarFlow
                        .MassFlow = .MolarFlow * SegResB(I - 1).Phase(BadConList(I), 0).Composition.MolWt()
                        If .MassFlow = 0 Then
                            .RatedFlow = 0
                        Else
                            .RatedFlow = SegRes(0).RatedFlow / SegRes(0).MassFlow * .MassFlow
                        End If
                    End With
                Next I
                BalanceNormal = 1
            End If

            ' Equations for mass balance energy balance

            If Solver.UseKineticEnergy = 1 Then KinEnergy = 0.5 * PipeList.Item(1).SegRes.Velocity(ConList(1)) ^ 2 * _
            PipeList.Item(1).SegRes.MolWt / 1000 Else KinEnergy = 0
            ' A split keeps the energy per mole: EB is the feed enthalpy plus its kinetic energy,
            ' and the receivers derive their enthalpies from EB.
            EB = PipeList.Item(1).SegRes.Phase(ConList(1), PhaseConstants.phsFluid).Enthalpy + KinEnergy
            EnthalpyMix = EB * Abs(PipeList.Item(1).SegRes.MolarFlow)
            Temp = PipeList.Item(1).SegRes.Temp(ConList(1))

            ' The body estimate subtracts kinetic energy at VelBody using the feed's MolWt, and
            ' receiver 1 is flashed at the body pressure and temperature before the per-receiver
            ' pass.
            With BadPipeList.Item(1).SegRes
                If Solver.UseKineticEnergy = 1 Then KinEnergy = 0.5 * VelBody ^ 2 * PipeList.Item(1).SegRes.MolWt / 1000 Else KinEnergy = 0
                .Phase(BadConList(1), PhaseConstants.phsFluid).Enthalpy = (EnthalpyMix - KinEnergy * Abs(PipeList.Item(1).SegRes.MolarFlow)) / Abs(PipeList.Item(1).SegRes.MolarFlow)
            End With

            With BadPipeList.Item(1).SegRes
                ErrorVleCalc = CInt(PHFlash(ViewName, modIface.VleMethod(BadPipeList.Item(1)), Solver.Enthalpy, PresBody, TempBody, .Phase(BadConList(1), 0), .Phase(BadConList(1), 1), .Phase(BadConList(1), 2), .Phase(BadConList(1), 3), _
                      .Phase(BadConList(1), 4), -32767))
            End With

            ' Each receiver's enthalpy is EB minus its own kinetic energy. It is flashed at its
            ' end pressure, seeded with the feed temperature, and stores signed EnthalpyEnergy and
            ' Energy from its MolarFlow.
            For I = 1 To 2
                With BadPipeList.Item(I).SegRes
                    If Solver.UseKineticEnergy = 1 Then KinEnergy = 0.5 * .Velocity(BadConList(I)) ^ 2 * _
                    BadPipeList.Item(I).SegRes.MolWt / 1000 Else KinEnergy = 0
                    .Phase(BadConList(I), PhaseConstants.phsFluid).Enthalpy = EB - KinEnergy
                    ErrorVleCalc = CInt(PHFlash(ViewName, modIface.VleMethod(BadPipeList.Item(I)), Solver.Enthalpy, .PresProp(BadConList(I)), Temp, .Phase(BadConList(I), 0), .Phase(BadConList(I), 1), .Phase(BadConList(I), 2), .Phase(BadConList(I), 3), _
                          .Phase(BadConList(I), 4), -32767))
                    .VapourFraction(BadConList(I)) = .Phase(BadConList(I), 1).Fraction
                    .Temp(BadConList(I)) = Temp
                    ErrorVleCalc = CInt(TransportProperties(.PresProp(BadConList(I)), .Temp(BadConList(I)), .Phase(BadConList(I), 0), .Phase(BadConList(I), 1), .Phase(BadConList(I), 2), .Phase(BadConList(I), 3), _
                          .Phase(BadConList(I), 4)))
                    .EnthalpyEnergy(BadConList(I)) = .Phase(BadConList(I), PhaseConstants.phsFluid).Enthalpy * .MolarFlow
                    .Energy(BadConList(I)) = .EnthalpyEnergy(BadConList(I)) + KinEnergy * .MolarFlow
                End With
            Next I
        End If

' The early exits, the normal end and the error handler all leave through here and release the
' four lists; the -1 return leaves directly instead.
exitprocedure:
        PipeList = Nothing
        ConList = Nothing
        BadPipeList = Nothing
        BadConList = Nothing
        Exit Function
' Any runtime error above lands here, so the caller sees 0 and any values already written stay as
' they are.
L1:
        BalanceNormal = 0
        Resume exitprocedure
    End Function

End Class
