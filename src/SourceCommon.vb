''' <summary>
''' Holds the shared calculations for sources, each attached to one pipe end through connection 0.
''' SetSourceData and NewInletPipe turn input records into clsSourceData and clsInletPipe objects.
''' During the flow test, SourceTestBalanceConvergant or SourceTestBalanceLoop seeds that end's
''' TestFlow once with the source's molar flow, signed by which end it is. SourceBalance writes
''' composition, flows and a flashed state onto the end. SourcePressure reads that end's phase,
''' pressure and velocity, iterates the flange pressure and sets the warning flags in SourceData.
''' SourcePressure needs the pipe-end pressure set and SourceBalance needs the source Enthalpy set;
''' otherwise each returns without a result.
''' </summary>
Module SourceCommon

    ''' <summary>
    ''' Caps the flange pressure loop at 100 passes; a source that has not settled by then gets a
    ''' failure message and keeps the last pass's results.
    ''' </summary>
    Private Const MAXITER As Integer = 100
    Private Const PI As Double = 3.1415927
    ''' <summary>
    ''' Works out the flange pressure at the source attached through connection 0. It repeats a
    ''' flash and an inlet pressure or choke calculation until pressure and velocity settle, then
    ''' stores the results and sets the limit warning flags. It returns False when the segment
    ''' pressure is still unset or a calculation raises an error; a loop that does not converge
    ''' still returns True.
    ''' </summary>
    Public Function SourcePressure(ByRef obj As IUnitOp, ByRef ValveCount As Short) As Boolean
        Dim Diam As Double
        Dim Area As Double
        Dim Internal As Double
        Dim Diameter As Double
        Dim Ierr As Short

        Dim Density As Double
        Dim ErrorPressure As Double
        Dim ErrorVelocity As Double
        Dim Velocity As Double
        Dim SonicIn As Double
        Dim Sonic As Double
        Dim iter As Short
        Dim pass As Boolean
        Dim newVelocity, RhoV2, KE As Double
        Dim kc, VF_Renamed As Double
        Dim c As Double
        Dim PresOld As Double
        Dim VelError As Double
        Dim AbsMassFlow As Double
        Dim Phase As clsPhase
        Dim pInlet As clsPhase
        Dim pChoke As clsPhase
        Dim SourceData As clsSourceData
        Dim pipe As clsPipe
        Dim SegRes As clsSegRes
        Dim Pressure As Double
        Dim Temperature As Double

        ' Five phase slots filled by each flash; slot 0 supplies the density and enthalpy used
        ' below, and slot 1 the fraction taken as the vapour fraction.
        Dim RefPhase(4) As clsPhase
        ' Any runtime error jumps to ErrorHandler and returns False, leaving whatever SourceData
        ' fields were already written, such as TempCalc.
        On Error GoTo ErrorHandler

        Call InitPhases(RefPhase)
        pipe = obj.ConObject(0)
        SegRes = pipe.SegRes
        Dim SegIndex As Integer = obj.ConIndex(0)
        Pressure = SegRes.PresProp(SegIndex)
        ' Returning here, before any SourceData field is written, leaves the source data
        ' untouched.
        If Pressure = -32767 Then
            SourcePressure = False : Exit Function
        End If
        SourceData = obj.SourceData
        Diameter = pipe.Internal
        ' The sign of the segment mass flow depends on which end the source feeds, so velocities
        ' are computed from its magnitude.
        AbsMassFlow = System.Math.Abs(SegRes.MassFlow)
        PresOld = SourceData.PresCalc
        SonicIn = SegRes.SpeedOfSound(SegIndex)
        Temperature = SegRes.Temp(SegIndex)
        pInlet = SegRes.Phase(SegIndex, 0)
        c = PI / 2
        Dim flow As Double
        ' Rated flow replaces the actual flow only for a tailpipe with the solver's rated-flow
        ' option on. flow keeps its sign and goes to the size-change calculations, while the
        ' choke-only branch uses AbsMassFlow.
        If Solver.RatedFlow = 1 And pipe.TailPipe = 1 Then
            flow = SegRes.RatedFlow
        Else
            flow = SegRes.MassFlow
        End If

        ' And binds tighter than Or, so the pipe's internal diameter is used when the source
        ' diameter is unset, or when source size changes are ignored in function mode 1 or 2. In
        ' that second case, SourceFlag still restores a known source diameter.
        If obj.Diameter = -32767 Or Solver.IgnoreSourceSizeChangeWhenSizing = 1 And (Solver.FunctionMode = 1 Or Solver.FunctionMode = 2) Then
            Diam = pipe.Internal
            If Solver.SourceFlag And Not obj.Diameter = -32767 Then Diam = obj.Diameter
        Else
            Diam = obj.Diameter
        End If
        ' Area covers all ValveCount valves, and Internal is the diameter of one round opening of
        ' that area times 1000; two valves of area A each give an Internal √2 times that of a
        ' single valve.
        Area = modFittings.Area(Diam) * ValveCount
        Internal = 1000 * Math.Sqrt(4 * Area / PI)

        If Solver.UseKineticEnergy = 1 Then
            ' Example: a velocity of 100 and MolWt 20 give 0.5 × 10000 × 20 / 1000 = 100 added to
            ' the enthalpy.
            KE = 0.5 * SegRes.VelocityUsed(SegIndex) ^ 2 * SourceData.MolWt / 1000
        Else : KE = 0
        End If

        Dim EnthIn As Double
        Dim EnthOut As Double
        ' EnthOut, the pipe-end enthalpy plus kinetic energy, stays fixed; each pass subtracts the
        ' kinetic energy at the current velocity, so the flash temperature follows the velocity.
        EnthOut = SegRes.Phase(SegIndex, 0).Enthalpy + KE
        ' ErrorPressure is the pressure the flash runs at: the pipe-end pressure on the first
        ' pass, then the previous pass's flange pressure.
        ErrorPressure = Pressure
        SourceData.TempCalc = Temperature
        Velocity = SegRes.VelocityUsed(SegIndex)
        iter = 0
        pass = False

        Do While pass = False And iter < MAXITER
            Cooperate()
            iter += 1
            Phase = RefPhase(0)
            ' Phase is the same object as RefPhase(0), so this copy seeds slot 0 with the pipe-end
            ' state, and the enthalpy set below is what PHFlash receives.
            Call Phase.Copy(SegRes.Phase(SegIndex, 0))
            If Solver.UseKineticEnergy = 1 Then
                RhoV2 = 0.5 * Velocity ^ 2 * SourceData.MolWt / 1000
            Else : RhoV2 = 0
            End If
            ' With standard enthalpy input off, the flash is at the fixed outlet temperature
            ' TempOut; otherwise the PH flash returns its temperature through EnthIn, which is
            ' then stored as TempCalc.
            If Solver.Enthalpy = EnterpriseConstants.EntStdInputNo Then
                SourceData.TempCalc = SourceData.TempOut
                Call PTFlash(obj.ViewName, VleMethod(SourceData), Solver.Enthalpy, ErrorPressure, SourceData.TempCalc, RefPhase(0), RefPhase(1), RefPhase(2), RefPhase(3), RefPhase(4))
            Else
                Phase.Enthalpy = EnthOut - RhoV2
                Call PHFlash(obj.ViewName, VleMethod(SourceData), Solver.Enthalpy, ErrorPressure, EnthIn, RefPhase(0), RefPhase(1), RefPhase(2), RefPhase(3), RefPhase(4))
                SourceData.TempCalc = EnthIn
            End If
            VF_Renamed = RefPhase(1).Fraction
            ' Only drops the local reference; RefPhase(0) keeps the flashed state used for density
            ' and enthalpy.
            Phase = Nothing
            ' Size-change loss with the source-size-change Incomp option uses the ideal inlet
            ' model from the pipe-end phase. Other size-change settings use the flashed phase in
            ' slot 0 and the current ErrorPressure, and any other loss method only checks for
            ' choking. Density and Sonic, stored after the loop, come only from these calls.
            If SourceData.LossMethod = EnterpriseConstants.EnumPipeLoss_SizeChangeLoss Then
                If SourceData.Incomp = EnterpriseConstants.EnumVLEIncomp_SourceSizeChange Then
                    SourceData.PresCalc = modFittings.InletPressureIdeal(obj.ViewName, obj.ViewName, pipe.ViewName, Internal, Diameter, flow, pInlet, SourceData.TempCalc, VleMethod(pipe), Pressure, Solver.CheckChoke, kc, Sonic, Density, SourceData.Isothermal)
                Else
                    SourceData.PresCalc = modFittings.InletPressureSizeChange(obj.ViewName, obj.ViewName, pipe.ViewName, Internal, Diameter, PI, flow, RefPhase(0), SourceData.TempCalc, VleMethod(pipe), Pressure, Solver.CheckChoke, kc, Sonic, Density, SourceData.TwoPhase, SourceData.Incomp, SourceData.IncompTran, SourceData.Isothermal, ErrorPressure)
                End If
            Else
                ' The choke-only call gets a new copy of the pipe-end phase each pass, so it works
                ' on pChoke rather than on the SegRes phase object.
                pChoke = New clsPhase
                Call pChoke.Copy(pInlet)
                SourceData.PresCalc = modFittings.InletPressureChokeOnly(obj.ViewName, obj.ViewName, Internal, AbsMassFlow, pChoke, Temperature, VleMethod(SourceData), Pressure, Solver.CheckChoke, kc, Sonic, Density)
            End If
            ' Mass flow is per hour, hence 3600; for example, 36000 through an area of 0.1 at
            ' density 10 gives 36000 / (3600 × 0.1 × 10) = 10.
            Velocity = AbsMassFlow / (3600 * Area * RefPhase(0).density)
            ' ErrorVelocity holds the relative change in flange pressure: 101 after 100 gives
            ' 1/101 ≈ 0.0099.
            ErrorVelocity = System.Math.Abs((SourceData.PresCalc - ErrorPressure) / SourceData.PresCalc)
            ' newVelocity starts at 0, so on the first pass VelError is the whole velocity, and
            ' the loop passes only if that is below 0.1.
            VelError = System.Math.Abs(Velocity - newVelocity)
            ErrorPressure = SourceData.PresCalc

            ' Both tests must hold: with PresTolUnitOps at 0.1, the pressure must change by under
            ' 0.1% and the velocity by under 0.1 between passes.
            If ErrorVelocity < 0.01 * Solver.PresTolUnitOps And VelError < 0.1 Then pass = True
            newVelocity = Velocity
            ErrorPressure = SourceData.PresCalc
        Loop

        If Not pass Then
            Call MessageUpdate(0, "Solver", "Source Flange Pressure Calculation Failure For " & obj.ViewName)
        End If

        SourceData.DenCalc = Density
        SourceData.SonicCalc = Sonic
        ' VelCalc uses the actual flow and VelCalcUsed the flow chosen above, both with the
        ' density from the pressure calculation rather than the flash density used inside the
        ' loop.
        SourceData.VelCalc = System.Math.Abs(SegRes.MassFlow) / (Area * 3600 * SourceData.DenCalc)
        SourceData.VelCalcUsed = System.Math.Abs(flow) / (Area * 3600 * SourceData.DenCalc)
        SourceData.VfCalc = VF_Renamed
        SourceData.EnthalpyCalc = RefPhase(0).Enthalpy
        ' RhoV2 is the kinetic energy from the last pass; SourceBalance reads this stagnation
        ' value back when standard enthalpy input is off.
        SourceData.StagnationEnthalpyCalc = RefPhase(0).Enthalpy + RhoV2
        SourceData.HasProblemMach = False
        ' Head limits apply when the attached pipe is not a tailpipe, and tail limits when it is;
        ' a limit of -32767 switches that check off.
        If SourceData.MachNoUsed > Scenarios.Active.HeadMach And Not Scenarios.Active.HeadMach = -32767 And pipe.TailPipe = 0 Then
            SourceData.HasProblemMach = True
        ElseIf SourceData.MachNoUsed > Scenarios.Active.TailMach And Not Scenarios.Active.TailMach = -32767 And pipe.TailPipe = 1 Then
            SourceData.HasProblemMach = True
        End If
        SourceData.HasProblemChoke = False
        ' A Mach number above 0.999 is flagged as choked regardless of the scenario limits.
        If SourceData.MachNoUsed > 0.999 Then
            SourceData.HasProblemChoke = True
        End If
        SourceData.HasProblemRhoV2 = False
        If SourceData.RhoV2CalcUsed > Scenarios.Active.HeadRv2 And Not Scenarios.Active.HeadRv2 = -32767 And pipe.TailPipe = 0 Then
            SourceData.HasProblemRhoV2 = True
        ElseIf SourceData.RhoV2CalcUsed > Scenarios.Active.TailRv2 And Not Scenarios.Active.TailRv2 = -32767 And pipe.TailPipe = 1 Then
            SourceData.HasProblemRhoV2 = True
        End If
        SourceData.HasProblemVel = False
        ' The vapour limit is checked when any vapour is present and the liquid limit below when
        ' any liquid is present, so a two-phase source can trip either; the liquid checks never
        ' clear a flag set here.
        If SourceData.VelCalcUsed > Scenarios.Active.HeadVapVelocity And Not Scenarios.Active.HeadVapVelocity = -32767 And VF_Renamed > 0.0# And pipe.TailPipe = 0 Then
            SourceData.HasProblemVel = True
        ElseIf SourceData.VelCalcUsed > Scenarios.Active.TailVapVelocity And Not Scenarios.Active.TailVapVelocity = -32767 And VF_Renamed > 0.0# And pipe.TailPipe = 1 Then
            SourceData.HasProblemVel = True
        End If
        If SourceData.VelCalcUsed > Scenarios.Active.HeadLiqVelocity And Not Scenarios.Active.HeadLiqVelocity = -32767 And VF_Renamed < 1.0# And pipe.TailPipe = 0 Then
            SourceData.HasProblemVel = True
        ElseIf SourceData.VelCalcUsed > Scenarios.Active.TailLiqVelocity And Not Scenarios.Active.TailLiqVelocity = -32767 And VF_Renamed < 1.0# And pipe.TailPipe = 1 Then
            SourceData.HasProblemVel = True
        End If
        SourceData.HasProblemPres = False
        Dim sPressure As Double
        If Solver.WarnPressureBasis = EnterpriseConstants.EntStaticPressure Then
            sPressure = SourceData.PresCalc
        Else
            ' The total-pressure basis adds 0.000005 × density × velocity²; density 10 and
            ' velocity 100 add 0.5 to the static pressure.
            sPressure = SourceData.PresCalc + 0.000005 * SourceData.DenCalc * SourceData.VelCalcUsed * SourceData.VelCalcUsed
        End If
        If sPressure > SourceData.PresAllow Then
            SourceData.HasProblemPres = True
        End If
        SourceData.HasProblemTemp = False
        ' The allowed temperature range comes from the attached pipe's material, not from the
        ' source.
        If SourceData.TempCalc < Solver.MinTemp(pipe.Material) Or SourceData.TempCalc > Solver.MaxTemp(pipe.Material) Then SourceData.HasProblemTemp = True

        Ierr = 0
        Call StatusUpdate(Ierr, "")

        SourcePressure = True
        Exit Function

ErrorHandler:
        SourcePressure = False

    End Function

    ''' <summary>
    ''' A source's inlet line section from its record.
    ''' </summary>
    Public Function NewInletPipe(ByRef pipeData As FnetActXInletPipeData) As clsInletPipe
        NewInletPipe = New clsInletPipe
        With pipeData
            NewInletPipe.Length = .PipeLength
            NewInletPipe.Elevation = .PipeElevation
            NewInletPipe.Nominal = .PipeNominalDiameter
            ' Only the schedule text is trimmed; the nominal diameter string is copied as it
            ' stands.
            NewInletPipe.Schedule = Trim(.PipeSchedule)
            NewInletPipe.Internal = .PipeIntDiameter
            NewInletPipe.Material = .PipeMaterial
            NewInletPipe.Roughness = .PipeRoughness
            NewInletPipe.Kmultiply = .PipeFittingLossMult
            NewInletPipe.Koffset = .PipeFittingLossOff
        End With
    End Function

    ''' <summary>
    ''' Sets Comp from a record's composition basis and values, normalised.
    ''' </summary>
    Public Sub CompositionFromRecord(ByVal Comp As clsComposition, ByVal Basis As Short, ByRef Values() As Double)
        ' fntCompBasis starts at fmtMolWt = 0, so this gives the engine's 0 molar, 1 mass.
        Comp.Basis = Basis - fntCompBasis.fntMoles
        Comp.FractionsFromArray(Values)
        Comp.Normalise()
    End Sub

    ''' <summary>
    ''' Copies a source record onto a source's data. An unsized CompValues keeps the composition.
    ''' </summary>
    Public Sub SetSourceData(ByRef SourceData As clsSourceData, ByRef srcData As FNetActXSourceInputData)
        With SourceData
            .Ignored = srcData.Ignored
            ' With an unsized CompValues, Basis and MolWt also stay as they were.
            If srcData.CompValues IsNot Nothing Then
                .Basis = srcData.CompBasis
                CompositionFromRecord(.Composition, srcData.CompBasis, srcData.CompValues)
                ' MolWt is recomputed from the new composition, so SourceBalance's molar flow
                ' (MassFlow / MolWt) follows the record.
                .MolWt = .Composition.MolWt()
            End If
            .Contingency = srcData.Contingency
            .PresIn = srcData.ReliefPressure
            .TempIn = srcData.TemperatureSpec
            .TempSpec = srcData.TemperatureSpecType
            .PresAllow = srcData.MABP
            .TempOut = srcData.OutTemperatureSpec
            .MassFlow = srcData.MassFlow
            .RatedFlow = srcData.RatedMassFlow
            .VleMethod = srcData.VLEMeth
            ' SourcePressure picks its inlet pressure model from LossMethod and, for size-change
            ' loss, from Incomp set below.
            .LossMethod = srcData.LossMethod
            .Isothermal = srcData.IsothermalPressDrop
            .TwoPhase = srcData.TwoPhaseCorrection
            .Incomp = srcData.SwageMethod
            .IncompTran = srcData.CompressibleTransition
            .SizeMethod = srcData.SizingMethod
            ' Rating takes PresRate as the back pressure, or PresAllow while PresRate is -32767.
            .PresRate = srcData.SizingBackPressure
            .HemCd = srcData.HemCd
            .HemCdLiq = srcData.HemCdLiq
            .KbUser = srcData.Kb
            .RuptureDisc = srcData.RuptureDisk
            ' Left at NullD, SourceBalance sends the whole mass flow at the source MolWt;
            ' otherwise only this fraction, at HeaderVapourMolWt when that is set.
            .HeaderVapourFraction = srcData.HdrVapFraction
            .HeaderVapourMolWt = srcData.HdrVapMolWt
            .Isentropic = srcData.IsenTropicEfficiency
            .IsChoked = srcData.IsChoked
        End With
    End Sub

    ''' <summary>
    ''' Writes the source stream onto the end of the pipe attached through connection 0:
    ''' composition, flows and the state from a PH flash at that end's property pressure. It is
    ''' redone on every call, so each property iteration flashes at the latest pressure. Returns 1
    ''' once written, and 0 with no pipe or while the source is not flashed (Enthalpy unset). With
    ''' LoopSys it returns 1 only once the pipe-end composition is set.
    ''' </summary>
    Public Function SourceBalance(ByRef obj As IUnitOp, ByRef LoopSys As Boolean) As Short

        ' Errors are skipped line by line, so a failing flash or property call leaves earlier
        ' values in place and the function still reaches its return value.
        On Error Resume Next

        Dim flag As Double
        Dim pipe As clsPipe
        Dim SourceData As clsSourceData
        Dim SegRes As clsSegRes
        Dim SegIndex As Integer
        Dim MolWt As Double
        Dim Velocity As Double
        Dim KE As Double
        Dim Stagnation As Double
        Dim Pressure As Double
        Dim Temperature As Double
        Dim Guess As Double

        SourceBalance = 0
        pipe = obj.ConObject(0)
        ' The early exits return 0, telling the caller nothing was written.
        If pipe Is Nothing Then Exit Function
        SourceData = obj.SourceData
        If SourceData Is Nothing Then Exit Function
        If SourceData.Enthalpy = NOT_DEFINED_VALUE Then Exit Function

        SegIndex = obj.ConIndex(0)
        SegRes = pipe.SegRes
        Call StatusUpdate(0, "B : " & obj.ViewName)

        ' Same sign and flow rules as the source's flow and molecular weight equation rows
        ' (SetEquationCoefficients, SetMwEquationCoefficients).
        flag = 1
        ' End 1 takes flow with a negative sign; a MassFlow of 2000 at MolWt 20 at end 1 gives a
        ' molar flow of -(100 + ZeroSourceKludge).
        If SegIndex = 1 Then flag = -1
        ' The header vapour molecular weight is used only with VLE on and a value set; it scales
        ' the mass flow written below, while the molar flow still divides by the source MolWt.
        If SourceData.HeaderVapourMolWt = NullD Or Solver.vle = 0 Then
            MolWt = SourceData.MolWt
        Else
            MolWt = SourceData.HeaderVapourMolWt
        End If

        With SegRes
            .Phase(SegIndex, 0).Composition.Copy(SourceData.Composition)
            .Phase(SegIndex, 0).Composition.MassToMoles()

            ' An ignored source that is still calculated carries only the ZeroSourceKludge flow;
            ' the kludge is added in the other two cases too.
            If SourceData.Ignored = 1 And Solver.CalcIgnoredSources = EnterpriseConstants.EntIgnYes Then
                .MolarFlow = flag * Solver.ZeroSourceKludge
            ElseIf SourceData.HeaderVapourFraction = NullD Or Solver.vle = 0 Then
                .MolarFlow = flag * (SourceData.MassFlow / SourceData.MolWt + Solver.ZeroSourceKludge)
            Else
                ' Example: HeaderVapourFraction 0.5, MassFlow 1000 and MolWt 20 give 25 plus the
                ' kludge, before the sign.
                .MolarFlow = flag * (SourceData.HeaderVapourFraction * SourceData.MassFlow / SourceData.MolWt + Solver.ZeroSourceKludge)
            End If
            .MolWt = MolWt
            ' With a header vapour MolWt of 18, that 25 becomes a mass flow of about 450 rather
            ' than the 500 the source MolWt would give.
            .MassFlow = .MolarFlow * MolWt
            ' The rated flow takes the end's sign but is otherwise the record value, with no
            ' vapour fraction or kludge applied.
            If SourceData.RatedFlow = NOT_DEFINED_VALUE Then
                .RatedFlow = .MassFlow
            Else
                .RatedFlow = flag * SourceData.RatedFlow
            End If

            ' With the standard enthalpy input off, the flange flash of SourcePressure at TempOut
            ' sets the stagnation enthalpy. Otherwise SourcePressure only hands back this
            ' pipe-end enthalpy plus its kinetic energy, and feeding that back would keep any
            ' offset of the first pass (when the velocity is not yet known) for good; the source
            ' enthalpy at relief conditions is the stagnation enthalpy of the throttled stream.
            If Solver.Enthalpy = EnterpriseConstants.EntStdInputNo Then
                ' Falls back to the flash enthalpy, then to the source's own Enthalpy, while
                ' SourcePressure has not yet produced the earlier value.
                Stagnation = SourceData.StagnationEnthalpyCalc
                If Stagnation = NOT_DEFINED_VALUE Then Stagnation = SourceData.EnthalpyCalc
                If Stagnation = NOT_DEFINED_VALUE Then Stagnation = SourceData.Enthalpy
            Else
                Stagnation = SourceData.Enthalpy
            End If
            ' The kinetic energy is taken at VelocityUsed, the velocity SourcePressure adds back.
            Velocity = .VelocityUsed(SegIndex)
            ' An unset velocity counts as zero, so no kinetic energy is removed before
            ' SourcePressure has run.
            If Velocity = -32767 Then Velocity = 0
            If Solver.UseKineticEnergy = 1 Then
                KE = 0.5 * Velocity ^ 2 * MolWt / 1000
            Else
                KE = 0
            End If
            ' The static enthalpy handed to the flash is the stagnation value minus kinetic
            ' energy, matching how SourcePressure rebuilds EnthOut.
            .Phase(SegIndex, 0).Enthalpy = Stagnation - KE

            Pressure = .PresProp(SegIndex)
            ' A non-positive property pressure, including -32767, falls back to the last flange
            ' pressure.
            If Pressure <= 0 Then Pressure = SourceData.PresCalc
            Guess = SourceData.tempincalc
            If Guess = NOT_DEFINED_VALUE Then Guess = SourceData.TempIn
            Temperature = Guess
            ' Temperature receives the flash result, while Guess is passed separately as the
            ' starting value.
            Call PHFlash(obj.ViewName, VleMethod(pipe), Solver.Enthalpy, Pressure, Temperature, .Phase(SegIndex, 0), .Phase(SegIndex, 1), .Phase(SegIndex, 2), .Phase(SegIndex, 3), .Phase(SegIndex, 4), Guess)
            .Temp(SegIndex) = Temperature
            .VapourFraction(SegIndex) = .Phase(SegIndex, 1).Fraction
            Call TransportProperties(Pressure, Temperature, .Phase(SegIndex, 0), .Phase(SegIndex, 1), .Phase(SegIndex, 2), .Phase(SegIndex, 3), .Phase(SegIndex, 4))
            ' Energies are taken per molar flow, so they carry the flow's sign.
            .EnthalpyEnergy(SegIndex) = .Phase(SegIndex, 0).Enthalpy * .MolarFlow
            .Energy(SegIndex) = .EnthalpyEnergy(SegIndex) + KE * .MolarFlow
        End With

        Call StatusUpdate(0, "")

        If LoopSys Then
            If SegRes.Phase(SegIndex, 0).Composition(1) <> -32767 Then SourceBalance = 1
        Else
            SourceBalance = 1
        End If

    End Function

    Public Function SourceTestBalanceConvergant(ByRef obj As IUnitOp) As Boolean

        On Error Resume Next
        ' performs the testing of specifications that are in place of balanceNull for special BCU's such as sources and sinks

        Dim flag As Double
        Dim conObj As clsPipe
        Dim SourceData As clsSourceData
        Dim SegRes As clsSegRes
        SourceTestBalanceConvergant = False
        ' Returns False without touching TestFlow once the element's test is done.
        If obj.TestDone Then Exit Function

        conObj = obj.ConObject(0)
        If conObj Is Nothing Then
            ' sink or source cons NULL
        Else
            Dim ConIndex As Integer
            Dim SegIndex As Integer
            ConIndex = obj.ConIndex(0)
            SegRes = conObj.SegRes
            SegIndex = ConIndex
            SourceData = obj.SourceData
            ' Any value other than -32767 means this end was already seeded, so each pipe end is
            ' set at most once per test.
            If SegRes.TestFlow(SegIndex) <> -32767 Then Exit Function

            ' And binds tighter than Or: an ignored pipe is enough, while an ignored source counts
            ' only when ignored sources are not calculated and gblCannotIgnore is off.
            If conObj.Ignored = 1 Or SourceData.Ignored = 1 And Solver.CalcIgnoredSources = EnterpriseConstants.EntIgnNo And Not gblCannotIgnore Then
                ' -32768 marks an ignored end, distinct from -32767 for one not yet seeded.
                SegRes.TestFlow(SegIndex) = -32768
                obj.CanCalc = False
                SourceTestBalanceConvergant = True
            Else
                flag = 1
                If ConIndex = 1 Then flag = -1
                If SourceData.Ignored = 1 And Solver.CalcIgnoredSources = EnterpriseConstants.EntIgnYes Then
                    SegRes.TestFlow(SegIndex) = flag * 0.01
                Else
                    ' Example: MassFlow 1000 and MolWt 20 seed 50.01, or -50.01 at end 1; a
                    ' zero-flow source still seeds 0.01.
                    SegRes.TestFlow(SegIndex) = flag * (SourceData.MassFlow / SourceData.MolWt + 0.01)
                End If
                obj.CanCalc = True
                SourceTestBalanceConvergant = True
            End If
        End If

    End Function

    Public Function SourceTestBalanceLoop(ByRef obj As IUnitOp) As Short

        ' With no attached pipe, reading conObj.SegRes fails and is skipped, leaving SegRes
        ' Nothing so the check below returns 0.
        On Error Resume Next

        Dim flag As Double
        Dim conObj As clsPipe
        Dim SourceData As clsSourceData
        Dim SegRes As clsSegRes
        conObj = obj.ConObject(0)
        Dim ConIndex As Integer
        Dim SegIndex As Integer
        ConIndex = obj.ConIndex(0)
        SourceData = obj.SourceData
        SegRes = conObj.SegRes
        SegIndex = ConIndex

        SourceTestBalanceLoop = 0
        If SourceData Is Nothing Then Exit Function
        If SegRes Is Nothing Then Exit Function
        ' Returns 0 when the end already holds a test flow, and 1 only when it seeds one.
        If SegRes.TestFlow(SegIndex) <> -32767 Then Exit Function

        SourceTestBalanceLoop = 1
        flag = 1
        If ConIndex = 1 Then flag = -1
        ' Unlike the convergence test, this seeds with an offset of 0.000001 and does not check
        ' whether the source or pipe is ignored.
        SegRes.TestFlow(SegIndex) = flag * (SourceData.MassFlow / SourceData.MolWt + 0.000001)

    End Function


End Module
