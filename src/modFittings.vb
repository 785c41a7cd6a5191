Option Strict Off
Option Explicit On

Imports ZenviDex.modPhysProp
Imports ZenviDex.modGlobal
Module modFittings
    ''' <summary>
    ''' Seven-decimal value of pi used by the contraction and expansion angle tests, the Benedict
    ''' degree conversion, VapourSpace and AreaVenaContracta; height uses System.Math.PI instead, so
    ''' the two can differ in the eighth digit.
    ''' </summary>
    Const PI As Double = 3.1415927

    ''' <summary>
    ''' Five is the slot count for every phase array handed to PHFlash, whose slots 0, 1 and 4 are
    ''' passed on as Fluid, Vapour and Liquid. It is also the number of pressure points, four
    ''' intervals plus the end, that CompressibleSizeChangeFunction feeds to SIMPSON.
    ''' </summary>
    Const SIMPSONCount As Short = 5
    ''' <summary>
    ''' State at one end of a Miller fitting. Velocity is derived as MassFlow/(3600·density·Area),
    ''' so MassFlow is per hour and Area in m². Being a structure, its Fluid reference starts as
    ''' Nothing, so Initialize must run before Fluid.Copy or a flash uses it.
    ''' </summary>
    Private Structure MillerEnd
        Dim MassFlow As Double
        Dim Pressure As Double
        Dim Temperature As Double
        Dim Area As Double
        Dim density As Double
        Dim Velocity As Double
        Dim Fluid As clsPhase
        Public Sub Initialize()
            Fluid = New clsPhase
        End Sub
    End Structure

    ''' <summary>
    ''' Module-wide scratch phases used by InletPressureSizeChange, which passes slots 0, 1 and 4 to
    ''' its sub-solvers as Fluid, Vapour and Liquid, and by MillerFunction and NewMillerPressure,
    ''' which flash into slots 1 to 4. Every flash overwrites them, so values must be read before
    ''' the next routine that uses them runs; they exist only after Initialise.
    ''' </summary>
    Dim MyWorkPhase(SIMPSONCount - 1) As clsPhase
    ''' <summary>
    ''' Second scratch set, used only by IncompInletPressureSizeChange. Its repeated trial flashes
    ''' land here, so the Fluid, Vapour and Liquid arguments, which InletPressureSizeChange supplies
    ''' as MyWorkPhase slots, stay untouched until that routine copies its final state back.
    ''' </summary>
    Dim MyOtherWorkPhase(SIMPSONCount - 1) As clsPhase

    '*********************************************************************
    '* This function returns the fitting inlet pressure for a size       *
    '* change fitting (expansion or contraction).                        *
    '* VB Version - 11th January 2000                                    *
    '*********************************************************************
    Public Function InletPressureSizeChange(ByRef ObjName As String, ByVal InletName As String, ByVal OutletName As String, ByVal Din As Double, ByVal Dout As Double, ByVal Angle As Double, ByVal MassFlow As Double, ByRef Fluid As clsPhase, ByVal Temp As Double, ByVal ObjVle As Integer, ByVal PresOut As Double, ByVal CheckChoke As Boolean, ByRef VelIn As Double, ByRef SonicIn As Double, ByRef DensityIn As Double, ByVal TwoPhase As Short, ByVal Incomp As Short, ByVal IncompTran As Double, ByVal Isothermal As Short, Optional ByRef Pguess As Double = -32767, Optional ByRef IgnoreVena As Boolean = False, Optional ByRef endflag As Integer = 0) As Double
        ' Any runtime error jumps to EarlyExit, whose Resume Next continues at the statement after
        ' the failing one, so a failed flash or division leaves earlier values in the variables
        ' and the calculation carries on.
        On Error GoTo EarlyExit

        Dim Area0 As Double
        Dim Area1 As Double

        Dim RealDensity As Double
        Dim Graphical As Boolean

        Dim SwitchFlag As Integer
        Dim FlowChoke As Boolean

        Dim Arg1 As Double
        Dim Arg3 As Double
        Dim Velocity As Double
        Dim Pressure As Double
        Dim DeltaPressure As Double
        Dim DensityChoke As Double
        Dim TempOut As Double
        Dim PresInc As Double
        Dim MassFluxOut As Double
        Dim SkipCompressible As Boolean

        ' Holds the absolute mass flow in kg/h; the sign of MassFlow plays no part in any pressure
        ' computed here.
        Dim I As Double

        SwitchFlag = 0
        'Note that this must use MyWorkFluid

        I = System.Math.Abs(MassFlow)
        ' Diameters are in mm: Area(100) gives 0.007854 m².
        Area0 = Area(Din)
        Area1 = Area(Dout)

        If endflag = 0 Then
            ' Copies the caller's fluid into shared slot 0 and flashes it at the outlet pressure,
            ' so slot 0 holds the outlet state used for the first density and velocity estimates.
            MyWorkPhase(0).Copy(Fluid)
            Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, PresOut, TempOut, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(2), MyWorkPhase(3), MyWorkPhase(4))
        Else
            MyWorkPhase(0).Copy(Fluid)
            Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, PresOut, TempOut, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(2), MyWorkPhase(3), MyWorkPhase(4))
        End If
        RealDensity = MyWorkPhase(0).density

        ' Despite its name this is a velocity: kg/h over 3600·m²·kg/m³ gives m/s. For 3600 kg/h
        ' through 0.01 m² at 10 kg/m³ it is 10 m/s, so PresInc below is 0.000005·10·100 = 0.005
        ' bar, the outlet velocity head, and Arg3 the outlet stagnation pressure.
        MassFluxOut = I / (3600 * Area1 * MyWorkPhase(0).density)

        PresInc = 0.000005 * RealDensity * MassFluxOut * MassFluxOut
        Arg3 = PresOut + PresInc


        ' Negligible flow (under 0.00001 kg/h) or no diameter change means no loss: the outlet
        ' pressure is returned unchanged, with SonicIn, VelIn and DensityIn still filled from the
        ' outlet flash so callers don't see stale outputs.
        If I < 0.00001 Or Din = Dout Then

            Arg1 = PresOut
            Call SpeedOfSound(ObjVle, Solver.Enthalpy, Arg1, Temp, -32767, MyWorkPhase(0), SonicIn)
            VelIn = I / 3600 / MyWorkPhase(0).density / Area0
            DensityIn = MyWorkPhase(0).density

            InletPressureSizeChange = Arg1
            Exit Function
        End If


        ' DeltaPressure starts at the -32767 marker; it later carries the incompressible inlet
        ' pressure, not a difference, into CompInletPressureSizeChange as the value that routine
        ' falls back to.
        DeltaPressure = -32767
        SkipCompressible = False

        ' A nonzero Incomp runs the incompressible solver first. For any value other than 2 its
        ' result is final; for 2 it is accepted only when the pressure change is small, otherwise
        ' it becomes the compressible solver's fallback. Incomp 3 also makes the sub-solver use
        ' the Benedict contraction coefficient.
        If Incomp <> 0 Then
            ' Slots 0, 1 and 4 are passed by reference and receive the sub-solver's final flashed
            ' states, so afterwards slot 0 describes the inlet; the trailing 1 turns on its
            ' pressure-limit warnings.
            Arg1 = IncompInletPressureSizeChange(ObjName, Area0, Area1, Angle, I, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(4), Temp, ObjVle, PresOut, CheckChoke, TwoPhase, Incomp, IncompTran, Isothermal, 1)

            RealDensity = MyWorkPhase(0).density
            DensityIn = RealDensity

            ' Inlet velocity from the inlet area and the inlet density just returned; PresInc is
            ' its velocity head, making Arg3 the inlet stagnation pressure.
            VelIn = I / (3600 * Area0 * MyWorkPhase(0).density)

            PresInc = 0.000005 * RealDensity * VelIn * VelIn

            Arg3 = Arg1 + PresInc
            DeltaPressure = Arg1

            ' Transition test for Incomp 2: the incompressible answer stands when |Arg1−PresOut|
            ' is under IncompTran percent of Arg1. With IncompTran 5, Arg1 10 bar and PresOut 9.8
            ' bar, 0.2 < 0.5 so the compressible path is skipped; at PresOut 9 it would run.
            If Incomp <> 2 Then
                Graphical = False
                SkipCompressible = True
            ElseIf System.Math.Abs(Arg1 - PresOut) < 0.01 * IncompTran * Arg1 Then
                'swap to incompressible model

                Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, Arg1, Temp, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(2), MyWorkPhase(3), MyWorkPhase(4))

                ' After re-flashing at the accepted inlet pressure, density and velocity are
                ' refreshed so the outputs match the returned pressure.
                DensityIn = MyWorkPhase(0).density

                VelIn = I / 3600 / MyWorkPhase(0).density / Area(Din)
                Graphical = False
                SkipCompressible = True
            End If
        End If

        ' Compressible path: runs when Incomp is 0, or when it is 2 and the pressure change is too
        ' large for the transition test.
        If Not SkipCompressible Then
            'calculate an initial guess for the pressure if not already done above
            If DeltaPressure = -32767 Then
                ' Without an incompressible estimate, the outlet pressure becomes the fallback
                ' CompInletPressureSizeChange returns if it cannot solve.
                DeltaPressure = PresOut
            End If

            ' Expansion: one compressible solve across the whole fitting; equal diameters never
            ' reach here because they returned early. SwitchFlag travels as the sub-solver's debug
            ' flag and later to SpeedOfSound.
            If Area1 >= Area0 Then

                Arg1 = CompInletPressureSizeChange(ObjName, Area0, Area1, Angle, I, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(4), Temp, ObjVle, PresOut, CheckChoke, VelIn, SonicIn, DensityIn, TwoPhase, Incomp, IncompTran, Isothermal, DeltaPressure, SwitchFlag)
            Else

                ' IgnoreVena treats a contraction as a single step from inlet to outlet area.
                If IgnoreVena = True Then
                    Arg1 = CompInletPressureSizeChange(ObjName, Area0, Area1, Angle, I, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(4), Temp, ObjVle, PresOut, CheckChoke, VelIn, SonicIn, DensityIn, TwoPhase, Incomp, IncompTran, Isothermal, DeltaPressure, SwitchFlag)
                Else
                    Dim VCArea As Double
                    Dim VCpres As Double
                    Dim VCstag As Double
                    Dim InletStag As Double

                    ' Otherwise the contraction is split at the vena contracta. Its area is cc
                    ' times the outlet area with cc below 1, so the first solve is an expansion
                    ' from the vena contracta to the outlet and yields the vena contracta
                    ' pressure; the second solves the contraction from the inlet to that area with
                    ' that pressure as its outlet.
                    VCArea = AreaVenaContracta(Din, Dout, Angle)
                    VCpres = CompInletPressureSizeChange(ObjName, VCArea, Area1, Angle, I, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(4), Temp, ObjVle, PresOut, CheckChoke, VelIn, SonicIn, DensityIn, TwoPhase, Incomp, IncompTran, Isothermal, DeltaPressure, SwitchFlag)
                    VCstag = VCpres + 0.000005 * DensityIn * VelIn * VelIn

                    ' This second call overwrites VelIn, SonicIn and DensityIn, so the outputs
                    ' describe the fitting inlet rather than the vena contracta.
                    Arg1 = CompInletPressureSizeChange(ObjName, Area0, VCArea, Angle, I, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(4), Temp, ObjVle, VCpres, CheckChoke, VelIn, SonicIn, DensityIn, TwoPhase, Incomp, IncompTran, Isothermal, DeltaPressure, SwitchFlag)
                    InletStag = Arg1 + 0.000005 * DensityIn * VelIn * VelIn

                End If


            End If
        End If


        ' Sonic speed at the final inlet pressure, using the shared slot 0 state left by the last
        ' flash.
        Call SpeedOfSound(ObjVle, Solver.Enthalpy, Arg1, Temp, -32767, MyWorkPhase(0), SonicIn, SwitchFlag)
        ' Choke check: when the inlet velocity exceeds sonic and checking is on, ConditionChoke
        ' works on the caller's original Fluid at the inlet area. Its velocity output is used as a
        ' multiplier of SonicIn, and the value left in Pressure becomes the result.
        If VelIn > SonicIn And CheckChoke = True Then
            'ok, the flow is choked, usually just before the orifice. We will have to figure out what the pressure is there

            Pressure = Arg1

            FlowChoke = ConditionChoke(ObjVle, Solver.Enthalpy, Area(Din), I, Pressure, Temp, Fluid, DensityChoke, SonicIn, Velocity, 1, 0)

            Arg1 = Pressure
            VelIn = SonicIn * Velocity
            DensityIn = DensityChoke


            ' The choke is recorded against the inlet diameter, with the scaled velocity and the
            ' choke density, in the record keyed by object, inlet and outlet name.
            With Solver.GetChokeStatusTracker().getChokeResult(ObjName, InletName, OutletName)

                .IsChoked = True
                .ChokeDia = Din
                .ChokePressure = Pressure
                .ChokeTemp = Temp
                .ChokeDensity = DensityChoke
                .ChokeVelocity = VelIn
            End With

        End If

        'Avoid Pressure runaway in sizing
        If Arg1 > 1000 Then
            ' Above 1000 bar the pressure is clamped with a level-2 solver message, and slot 0 is
            ' re-flashed by pressure and temperature at the clamp so it matches the returned
            ' value.
            MessageUpdate(2, "Solver", "Upper Pressure Limit Exceeded For " & ObjName)
            Arg1 = 1000
            PTFlash(ObjName, ObjVle, Solver.Enthalpy, Arg1, TempOut, MyWorkPhase(0), MyWorkPhase(1), MyWorkPhase(2), MyWorkPhase(3), MyWorkPhase(4))
        End If

        InletPressureSizeChange = Arg1
        Exit Function

' Error target: resumes at the statement after whichever one failed, so the function keeps going
' with whatever values were already set.
EarlyExit:
        Resume Next

    End Function

    ''' <summary>
    ''' Inlet pressure for a fitting with a given K, found by direct substitution: flash at the
    ''' trial pressure, compute the inlet velocity from Din, and rebuild the pressure from K. With
    ''' Kbasis 0, K times the inlet head is added to the outlet stagnation pressure and the inlet
    ''' head is subtracted; otherwise the pressure is PresOut plus K times the inlet head. Example,
    ''' Kbasis 0, ρ 10, inlet 20 m/s, outlet 10 m/s, K 2: PresOut + 0.005 + 0.04 − 0.02 = PresOut +
    ''' 0.025 bar.
    ''' </summary>
    Public Function InletPressureFixedK(ByRef ObjName As String, InletName As String, OutletName As String, ByVal Din As Double, ByVal Dout As Double, ByVal k As Double, ByVal Kbasis As Short, ByVal MassFlow As Double, ByRef Fluid As clsPhase, ByVal Temp As Double, ByVal ObjVle As Integer, ByVal PresOut As Double, ByVal CheckChoke As Boolean, ByRef VelIn As Double, ByRef SonicIn As Double, ByRef DensityIn As Double, ByVal Isothermal As Short, Optional ByRef Pguess As Double = -32767) As Double
        ' Errors are skipped statement by statement rather than raised to the caller.
        On Error Resume Next
        Dim I As Double
        Dim Velocity As Double
        Dim Ok As Boolean
        Dim Pressure As Double
        Dim Density As Double
        Dim StagPres As Double
        Dim StagPresIn As Double
        Dim j As Short
        Dim PresInc As Double
        Dim OldPressure As Double
        Dim DeltaPres As Double
        Dim VelocityOut As Double
        Dim PresIncOut As Double
        Dim DensityChoke As Double
        Dim VelocityChoke As Double
        Dim SlopeLimited As Boolean
        Dim PresLimited As Boolean
        Dim CloseEnough As Boolean

        'Declare objects internally to avoid RTS Heap being trashed

        I = System.Math.Abs(MassFlow)
        ' A local five-slot array prepared by InitPhases, so this function never touches the
        ' module's shared work phases and can run while they hold live data.
        Dim Fluidarr(SIMPSONCount - 1) As clsPhase
        InitPhases(Fluidarr)
        Fluidarr(0).Copy(Fluid)
        ' Outlet state; its density gives the outlet velocity head below.
        Ok = PHFlash(ObjName, ObjVle, Solver.Enthalpy, PresOut, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4))

        ' Negligible flow returns PresOut unchanged; VelIn is effectively zero here, taken on the
        ' outlet area.
        If I < 0.00001 Then
            InletPressureFixedK = PresOut
            Call SpeedOfSound(ObjVle, Solver.Enthalpy, InletPressureFixedK, Temp, -32767, Fluidarr(0), SonicIn)
            VelIn = I / 3600 / Fluidarr(0).density / Area(Dout)
            DensityIn = Fluidarr(0).density

        Else
            Density = Fluidarr(0).density

            ' Dout equal to the -32767 marker means no outlet pipe is given: the outlet velocity
            ' head is dropped and the stagnation pressure equals the static outlet pressure.
            If Dout <> -32767 Then
                VelocityOut = I / 3600 / Density / Area(Dout)
                PresIncOut = 0.000005 * Density * VelocityOut * VelocityOut
                StagPres = PresOut + PresIncOut
            Else
                VelocityOut = 0
                PresIncOut = 0
                StagPres = PresOut
            End If

            ' A supplied Pguess starts the iteration; otherwise the outlet pressure does.
            If Pguess = -32767 Then
                Pressure = PresOut
            Else
                Pressure = Pguess
            End If

            OldPressure = Pressure
            ' j counts passes; after 50 the loop stops even without convergence and the last
            ' pressure is used with no warning.
            j = 0

            ' Need this Iteration as velocity dependant on K
            Do
                j = j + 1

                ' Each pass re-flashes at the current trial pressure, so density, velocity and
                ' head follow the pressure they imply.
                Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, Pressure, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4))

                Density = Fluidarr(0).density
                Velocity = I / 3600 / Density / Area(Din)
                PresInc = 0.000005 * Density * Velocity * Velocity

                If Kbasis = 0 Then
                    DeltaPres = 0.000005 * k * Density * Velocity * Velocity
                    StagPresIn = StagPres + DeltaPres
                    Pressure = StagPresIn - PresInc
                Else

                    Pressure = PresOut + 0.000005 * k * Density * Velocity * Velocity

                End If

                SlopeLimited = False

                ' Clamps keep the trial pressure within 0.0001 to 1000; a clamped value is
                ' averaged with the previous guess instead of being taken whole, which damps
                ' runaway steps.
                If Pressure < 0.0001 Then
                    SlopeLimited = True
                    Pressure = 0.0001
                End If


                PresLimited = False

                If Pressure > 1000 Then
                    PresLimited = True
                    Pressure = 1000

                End If

                CloseEnough = False

                'compare with previous guesses
                If System.Math.Abs((Pressure - OldPressure) / Pressure) <= 0.01 * Solver.PresTolUnitOps Then
                    CloseEnough = True

                Else
                    If SlopeLimited = True Then
                        'Limited downwards
                        Pressure = 0.5 * (OldPressure + Pressure)
                    ElseIf PresLimited = True Then
                        'Limited upwards
                        Pressure = 0.5 * (OldPressure + Pressure)
                    End If

                    ' OldPressure advances only on unconverged passes, so each test compares
                    ' against the preceding iterate.
                    OldPressure = Pressure
                End If


            Loop Until CloseEnough Or j = 50


            ' Sonic speed from the last flashed state at the converged pressure.
            Call SpeedOfSound(ObjVle, Solver.Enthalpy, Pressure, Temp, -32767, Fluidarr(0), SonicIn)

            ' Choked inlet: ConditionChoke works on the caller's Fluid; VelIn is SonicIn scaled by
            ' its velocity output, and the function returns whatever Pressure holds afterwards.
            If Velocity > SonicIn And CheckChoke = True Then


                Call ConditionChoke(ObjVle, Solver.Enthalpy, Area(Din), I, Pressure, Temp, Fluid, DensityChoke, SonicIn, VelocityChoke, 1, 0)


                VelIn = SonicIn * VelocityChoke
                DensityIn = DensityChoke

                'handle choke results   - don't recurse - we already apply K only based on choked flow to the flow after choking
                With Solver.GetChokeStatusTracker().getChokeResult(ObjName, InletName, OutletName)
                    .IsChoked = True
                    .ChokeDia = Din
                    .ChokePressure = Pressure
                    .ChokeTemp = Temp
                    .ChokeDensity = DensityChoke
                    .ChokeVelocity = VelIn
                End With


                InletPressureFixedK = Pressure
            Else
                ' Unchoked: outputs come straight from the last iteration.
                VelIn = Velocity
                DensityIn = Density

                InletPressureFixedK = Pressure
            End If
        End If

    End Function
    '*********************************************************************
    '* This function returns the fitting inlet pressure for a Darcy-type *
    '* Fitting, based on inlet pipe velocity                             *
    '* VB Version - 12th January 2000                                    *
    '*********************************************************************
    Public Function InletPressureIdeal(ByRef ObjName As String, ByVal InletName As String, ByVal OutletName As String, ByVal Din As Double, ByVal Dout As Double, ByVal MassFlow As Double, ByRef Fluid As clsPhase, ByVal Temp As Double, ByVal ObjVle As Integer, ByVal PresOut As Double, ByVal CheckChoke As Boolean, ByRef VelIn As Double, ByRef SonicIn As Double, ByRef DensityIn As Double, ByVal Isothermal As Short, Optional ByRef Pguess As Double = -32767) As Double
        ' Loss-free version of the fixed-K iteration: the inlet static pressure is the outlet
        ' stagnation pressure less the inlet velocity head, solved by substitution because the
        ' head depends on density at the inlet pressure. Example: PresOut 5 bar, outlet head 0.005
        ' bar and inlet head 0.02 bar give 4.985 bar.
        On Error Resume Next
        Dim I As Double
        Dim Ok As Boolean
        Dim StagPres As Double
        Dim StagPresIn As Double
        Dim Pressure As Double
        Dim Density As Double
        Dim Velocity As Double
        Dim j As Short
        Dim PresInc As Double
        Dim OldPressure As Double
        Dim VelocityOut As Double
        Dim PresIncOut As Double
        Dim DensityChoke As Double
        Dim VelocityChoke As Double
        Dim InletEnthalpy As Double
        Dim SlopeLimited As Boolean
        Dim PresLimited As Boolean
        Dim CloseEnough As Boolean

        'Declare objects internally to avoid RTS Heap being trashed

        I = System.Math.Abs(MassFlow)
        ' Local phases keep this routine independent of the shared work arrays.
        Dim Fluidarr(SIMPSONCount - 1) As clsPhase
        InitPhases(Fluidarr)
        Fluidarr(0).Copy(Fluid)
        Ok = PHFlash(ObjName, ObjVle, Solver.Enthalpy, PresOut, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4))

        If I < 0.00001 Then
            InletPressureIdeal = PresOut
            Call SpeedOfSound(ObjVle, Solver.Enthalpy, InletPressureIdeal, Temp, -32767, Fluidarr(0), SonicIn)
            VelIn = I / 3600 / Fluidarr(0).density / Area(Dout)
            DensityIn = Fluidarr(0).density
            Exit Function
        End If

        Density = Fluidarr(0).density

        ' As in InletPressureFixedK, Dout at the -32767 marker drops the outlet velocity head.
        If Dout <> -32767 Then
            VelocityOut = I / 3600 / Density / Area(Dout)
            PresIncOut = 0.000005 * Density * VelocityOut * VelocityOut
            StagPres = PresOut + PresIncOut
        Else
            VelocityOut = 0
            PresIncOut = 0
            StagPres = PresOut
        End If

        If Pguess = -32767 Then
            Pressure = PresOut
        Else
            Pressure = Pguess
        End If

        OldPressure = Pressure
        ' Enthalpy of the outlet-flashed fluid, kept as a fixed base so each kinetic-energy
        ' correction starts from it instead of compounding over passes.
        InletEnthalpy = Fluidarr(0).Enthalpy
        j = 0

        ' Need this Iteration as velocity dependant on K
        Do
            j = j + 1
            ' With Solver.UseKineticEnergy nonzero, every pass after the first, once an inlet
            ' velocity exists, resets the enthalpy to the base plus the outlet kinetic energy
            ' minus the inlet one, 0.0005·v²·MolWt each, before flashing. With MolWt 18, outlet 10
            ' m/s and inlet 20 m/s the enthalpy falls by 0.0005·18·(400−100) = 2.7.
            If (Solver.UseKineticEnergy = 0) Then
                Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, Pressure, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4))
            Else
                If (j = 1) Then
                    Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, Pressure, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4))
                Else
                    Fluidarr(0).Enthalpy = (InletEnthalpy + 0.0005 * VelocityOut ^ 2 * Fluidarr(0).MolWt) - 0.0005 * Velocity ^ 2 * Fluidarr(0).MolWt
                    Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, Pressure, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4))
                End If
            End If

            Density = Fluidarr(0).density
            Velocity = I / 3600 / Density / Area(Din)
            PresInc = 0.000005 * Density * Velocity * Velocity
            StagPresIn = StagPres
            ' No loss term: the static inlet pressure is the outlet stagnation pressure minus the
            ' current inlet head.
            Pressure = StagPresIn - PresInc

            SlopeLimited = False

            If Pressure < 0.0001 Then
                SlopeLimited = True
                Pressure = 0.0001
            End If


            PresLimited = False

            If Pressure > 1000 Then
                PresLimited = True
                Pressure = 1000

            End If

            CloseEnough = False

            'compare with previous guesses
            If System.Math.Abs((Pressure - OldPressure) / Pressure) <= 0.01 * Solver.PresTolUnitOps Then
                CloseEnough = True

            Else
                If SlopeLimited = True Then
                    'Limited downwards
                    Pressure = 0.5 * (OldPressure + Pressure)
                ElseIf PresLimited = True Then
                    'Limited upwards
                    Pressure = 0.5 * (OldPressure + Pressure)
                End If

                OldPressure = Pressure
            End If


        Loop Until CloseEnough Or j = 50

        ' Resetting SonicIn to the -32767 marker first means the value compared below comes from
        ' this call or is the marker.
        SonicIn = -32767
        Call SpeedOfSound(ObjVle, Solver.Enthalpy, Pressure, Temp, -32767, Fluidarr(0), SonicIn)


        ' Choked: ConditionChoke on the caller's Fluid supplies choke density and a velocity
        ' multiplier; the returned pressure is whatever Pressure holds afterwards, and the choke
        ' is recorded against the inlet diameter.
        If Velocity > SonicIn And CheckChoke = True Then
            'ok, the flow is choked, usually just before the orifice. We will have to figure out what the pressure is there

            Call ConditionChoke(ObjVle, Solver.Enthalpy, Area(Din), I, Pressure, Temp, Fluid, DensityChoke, SonicIn, VelocityChoke, 1, 0)

            InletPressureIdeal = Pressure
            VelIn = SonicIn * VelocityChoke
            DensityIn = DensityChoke

            With Solver.GetChokeStatusTracker().getChokeResult(ObjName, InletName, OutletName)
                .IsChoked = True
                .ChokeDia = Din
                .ChokePressure = Pressure
                .ChokeTemp = Temp
                .ChokeDensity = DensityChoke
                .ChokeVelocity = VelIn
            End With

        Else
            VelIn = Velocity
            DensityIn = Density

            InletPressureIdeal = Pressure
        End If


    End Function
    '*********************************************************************
    '* This function does a completely general solution for the inlet    *
    '* pressure of a fitting. All four combinations of known area and    *
    '* known K factor can be deduced quickly using this method.          *
    '* A Newton Raphson style iteration is used first, with a bisection  *
    '* root finder as fallback.                                          *
    '* VB Version - 18th January 2000                                    *
    '*********************************************************************
    Public Function InletPressureMillerK(ByRef ObjName As String, InletName As String, OutletName As String, ByVal Mode As Short, ByVal Din As Double, ByVal Dout As Double, ByVal k As Double, ByVal MassFlowIn As Double, ByRef Fluid As clsPhase, ByVal Temp As Double, ByVal ObjVle As Integer, ByVal PresOut As Double, ByVal CheckChoke As Boolean, ByRef VelIn As Double, ByRef SonicIn As Double, ByRef DensityIn As Double, ByVal Isothermal As Short, ByVal MassFlowOut As Double, ByVal DensityOut As Double, Optional ByRef Pguess As Double = -32767) As Double

        ' Mode 0 charges K against the outlet velocity head, any other Mode against the inlet
        ' head. A substitution loop using NewMillerPressure comes first; if it fails to converge
        ' or leaves the 0.01–1000 bar range, a bracketing search with MillerFunction as residual
        ' takes over. MassFlowOut and DensityOut fix the outlet end, which no flash here changes.
        Dim NewInlet As Double
        Dim OldInlet As Double
        Dim CloseEnough As Boolean
        Dim SlopeLimited As Boolean
        Dim ChokeVelocity As Double
        Dim j As Short
        Dim J1 As Short
        Dim J2 As Short
        Dim LubPressMax As Double
        Dim PressMin As Double
        Dim PressMax As Double
        Dim LubMin As Double
        Dim LubMax As Double
        Dim LUB As Double
        Dim XLAST As Double
        Dim DX As Double
        Dim X As Double
        Dim DensityChoke As Double
        Dim VelocityChoke As Double

        ' Initialize creates each end's Fluid; without it Copy and the flashes would have no
        ' object to work on.
        Dim InletEnd As MillerEnd
        InletEnd.Initialize()

        Dim OutletEnd As MillerEnd
        OutletEnd.Initialize()

        'Outlet Properties
        OutletEnd.Pressure = PresOut
        OutletEnd.Temperature = Temp
        OutletEnd.MassFlow = System.Math.Abs(MassFlowOut)
        OutletEnd.Area = Area(Dout)
        OutletEnd.density = DensityOut
        ' Outlet velocity uses the supplied DensityOut and stays fixed; only the inlet end is
        ' re-evaluated.
        OutletEnd.Velocity = OutletEnd.MassFlow / (3600 * OutletEnd.density * OutletEnd.Area)

        'Initialise inlet properties
        InletEnd.Fluid.Copy(Fluid)
        InletEnd.Temperature = Temp
        InletEnd.MassFlow = System.Math.Abs(MassFlowIn)
        InletEnd.Area = Area(Din)

        If Pguess = -32767 Then
            NewInlet = PresOut
        Else
            NewInlet = Pguess
        End If

        OldInlet = NewInlet
        ' ChokeVelocity at the marker means no velocity cap until the first damped pass sets one.
        ChokeVelocity = -32767
        SlopeLimited = False
        CloseEnough = False

        ' Newton Raphson secant loop searching for the correct inlet pressure
        Do
            ' j starts at 0 as a fresh local; the loop allows 100 passes.
            j = j + 1

            InletEnd.Pressure = OldInlet

            NewInlet = NewMillerPressure(ObjName, InletEnd, OutletEnd, Mode, k, ObjVle, Isothermal, ChokeVelocity)
            ' Once set, SlopeLimited stays on: every later step is halved toward the previous
            ' guess, and the velocity cap is renewed as 1.25 times the sonic speed at the current
            ' inlet state. Example: PresOut 10 bar and a new guess of 4.5 bar, below 5, trips it.
            If SlopeLimited = True Then
                NewInlet = 0.5 * (NewInlet + OldInlet)
            End If

            If (NewInlet < 0.5 * PresOut) Or (SlopeLimited = True) Then
                SlopeLimited = True
                'oh dear, that's gone too low
                Call SpeedOfSound(ObjVle, Solver.Enthalpy, InletEnd.Pressure, InletEnd.Temperature, -32767, InletEnd.Fluid, ChokeVelocity)

                ChokeVelocity *= 1.25
            End If

            ' A guess outside 0.01–1000 bar abandons the loop with CloseEnough false, which hands
            ' over to the bracketing search.
            If (NewInlet < 0.01) Or (NewInlet > 1000) Then
                Exit Do
            End If

            ' Absolute form of the percent tolerance, |new−old| ≤ new·PresTolUnitOps/100; inlet
            ' velocity and density come from the last NewMillerPressure evaluation.
            If System.Math.Abs(NewInlet - OldInlet) <= NewInlet * 0.01 * Solver.PresTolUnitOps Then
                CloseEnough = True

                VelIn = InletEnd.Velocity
                DensityIn = InletEnd.density
            Else
                OldInlet = NewInlet
            End If

        Loop Until CloseEnough Or j = 100

        ' ********************* END OF NEWTON RAPHSON ***************************
        '******** In case Newton Raphson did not give reliable answer, the SLOW ROOT
        '******** FINDER will be used. It is always slower than NewtonRaphson, but
        '******** utterly RELIABLE.

        If CloseEnough And NewInlet >= 0.01 And NewInlet <= 1000 Then
            ' nothing more to do
        Else
            ' Initialise the maximum loop count
            CloseEnough = False

            ' Bracket [PresOut/L, L·PresOut] starting with L = 1.5; each pass that fails to
            ' bracket multiplies L by 1.5, so five failed passes would try 1.5, 2.25, 3.375, 5.06
            ' and 7.59.
            LubPressMax = 1.5
            J1 = 1

            Do ' Frame bounds for a root
                PressMin = PresOut / LubPressMax
                InletEnd.Pressure = PressMin
                LubMin = MillerFunction(ObjName, InletEnd, OutletEnd, Mode, k, ObjVle, Isothermal, ChokeVelocity)
                PressMax = LubPressMax * PresOut
                InletEnd.Pressure = PressMax
                LubMax = MillerFunction(ObjName, InletEnd, OutletEnd, Mode, k, ObjVle, Isothermal, ChokeVelocity)
                ' Residuals of opposite sign, or a zero at either end, bracket a root.
                If LubMin * LubMax <= 0 Then ' we bracketed a root
                    ' XLAST is kept at the end with a negative residual and DX points toward the
                    ' other end, so each halving moves XLAST only when the midpoint is also
                    ' negative.
                    If LubMin < 0 Then
                        XLAST = PressMin
                        DX = PressMax - PressMin
                    Else
                        XLAST = PressMax
                        DX = PressMin - PressMax
                    End If

                    J2 = 1

                    ' Bisection search for root
                    Do
                        DX = 0.5 * DX
                        X = XLAST + DX
                        InletEnd.Pressure = X
                        ' No velocity cap is passed here, so bisection evaluates the full inlet
                        ' velocity.
                        LUB = MillerFunction(ObjName, InletEnd, OutletEnd, Mode, k, ObjVle, Isothermal)
                        If LUB < 0 Then XLAST = X
                        ' Stops when the half-step falls below the percent tolerance of the
                        ' current point or the residual is exactly zero; otherwise up to 100
                        ' halvings.
                        If System.Math.Abs(DX) < (X * 0.01 * Solver.PresTolUnitOps) Or LUB = 0 Then
                            CloseEnough = True
                            Exit Do
                        End If
                        J2 = J2 + 1
                    Loop Until J2 > 100
                Else
                    LubPressMax = 1.5 * LubPressMax
                End If
                J1 = J1 + 1
            Loop Until J1 > 5

            ' X is the last midpoint, and InletEnd holds the velocity and density from its
            ' evaluation.
            If CloseEnough Then
                NewInlet = X
                VelIn = InletEnd.Velocity 'Return the InletEnd stuff
                DensityIn = InletEnd.density
            Else
                ' No root found: the outlet pressure is returned, with the outlet density and the
                ' velocity that density gives at the inlet area.
                NewInlet = PresOut
                'no point returning bad values, so return good guesses...
                DensityIn = OutletEnd.density
                VelIn = InletEnd.MassFlow / (3600 * OutletEnd.density * InletEnd.Area)
            End If
        End If

        'now check for choking ...

        Call SpeedOfSound(ObjVle, Solver.Enthalpy, NewInlet, Temp, -32767, InletEnd.Fluid, SonicIn)

        If VelIn > SonicIn And CheckChoke = True Then

            ' ConditionChoke receives the caller's Fluid and the absolute inlet mass flow; the
            ' function then returns NewInlet as it stands after the call, with velocity and
            ' density replaced.
            Call ConditionChoke(ObjVle, Solver.Enthalpy, Area(Din), System.Math.Abs(MassFlowIn), NewInlet, Temp, Fluid, DensityChoke, SonicIn, VelocityChoke, 1, 0)

            VelIn = SonicIn * VelocityChoke
            DensityIn = DensityChoke

            With Solver.GetChokeStatusTracker().getChokeResult(ObjName, InletName, OutletName)
                .IsChoked = True
                .ChokeDia = Din
                .ChokePressure = NewInlet
                .ChokeTemp = Temp
                .ChokeDensity = DensityChoke
                .ChokeVelocity = VelIn
            End With

        End If


        InletPressureMillerK = NewInlet
    End Function
    '*********************************************************************
    '* This function returns the inlet pressure for a choke only         *
    '* Fitting, based on inlet pipe velocity                             *
    '*                                                                   *
    '*********************************************************************
    Public Function InletPressureChokeOnly(ByRef ObjName As String, InletName As String, ByVal Diam As Double, ByVal MassFlow As Double, ByRef Fluid As clsPhase, ByVal Temp As Double, ByVal ObjVle As Integer, ByVal PresOut As Double, ByVal CheckChoke As Boolean, ByRef VelIn As Double, ByRef SonicIn As Double, ByRef DensityIn As Double) As Double
        ' No friction or K loss: the inlet pressure equals the outlet pressure unless the flow at
        ' Diam is faster than sound, when ConditionChoke supplies the pressure, density and a
        ' velocity multiplier. Zero flow skips the flash, so DensityIn is the density the caller's
        ' fluid already carried.
        On Error Resume Next
        Dim I As Double
        Dim Density As Double
        Dim Velocity As Double
        Dim DensityChoke As Double
        Dim VelocityChoke As Double
        Dim PressureChoke As Double
        Dim Fluidarr(SIMPSONCount - 1) As clsPhase
        InitPhases(Fluidarr)

        Fluidarr(0).Copy(Fluid)


        I = System.Math.Abs(MassFlow)

        If I < 0.00001 Then
            Call SpeedOfSound(ObjVle, Solver.Enthalpy, PresOut, Temp, -32767, Fluidarr(0), SonicIn)

            VelIn = 0
            InletPressureChokeOnly = PresOut
            DensityIn = Fluidarr(0).density
            Exit Function
        End If

        ' Density from the outlet flash sets the velocity in the bore; sonic speed is evaluated at
        ' the outlet pressure.
        Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, PresOut, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4))
        Density = Fluidarr(0).density
        Velocity = I / 3600 / Density / Area(Diam)
        Call SpeedOfSound(ObjVle, Solver.Enthalpy, PresOut, Temp, -32767, Fluidarr(0), SonicIn)

        If Velocity > SonicIn And CheckChoke = True Then
            'a choke results
            PressureChoke = PresOut
            Call ConditionChoke(ObjVle, Solver.Enthalpy, Area(Diam), I, PressureChoke, Temp, Fluid, DensityChoke, SonicIn, VelocityChoke, 1, 0)

            InletPressureChokeOnly = PressureChoke
            VelIn = SonicIn * VelocityChoke
            DensityIn = DensityChoke

            ' Choke-only fittings have no outlet name, so the tracker key uses an empty string.
            With Solver.GetChokeStatusTracker().getChokeResult(ObjName, InletName, "")
                .IsChoked = True
                .ChokeDia = Diam
                .ChokePressure = PressureChoke
                .ChokeTemp = Temp
                .ChokeDensity = DensityChoke
                .ChokeVelocity = VelIn
            End With

        Else

            InletPressureChokeOnly = PresOut
            VelIn = Velocity
            DensityIn = Density

        End If

    End Function
    '*********************************************************************
    '* This function returns the inlet stagnation pressure for a choke   *
    '* only Fitting, based on inlet pipe velocity                        *
    '*                                                                   *
    '*********************************************************************
    Public Function InletPressureChokeOnlyTotal(ByRef ObjName As String, InletName As String, ByVal Diam As Double, ByVal MassFlow As Double, ByRef Fluid As clsPhase, ByVal Temp As Double, ByVal ObjVle As Integer, ByVal PresOut As Double, ByVal CheckChoke As Boolean, ByRef VelIn As Double, ByRef SonicIn As Double, ByRef DensityIn As Double) As Double
        ' Treats PresOut as a total pressure and finds the static pressure whose velocity head in
        ' the bore makes it up: Stag = PresOut − 0.000005·ρ(Stag)·v², iterated because density
        ' depends on Stag. Example: ρ 10 and 20 m/s give 5 − 0.02 = 4.98 bar for PresOut 5.
        On Error Resume Next
        Dim I As Double
        Dim Density As Double
        Dim Velocity As Double
        Dim Guess As Double
        Dim PresStag As Double
        Dim Stag As Double
        Dim DensityChoke As Double
        Dim VelocityChoke As Double
        Dim PressureChoke As Double
        Dim SlopeLimited As Boolean
        Dim CloseEnough As Boolean
        Dim PresLimited As Boolean
        Dim PresInc As Double
        Dim j As Short

        Dim Fluidarr(SIMPSONCount - 1) As clsPhase
        InitPhases(Fluidarr)

        Fluidarr(0).Copy(Fluid)
        I = System.Math.Abs(MassFlow)

        If I < 0.00001 Then
            Call SpeedOfSound(ObjVle, Solver.Enthalpy, PresOut, Temp, -32767, Fluidarr(0), SonicIn)
            VelIn = 0
            InletPressureChokeOnlyTotal = PresOut
            DensityIn = Fluidarr(0).density
            Exit Function
        End If

        Guess = PresOut
        Stag = PresOut
        PresStag = Fluidarr(0).Enthalpy
        j = 0

        Do
            j = j + 1
            Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, Stag, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4))
            Density = Fluidarr(0).density
            Velocity = I / 3600 / Density / Area(Diam)

            PresInc = 0.000005 * Density * Velocity * Velocity

            ' Stag is rebuilt from PresOut on every pass, so the new value is PresOut less the
            ' current head rather than a running subtraction.
            Stag = PresOut

            SlopeLimited = False


            Stag = Stag - PresInc

            ' Same 0.0001 and 1000 clamps and averaging as the other substitution loops; here up
            ' to 250 passes.
            If Stag < 0.0001 Then
                SlopeLimited = True
                Stag = 0.0001
            End If

            PresLimited = False

            If Stag > 1000 Then
                PresLimited = True
                Stag = 1000
            End If

            CloseEnough = False

            'compare with previous guesses
            If System.Math.Abs((Stag - Guess) / Stag) <= (0.01 * Solver.PresTolUnitOps) Then
                CloseEnough = True
            Else
                If SlopeLimited = True Then
                    'Limited downwards
                    Stag = 0.5 * (Guess + Stag)
                ElseIf PresLimited = True Then
                    'Limited upwards
                    Stag = 0.5 * (Guess + Stag)
                End If
                Guess = Stag
            End If

        Loop Until CloseEnough Or j = 250


        ' Sonic speed at the final static pressure from the last flash.
        Call SpeedOfSound(ObjVle, Solver.Enthalpy, Stag, Temp, -32767, Fluidarr(0), SonicIn)

        If Velocity > SonicIn And CheckChoke = True Then
            'a choke results
            PressureChoke = Stag
            Call ConditionChoke(ObjVle, Solver.Enthalpy, Area(Diam), I, PressureChoke, Temp, Fluid, DensityChoke, SonicIn, VelocityChoke, 1, 0)

            InletPressureChokeOnlyTotal = PressureChoke
            VelIn = SonicIn * VelocityChoke
            DensityIn = DensityChoke


            With Solver.GetChokeStatusTracker().getChokeResult(ObjName, InletName, "")
                .IsChoked = True
                .ChokeDia = Diam
                .ChokePressure = PressureChoke
                .ChokeTemp = Temp
                .ChokeDensity = DensityChoke
                .ChokeVelocity = VelIn
            End With

        Else
            InletPressureChokeOnlyTotal = Stag
            VelIn = Velocity
            DensityIn = Density
        End If


    End Function



    '*********************************************************************
    '* This is a fairly simple function which allows the calculation of  *
    '* the area of a circle given a value for its diameter.              *
    '* VB Version - 18th January 2000                                    *
    '*********************************************************************
    Public Function Area(ByRef Diameter As Double) As Double
        ' π/4·10⁻⁶·D², so D in mm gives m²: Area(50) = 0.0019635. Diameter is ByRef but not
        ' changed.
        On Error Resume Next

        Area = 0.000000785398175 * Diameter * Diameter
    End Function
    '*********************************************************************
    '* This function returns the pressure loss K factor for a pipe      *
    '* contraction.                                                      *
    '* VB Version - 18th January 2000                                    *
    '*********************************************************************
    Public Function ContractionK2(ByRef AreaIn As Double, ByRef AreaOut As Double, ByRef Angle As Double) As Double
        ' K2 = K1/ratio² with ratio = AreaOut/AreaIn. Because ρv² scales as 1/A², this turns a K
        ' charged to the outlet velocity head into one charged to the inlet head; ratio 0.5 gives
        ' K2 = 4·K1.
        On Error Resume Next
        Dim K2 As Double, ratio As Double

        ratio = AreaOut / AreaIn
        K2 = ContractionK1(AreaIn, AreaOut, Angle) / (ratio * ratio)
        ContractionK2 = K2
    End Function
    '*********************************************************************
    '* This function returns the pressure loss K factor for a pipe      *
    '* contraction.                                                      *
    '* VB Version - 18th January 2000                                    *
    '*********************************************************************
    Public Function ContractionK1(ByRef AreaIn As Double, ByRef AreaOut As Double, ByRef Angle As Double) As Double
        ' Fitted polynomial in the area ratio σ = AreaOut/AreaIn: 0.578 at σ = 0, falling to about
        ' −0.003 at σ = 1, which the final clamp turns into 0. Angle is the included angle in
        ' radians; the angle factor applies unless the half angle is π/2, an abrupt step, where
        ' the polynomial stands alone.
        On Error Resume Next
        Dim K1 As Double, Psi As Double, ratio As Double, SinHalfANGLE As Double
        ratio = AreaOut / AreaIn
        K1 = -19.2211 * ratio ^ 2 + 8.54038 * ratio ^ 2.5 + 14.24265 * ratio ^ 1.5 - 4.5385 * ratio + 0.39543 * ratio ^ 0.5 + 0.57806
        ' Despite its name this holds the half angle itself, not its sine; Psi is that half angle
        ' as a fraction of 90°.
        SinHalfANGLE = 0.5 * Angle
        If System.Math.Abs(SinHalfANGLE - (PI / 2)) > 0.0001 Then
            Psi = SinHalfANGLE / (PI / 2)
            K1 = K1 * (0.0179 * System.Math.Exp(-9.624 * Psi) + 0.03614 * (Psi * (1 + Psi)) ^ 4.79028) ^ 0.25
        End If
        ' Negative values from the fit are floored at zero.
        If K1 < 0 Then
            K1 = 0
        End If
        ContractionK1 = K1
    End Function
    '*********************************************************************
    '* This function returns the pressure loss K factor for a pipe       *
    '* expansion.                                                        *
    '* VB Version - 18th January 2000                                    *
    '*********************************************************************
    Public Function ExpansionK1(ByRef AreaIn As Double, ByRef AreaOut As Double, ByRef Angle As Double) As Double
        ' ratio here is AreaIn/AreaOut, the reverse of the contraction routines. Up to a 45°
        ' included angle (π/4 rad) the sudden-expansion loss (1−ratio)² is scaled by 2.6·sin(half
        ' angle); wider angles use it unscaled. Example ratio 0.25: abrupt gives 0.5625, 30° gives
        ' 2.6·0.2588·0.5625 ≈ 0.379. This K multiplies the inlet velocity head, as
        ' IncompInletPressureSizeChange uses it.
        On Error Resume Next
        Dim ratio As Double, K1 As Double
        ratio = AreaIn / AreaOut

        If Angle <= PI / 4 Then
            'For angle < or = 45 Degrees
            K1 = 2.6 * System.Math.Sin(0.5 * Angle) * (1 - ratio) * (1 - ratio)
        Else
            'For angle over 45 degrees
            K1 = (1 - ratio) * (1 - ratio)
        End If

        ExpansionK1 = K1
    End Function
    '*********************************************************************
    '* This function returns the pressure loss K factor for a pipe       *
    '* expansion.                                                        *
    '* VB Version - 18th January 2000                                    *
    '*********************************************************************
    Public Function ExpansionK2(ByRef AreaIn As Double, ByRef AreaOut As Double, ByRef Angle As Double) As Double
        ' Dividing by ratio² moves the K to the outlet velocity head: ratio 0.25 and K1 0.5625
        ' give K2 = 9.
        On Error Resume Next
        Dim K2 As Double, ratio As Double
        ratio = AreaIn / AreaOut
        K2 = ExpansionK1(AreaIn, AreaOut, Angle) / (ratio * ratio)
        ExpansionK2 = K2

    End Function
    '*********************************************************************
    '* This function calculates the vapour space area in a tank with    *
    '* an elliptical heads.                                              *
    '* VB Version - 8th January 2000                                     *
    '*********************************************************************
    Public Function VapourSpace(ByRef Diameter As Double, ByRef LiquidLevel As Double) As Double
        ' Cross-sectional vapour area of a horizontal circle: ActualHeight is the depth of the
        ' shallower segment, alpha = arccos((R−h)/R) written with Atan, and the segment area is
        ' R²·alpha − (R−h)·√(2Rh−h²). A level above the centre makes the vapour the small segment;
        ' otherwise vapour is the circle minus the liquid segment. Example D 2, level 1: alpha
        ' π/2, both areas 1.5708. Level 0 gives the full circle, level D gives 0.
        On Error Resume Next
        Dim RadiusOfTheTank As Double
        Dim alpha As Double
        Dim LiquidArea As Double
        Dim ActualHeight As Double

        RadiusOfTheTank = 0.5 * Diameter
        If (LiquidLevel > RadiusOfTheTank) Then
            ActualHeight = Diameter - LiquidLevel
        Else
            ActualHeight = LiquidLevel
        End If
        ' Zero radius or zero segment depth would make the Atan argument divide by zero, so alpha
        ' is forced to 0.
        If (RadiusOfTheTank = 0) Or (ActualHeight = 0) Then
            alpha = 0
        Else
            Dim ch As Double 'check
            ch = (RadiusOfTheTank - ActualHeight) / RadiusOfTheTank
            alpha = System.Math.Atan(-ch / System.Math.Sqrt(-ch * ch + 1)) + 2 * System.Math.Atan(1)
        End If
        LiquidArea = RadiusOfTheTank * RadiusOfTheTank * alpha - (RadiusOfTheTank - ActualHeight) * System.Math.Sqrt(2 * RadiusOfTheTank * ActualHeight - ActualHeight * ActualHeight)
        If LiquidLevel > RadiusOfTheTank Then
            VapourSpace = LiquidArea
        Else
            VapourSpace = PI * RadiusOfTheTank * RadiusOfTheTank - LiquidArea
        End If
    End Function
    '*********************************************************************
    '* This function calculates the total pressure                       *
    '* Pis=Pi+0.00001*Mi*vi*vi                                           *
    '* Adopted on 4 January 2000                                         *
    '*********************************************************************
    Public Function TotalPressure(ByVal Pres As Double, ByVal Dens As Double, ByVal vel As Double) As Double
        ' Static pressure plus the velocity head 0.5·ρ·v² converted from Pa to bar by 0.00001; ρ
        ' 10 and 20 m/s add 0.02 bar. Any input at the -32767 marker yields the marker.
        On Error Resume Next
        Dim Gain As Double
        If Dens <> -32767 And vel <> -32767 And Pres <> -32767 Then
            Gain = 0.5 * Dens * vel * vel
            TotalPressure = Pres + 0.00001 * Gain
        Else
            TotalPressure = -32767
        End If
    End Function
    '*********************************************************************
    '* This function identifies the flow regime given vapour and liquid  *
    '* mass fluxes                                                       *
    '* VB Version - 13th January 2000                                    *
    '*********************************************************************
    Public Function MandhaneFlowMap(ByVal Vapour As Double, ByVal Liquid As Double, ByRef Slug As Double) As Integer
        ' Both fluxes are divided by 0.3048 before testing; zero for either returns regime 1 with
        ' Slug 0, and scaled values outside 0.1–500 (vapour) or 0.01–20 (liquid) return 0.
        ' Otherwise, of the six values in ConservationReady, whose first element is passed to
        ' Mandhane, the index of the largest positive one is returned, the first winning a tie and
        ' 0 if none is positive; Slug is value 2.
        Dim rlq As Double
        Dim StartLook As Double
        Dim ConservationReady(5) As Double
        On Error Resume Next
        Dim OUTMandh As Integer
        Dim rvap As Double

        rvap = Vapour / 0.3048
        rlq = Liquid / 0.3048

        If (rvap = 0 Or rlq = 0) Then
            MandhaneFlowMap = 1
            Slug = 0
        Else
            If (rvap < 0.1 Or rvap > 500 Or rlq < 0.01 Or rlq > 20) Then ' do not perform a correction
                MandhaneFlowMap = 0  'Undefined on input.
                Slug = 0
            Else

                OUTMandh = modPrototypes.Mandhane(rvap, rlq, ConservationReady(0))
                MandhaneFlowMap = 0
                StartLook = 0

                Dim i As Integer
                For i = 0 To 5
                    If ConservationReady(i) > StartLook Then
                        MandhaneFlowMap = i
                        StartLook = ConservationReady(i)
                    End If
                Next

                Slug = ConservationReady(2)
            End If
        End If
    End Function
    '*********************************************************************
    '* This function does the homogeneous mixture velocity               *
    '* Adopted on 12 January 2000                                        *
    '*********************************************************************
    Public Function VH(ByVal VG As Double, ByVal VL As Double, ByVal Xg As Double) As Double
        ' Quality-weighted mean of the two specific volumes: Xg 0.1, VG 0.5 and VL 0.001 give
        ' 0.0509.
        On Error GoTo ERR_HANDLER
        VH = Xg * VG + (1 - Xg) * VL
        Exit Function
ERR_HANDLER:
        Resume Next
    End Function
    '*********************************************************************
    '* This function does the speed sound ratio                          *
    '* Adopted on 12 January 2000                                        *
    '*********************************************************************
    Public Function UR(ByVal VG As Double, ByVal VL As Double, ByVal Xg As Double) As Double
        On Error GoTo ERR_HANDLER

        ' Square root of the homogeneous-to-liquid volume ratio; with the VH example,
        ' √(0.0509/0.001) ≈ 7.13. A non-positive VL returns the -32767 marker.
        If VL > 0 Then
            UR = System.Math.Sqrt(VH(VG, VL, Xg) / VL)
        Else
            UR = -32767
        End If
        Exit Function
ERR_HANDLER:
        Resume Next
    End Function
    '*********************************************************************
    '* This function does the two phase specific volume model           *
    '* Adopted on 12 January 2000                                        *
    '*********************************************************************
    Public Function VTP(ByVal VG As Double, ByVal VL As Double, ByVal Xg As Double) As Double
        On Error GoTo ERR_HANDLER
        Dim URR As Double
        Dim XL As Double
        Dim MM As Double
        Dim Upper As Double
        Dim Lower As Double

        ' Pure vapour and pure liquid return their own volumes; a non-positive ratio from UR,
        ' including its marker, falls back to VL. Example Xg 0.1, VG 0.5, VL 0.001: URR ≈ 7.13,
        ' Upper ≈ 0.0564, Lower ≈ 0.449, so VTP ≈ 0.0253, about half the homogeneous 0.0509.
        If Xg = 1 Then
            VTP = VG
        ElseIf Xg = 0 Then
            VTP = VL
        Else
            URR = UR(VG, VL, Xg)
            If URR <= 0 Then
                VTP = VL
            Else
                XL = 1 - Xg
                MM = URR - 1

                Upper = Xg * VG + XL * VL * URR
                Lower = (Xg + XL / URR * (1 + MM * MM / (System.Math.Sqrt(VG / VL) - 1)))
                VTP = Upper * Lower

            End If
        End If
        Exit Function
ERR_HANDLER:
        Resume Next
    End Function
    '*********************************************************************
    '* This function returns the area of the vena contracta of a         *
    '* contraction as a function of the area ratio.                      *
    '* VB Version - 24th January 2000                                    *
    '*********************************************************************
    Public Function AreaVenaContracta(ByVal Din As Double, ByVal Dout As Double, ByVal Angle As Double) As Double
        ' Area in m² = cc(σ)·π/4·(Dout/1000)², σ = (Dout/Din)² being the area ratio. Din 100, Dout
        ' 50: σ 0.25, cc ≈ 0.643, area ≈ 0.00126 m² against 0.00196 m² for the outlet.
        On Error GoTo ERR_HANDLER
        Dim Ratio As Double
        Dim sigma As Double
        Ratio = Dout / Din
        sigma = Ratio * Ratio
        AreaVenaContracta = cc(sigma, Angle) * 0.25 * PI * (0.001 * Dout) ^ 2

        Exit Function
ERR_HANDLER:
        Resume Next
    End Function
    ''' <summary>
    ''' Same cc in diameter form, still in mm: Dout·√cc, so 50 mm with cc 0.643 gives about 40.1 mm.
    ''' </summary>
    Public Function DiameterVenaContracta(ByVal Din As Double, ByVal Dout As Double, ByVal Angle As Double) As Double
        On Error GoTo ERR_HANDLER
        Dim Ratio As Double
        Dim sigma As Double
        Ratio = Dout / Din
        sigma = Ratio * Ratio
        DiameterVenaContracta = Dout * System.Math.Sqrt(cc(sigma, Angle))

        Exit Function
ERR_HANDLER:
        Resume Next
    End Function
    '******************************************************************************
    '* This function returns the vapour phase quality, in a 2-phase fitting       *
    '* VB Version 4th Feb 2000                                                    *
    '******************************************************************************
    Public Function PhaseMassFraction(ByRef Fluid As clsPhase, ByRef Phase As clsPhase) As Double
        ' Converts the phase's mole fraction to a mass fraction through molecular weights:
        ' Fraction 0.5, phase MolWt 20 and mixture MolWt 30 give 0.333. Exact 0 and 1
        ' short-circuit, so the mixture MolWt is not needed there.
        On Error Resume Next

        With Phase
            If .Fraction = 1 Then
                PhaseMassFraction = 1
            ElseIf .Fraction = 0 Then
                PhaseMassFraction = 0
            Else
                PhaseMassFraction = .Fraction * .MolWt / Fluid.MolWt
            End If
        End With
    End Function
    '******************************************************************************
    '* This function returns the vapour phase volume fraction, in a 2-phase       *
    '* fitting                                                                    *
    '* VB Version 4th Feb 2000                                                    *
    '******************************************************************************
    Private Function PhaseVolumeFraction(ByRef Fluid As clsPhase, ByRef Phase As clsPhase) As Double
        ' Phase molar-volume share over the mixture molar volume: (Fraction·MolWt/ρ) divided by
        ' MolWt/ρ of the whole fluid. Exact 0 and 1 short-circuit.
        On Error Resume Next
        Dim Rach As Double
        With Phase
            If .Fraction = 1 Then
                PhaseVolumeFraction = 1
            ElseIf .Fraction = 0 Then
                PhaseVolumeFraction = 0
            Else
                PhaseVolumeFraction = .Fraction * .MolWt / .density
                With Fluid
                    Rach = .MolWt / .density
                End With
                PhaseVolumeFraction = PhaseVolumeFraction / Rach
            End If
        End With
    End Function
    '*********************************************************************
    '* This function does the incompressible 2-phase throttling          *
    '* VB Version - 23th January 2000                                    *
    '*********************************************************************
    Public Function IncompInletPressureSizeChange(ByRef ObjName As String, ByVal AreaIn As Double, ByVal AreaOut As Double, ByVal Angle As Double, ByVal mass As Double, ByRef Fluid As clsPhase, ByRef Vapour As clsPhase, ByRef Liquid As clsPhase, ByVal Temp As Double, ByVal ObjVle As Integer, ByVal PresOut As Double, ByVal CheckChoke As Boolean, ByVal TwoPhase As Short, ByVal Incomp As Short, ByVal IncompTran As Double, ByVal Isothermal As Short, Optional ByVal Warn As Short = 0) As Double
        ' Incompressible-style inlet pressure for a size change. K comes from ExpansionK1 (inlet
        ' head), ContractionK1 (outlet head) or, for a contraction with Incomp 3, the Benedict
        ' routine. An outer loop runs the inner substitution with density re-flashed at each trial
        ' pressure and, if that fails in 50 passes, once more with density frozen at the incoming
        ' value; the result is then checked against the outlet stagnation pressure and the final
        ' states are copied back into Fluid, Vapour and Liquid.
        Dim K As Double
        On Error GoTo ERR_HANDLER

        Dim presadd As Double
        Dim DensIn As Double

        Dim mflux As Double
        Dim mfluxOut As Double
        Dim velmiddle As Double
        Dim ratio As Double
        Dim InvRatio As Double
        Dim ExpFlag As Boolean
        Dim BenedictStatus As Integer


        ' ************************ Conventional Calculations
        mflux = mass / (3600 * AreaIn)
        ' mflux and mfluxOut are mass fluxes in kg/(m²·s) at the inlet and outlet areas.
        mfluxOut = mass / (3600 * AreaOut)

        ratio = AreaOut / AreaIn
        InvRatio = 1 / ratio


        ' Work copy for the trial flashes; Fluid itself is overwritten only at the end.
        MyOtherWorkPhase(0).Copy(Fluid)

        If AreaOut > AreaIn Then
            K = ExpansionK1(AreaIn, AreaOut, Angle)
            ExpFlag = True
        Else
            If Incomp = 3 Then
                ' The Benedict routine receives the area ratio and the half angle in degrees:
                ' Angle π/2 rad becomes 45.
                BenedictStatus = modPrototypes.ContractionLossCoefficientBenedict(ratio, 0.5 * (180 * Angle / PI), K)
            Else
                K = ContractionK1(AreaIn, AreaOut, Angle)
            End If

            ExpFlag = False
        End If

        Dim VE As Double
        Dim startenth As Double
        Dim presOp As Double
        Dim htol As Double
        Dim htop As Double
        Dim HIT As Boolean
        Dim guesspres As Double
        Dim MFlash As Short
        Dim presOpG As Double
        Dim densG As Double
        Dim v0 As Double
        Dim velpresIN As Double
        Dim DeltaPv As Double
        Dim ob As Double
        Dim lpc As Double
        Dim g2 As Double
        Dim DeltaPG2 As Double
        Dim Liquidguessdensity As Double
        Dim DeltaPGL2 As Double
        Dim Closeenough As Boolean
        Dim presOutG As Double
        Dim presinrev As Double
        Dim j As Short

        'calculating of the dens, vel and enthalpy at stagnation point
        DensIn = Fluid.density 'density
        ' velmiddle is the outlet velocity at the incoming density, which InletPressureSizeChange
        ' supplies from its outlet flash; presOp is the outlet stagnation pressure on which the
        ' loss and inlet head are built.
        velmiddle = mfluxOut / DensIn  ' velocity
        presadd = 0.000005 * DensIn * velmiddle * velmiddle  ' the Velocity Energy

        startenth = StagnationEnthalpy(Fluid.Enthalpy, velmiddle, Fluid.MolWt)

        'these should be used as guesses...

        presOp = PresOut + presadd
        ' Limits for the damping below: 10% of PresOut at the bottom and 1000 at the top. With
        ' PresOut 10, a raw step from 10 to 0.5 moves only a tenth of the way, to 9.05.
        htol = 0.1 * PresOut 'need to watch for convergence rate here
        htop = 1000

        ' HIT false: each trial flashes for density; HIT true: density stays at DensIn, a strictly
        ' incompressible pass.
        HIT = False

        Do


            ' Every outer pass restarts from PresOut.
            presOpG = PresOut
            MFlash = 0

            Do
                MFlash = MFlash + 1

                guesspres = presOpG

                ' calculating of the dens, vel and enthalpy at outlet point
                If Not HIT Then
                    Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, guesspres, Temp, MyOtherWorkPhase(0), MyOtherWorkPhase(1), MyOtherWorkPhase(2), MyOtherWorkPhase(3), MyOtherWorkPhase(4))
                    densG = MyOtherWorkPhase(0).density
                Else
                    densG = DensIn
                End If
                VE = mflux / densG
                ' The inlet velocity is capped at Solver.MaxVelPossible.
                If VE > Solver.MaxVelPossible Then VE = Solver.MaxVelPossible

                'calculate velocity head.
                velpresIN = 0.000005 * densG * VE * VE


                ' Single-phase path, also taken when either phase density holds the -32767 marker.
                ' New inlet pressure = outlet stagnation + loss − inlet head; an expansion charges
                ' K to the inlet head at trial density, a contraction to the outlet head at the
                ' incoming density. Example: presOp 5.005, loss 0.04 and inlet head 0.02 give
                ' 5.025.
                If (TwoPhase = 0 Or Vapour.density = -32767 Or Liquid.density = -32767) Then
                    If ExpFlag = True Then
                        ' calculating of DeltaP (vapour)
                        DeltaPv = 0.000005 * K * densG * VE * VE
                    Else
                        DeltaPv = 0.000005 * K * DensIn * velmiddle * velmiddle
                    End If
                    '  calculating of the total pressure loss
                    presOpG = presOp + DeltaPv - velpresIN
                Else

                    ' Two-phase path: mass quality v0 and vapour volume fraction lpc feed
                    ' momentum-style multipliers g2 scaled by liquid density; the result is
                    ' PresOut plus the drop, without the stagnation terms of the single-phase
                    ' path.
                    v0 = PhaseMassFraction(Fluid, Vapour)
                    ob = 1 - v0
                    lpc = PhaseVolumeFraction(Fluid, Vapour)

                    If ExpFlag Then
                        g2 = v0 * v0 * Liquid.density / (lpc * Vapour.density) + ob * ob / (1 - lpc)
                        DeltaPG2 = 0.00001 * (K - 1 + 1 / (ratio * ratio)) * mflux * mflux * g2 / (2 * Liquid.density)
                        presOpG = PresOut + DeltaPG2
                    Else
                        Liquidguessdensity = Liquid.density / Vapour.density

                        g2 = ob ^ 2 * (1 + v0 / ob * (Liquidguessdensity + 1) + (v0 / ob) ^ 2 * Liquidguessdensity)
                        DeltaPGL2 = 0.00001 * (K + 1 - ratio * ratio) * mfluxOut * mfluxOut * g2 / (2 * Liquid.density)
                        presOpG = PresOut + DeltaPGL2
                    End If
                End If


                'dampen ...
                If presOpG < htol Then
                    ' A step that lands outside the limits is cut to a tenth of its length and
                    ' then clamped.
                    presOpG = guesspres + 0.1 * (presOpG - guesspres)
                    If presOpG < htol Then presOpG = htol
                ElseIf presOpG > htop Then
                    presOpG = guesspres + 0.1 * (presOpG - guesspres)
                    If presOpG > htop Then presOpG = htop
                End If


                Closeenough = False
                ' A relative change below PresTolUnitOps percent ends the inner loop; 50 passes is
                ' the cap.
                If System.Math.Abs(presOpG - guesspres) / guesspres < 0.01 * Solver.PresTolUnitOps Then Closeenough = True
            Loop Until MFlash = 50 Or Closeenough = True

            ' Only one retry: the first unconverged outer pass switches on frozen density, and any
            ' later exit keeps whatever the last pass produced.
            If Closeenough = False And HIT = False Then
                HIT = True
            Else
                Exit Do
            End If
        Loop

        ' Final clamps, with a warning when Warn is 1, as InletPressureSizeChange passes.
        If presOpG < htol Then
            presOpG = htol
            If Warn = 1 Then
                MessageUpdate(2, "Solver", "Suspicious Fittings Pressure Drop '" & ObjName & "'.")
            End If
        End If
        If presOpG > htop Then
            presOpG = htop
            If Warn = 1 Then
                MessageUpdate(2, "Solver", "Suspicious Fittings Pressure Drop '" & ObjName & "'.")
            End If
        End If
        ' calculating of the properties at outlet point
        Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, presOpG, Temp, MyOtherWorkPhase(0), MyOtherWorkPhase(1), MyOtherWorkPhase(2), MyOtherWorkPhase(3), MyOtherWorkPhase(4), Isothermal, mflux, startenth, False, False)
        ' With both trailing flags False, FlashToPressure is a plain PHFlash at presOpG, so its
        ' flux and stagnation-enthalpy arguments have no effect.
        densG = MyOtherWorkPhase(0).density
        VE = mflux / densG

        ' calculating of the total pressure at inlet
        presOutG = presOpG + 0.000005 * densG * VE ^ 2
        ' If the inlet total pressure comes out below the outlet stagnation pressure presOp, the
        ' inlet static pressure is re-solved as presOp minus the inlet head, up to 100 passes,
        ' leaving inlet and outlet total pressures equal. Convergence here uses PresTolUnitOps as
        ' a plain fraction, without the 0.01 factor.
        If presOutG < presOp Then
            presinrev = presOp - 0.000005 * densG * VE ^ 2
            j = 1
            Do
                Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, presOpG, Temp, MyOtherWorkPhase(0), MyOtherWorkPhase(1), MyOtherWorkPhase(2), MyOtherWorkPhase(3), MyOtherWorkPhase(4), Isothermal, mflux, startenth, False, False)

                ' calculating of the properties at outlet point

                densG = MyOtherWorkPhase(0).density
                VE = mflux / densG


                presOpG = presOp - 0.000005 * densG * VE ^ 2

                If System.Math.Abs((presOpG - presinrev) / presOpG) < Solver.PresTolUnitOps Then

                    Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, presOpG, Temp, MyOtherWorkPhase(0), MyOtherWorkPhase(1), MyOtherWorkPhase(2), MyOtherWorkPhase(3), MyOtherWorkPhase(4), Isothermal, mflux, startenth, False, False)
                    densG = MyOtherWorkPhase(0).density
                    VE = mflux / densG

                    '  calculating of the total pressure loss
                    presOpG = presOp - 0.000005 * densG * VE ^ 2

                    Exit Do
                End If
                presinrev = presOpG
                j = j + 1
            Loop Until j > 100

        End If


        IncompInletPressureSizeChange = presOpG

        ' Copy-back: the caller's Fluid, Vapour and Liquid now describe the inlet at presOpG,
        ' which InletPressureSizeChange relies on when it reads slot 0 afterwards.
        Fluid.Copy(MyOtherWorkPhase(0))
        Vapour.Copy(MyOtherWorkPhase(1))
        Liquid.Copy(MyOtherWorkPhase(4))

        Exit Function
ERR_HANDLER:
        Resume Next

    End Function
    '******************************************************************************
    '* This function does the compressible calculation on the basis of the        *
    '* two-phase compressibility model                                            *
    '*                                                                            *
    '* VB Version 3rd Feb 2000                                                    *
    '******************************************************************************
    Public Function CompInletPressureSizeChange(ByRef ObjName As String, ByVal AreaIn As Double, ByVal AreaOut As Double, ByVal Angle As Double, ByVal mass As Double, ByRef Fluid As clsPhase, ByRef Vapour As clsPhase, ByRef Liquid As clsPhase, ByVal Temp As Double, ByVal ObjVle As Integer, ByVal PresOut As Double, ByVal CheckChoke As Boolean, ByRef VelIn As Double, ByRef SonicIn As Double, ByRef DensityIn As Double, ByVal TwoPhase As Short, ByVal Incomp As Short, ByVal IncompTran As Double, ByVal Isothermal As Short, ByVal PresIncomp As Double, Optional ByVal DebugFlag As Integer = 0) As Double
        ' Compressible inlet pressure for a size change, found as the root of the
        ' CompressibleSizeChangeFunction residual. ConditionChoke at the outlet pressure and inlet
        ' area gates the work: if it returns False the routine falls through to BADBOY and returns
        ' PresIncomp. Otherwise a step-up search, secant iteration and, for expansions with a
        ' falling residual, a golden-section minimum search locate the pressure, which is then
        ' floored and checked against the outlet stagnation pressure.
        Dim ObsTwo As Boolean ' Obtuse or Acute Contraction  (Between Titushkin and Romanenko page 305)
        Dim Flow0 As Boolean
        Dim FluxIn As Double
        Dim MassFluxOut As Double
        Dim K As Short
        Dim Counter As Short
        Dim PressureIn As Double
        Dim PressIn As Double
        Dim RhoIn As Double
        Dim RhoOut As Double
        Dim VelOut As Double
        Dim v0 As Double
        Dim Gamma As Double
        Dim StartEnth As Double
        Dim Guess1 As Double
        Dim EndSquared As Double
        Dim RhoChoke As Double
        Dim chokedvel As Double
        Dim FirstEstimate As Double
        Dim SecondEstimate As Double
        Dim FirstResult As Double
        Dim Result As Double
        Dim RhoFirst As Double
        Dim ChokeSlope As Double
        Dim Mark As Boolean
        Dim SignChange As Boolean
        Dim PStart As Double
        Dim Pstar As Double
        Dim Y0 As Double
        Dim Y1 As Double
        Dim YHigh1 As Double
        Dim PressUp As Double
        Dim PressDown1 As Double
        Dim Delta As Double
        Dim UpDown As Double
        Dim UpMid As Double
        Dim upstreampressure As Double
        Dim Gold As Double
        Dim goldright As Double
        Dim a As Double
        Dim bfinish As Double
        Dim ax As Double
        Dim cx As Double
        Dim fax As Double
        Dim fbx As Double
        Dim Sure As Double
        Dim PresLast As Double

        Dim Fluidarr(SIMPSONCount - 1) As clsPhase
        On Error Resume Next
        InitPhases(Fluidarr)

        If (AreaOut > AreaIn) Then
            ObsTwo = True
        Else
            ObsTwo = False
        End If


        '''' AT THIS POINT ASSUME ALL VARIABLES ARE IN SI UNITS (m-N-K-kg-J-s-C etc.)

        '*********************** PRECALCULATION ************************

        MassFluxOut = mass / (3600 * AreaOut)

        ' RhoOut and VelOut use the density Fluid carries on entry.
        RhoOut = Fluid.density
        VelOut = (MassFluxOut / RhoOut)

        ' Below is calculation from thesis (Titushkin and Romanenko page 305)
        v0 = PhaseMassFraction(Fluid, Vapour)
        If (TwoPhase = 1) Then
            Gamma = VTP(1 / Vapour.density, 1 / Liquid.density, v0)
        Else
            Gamma = 1 / Fluid.density
        End If

        ' calculating of the inlet stagnation enthalpy
        StartEnth = StagnationEnthalpy(Fluid.Enthalpy, VelOut, Fluid.MolWt)

        ' Guess1 is the outlet stagnation pressure; the final check keeps the inlet total pressure
        ' from falling below it.
        Guess1 = PresOut + 0.000005 * RhoOut * VelOut ^ 2

        FluxIn = mass / (3600 * AreaIn)  'OK got FluxIn in Kg/(m^2.s)
        RhoIn = Fluid.density
        VelIn = (FluxIn / RhoIn)

        'set the array up
        Fluidarr(0).Copy(Fluid)

        Mark = False
        PressureIn = PresOut

        ' For an expansion, the value PressureIn holds after ConditionChoke is both the first
        ' estimate and a floor for the answer.
        Flow0 = ConditionChoke(ObjVle, Solver.Enthalpy, AreaIn, mass, PressureIn, Temp, Fluid, RhoChoke, SonicIn, chokedvel, -1, DebugFlag)

        If Flow0 = True Then

            If (ObsTwo = True) Then
                FirstEstimate = PressureIn
            Else
                ' Contractions start a hair above the outlet pressure.
                FirstEstimate = PresOut + 0.000001
            End If

            ' Residuals at the first estimate and 1% above it give a slope. RhoIn is written by
            ' the callee only on its single-phase expansion branch, so a lower density after the
            ' higher pressure triggers the warning.
            CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, FirstEstimate, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, FirstResult)
            RhoFirst = RhoIn
            SecondEstimate = 1.01 * FirstEstimate
            CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, SecondEstimate, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, Result)
            ChokeSlope = (Result - FirstResult) / (SecondEstimate - FirstEstimate)

            If (RhoIn < RhoFirst) Then
                MessageUpdate(2, "Solver", "Suspicious Compressible Fittings Density Behaviour For '" & ObjName & "'.")
            End If

            ' A search is needed when the residual is non-positive, when it is positive but
            ' falling, or for any contraction; a positive, non-falling residual on an expansion is
            ' accepted at the first estimate.
            If (FirstResult > 0 And ChokeSlope < 0) Or FirstResult <= 0 Or ObsTwo = False Then

                ' Step the pressure up as PresOut·1.1^K, from 1.1 to about 10.8 times PresOut over
                ' 25 steps, until the residual changes sign against FirstResult; no sign change
                ' sends control to BADBOY.
                If FirstResult <= 0 Or ObsTwo = False Then
                    'do a step up looking for change in sign of the residual

                    PStart = FirstEstimate
                    SignChange = False
                    For K = 1 To 25
                        Pstar = PresOut * (1.1 ^ K)
                        CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, Pstar, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, Result)
                        If FirstResult * Result <= 0 Then
                            SignChange = True
                            Exit For
                        End If
                    Next

                    ' Check for no sign change
                    If SignChange = False Then
                        GoTo BADBOY
                    End If

                    ' The pair is ordered so PressDown1 holds the point whose residual Y0 is
                    ' nearer zero, the secant's starting point.
                    Y1 = FirstResult
                    Y0 = Result

                    'check which entry is closest to zero and call it Y0

                    If (System.Math.Abs(Y1) < System.Math.Abs(Y0)) Then

                        PressDown1 = PStart
                        PressUp = Pstar
                        YHigh1 = Y1
                        Y1 = Y0
                        Y0 = YHigh1

                    Else

                        PressUp = PStart
                        PressDown1 = Pstar

                    End If

                    'Now do the secant search
                    For Counter = 1 To 100
                        ' Secant step from the two latest points; a step that would reach or pass
                        ' PStart is cut to land exactly on it, keeping the search at or above the
                        ' starting pressure. Stops when the step is under PresTolUnitOps percent
                        ' of the pressure, or after 100 steps with the last point kept.
                        Delta = (PressUp - PressDown1) * Y0 / (Y0 - Y1)
                        If (PressDown1 + Delta <= PStart) Then
                            Delta = PStart - PressDown1
                        End If
                        PressUp = PressDown1
                        Y1 = Y0
                        PressDown1 = PressDown1 + Delta
                        CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, PressDown1, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, Y0)

                        If (System.Math.Abs(Delta / PressDown1) < Solver.PresTolUnitOps * 0.01) Then
                            Mark = True
                            Exit For
                        End If
                    Next

                    PressIn = PressDown1

                Else  ' Have valid up going derivative at first estimate.

                    ' Positive but falling residual on an expansion: look upward for a pressure
                    ' whose residual exceeds the one at SecondEstimate, so that a minimum lies in
                    ' between; none within 25 steps sends control to BADBOY.
                    UpDown = FirstEstimate
                    UpMid = SecondEstimate
                    SignChange = False

                    'loop rather than assume a factor
                    For K = 1 To 25
                        upstreampressure = PresOut * (1.1 ^ K)

                        CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, upstreampressure, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, FirstResult)

                        If FirstResult > Result Then  ' Have found the upstream
                            SignChange = True
                            Exit For
                        End If
                    Next

                    ' if no valid upstream pressure do incompressible
                    If SignChange = False Then GoTo BADBOY

                    ''''''GOLDEN SECTION SEARCH

                    Gold = 0.61803399
                    ' Golden-section minimisation of the residual between FirstEstimate and that
                    ' upstream pressure; ax and cx are the interior points, the new one placed in
                    ' the larger sub-interval beside SecondEstimate. Each pass keeps the side with
                    ' the lower residual.
                    goldright = 1 - Gold

                    a = UpDown
                    bfinish = upstreampressure
                    If System.Math.Abs(upstreampressure - UpMid) > System.Math.Abs(UpMid - UpDown) Then
                        ax = UpMid
                        cx = UpMid + goldright * (upstreampressure - UpMid)
                    Else
                        cx = UpMid
                        ax = UpMid - goldright * (UpMid - UpDown)
                    End If

                    CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, ax, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, fax)
                    CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, cx, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, fbx)

                    K = 0
                    ' Stops when the bracket is narrower than 0.00001 of |ax|+|cx|, or after 100
                    ' passes, which is treated as failure.
                    Do While System.Math.Abs(bfinish - a) > 0.00001 * (System.Math.Abs(ax) + System.Math.Abs(cx)) And K < 100
                        If (fbx < fax) Then
                            a = ax
                            ax = cx
                            cx = Gold * ax + goldright * bfinish
                            fax = fbx
                            CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, cx, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, fbx)

                        Else
                            bfinish = cx
                            cx = ax
                            ax = Gold * cx + goldright * a
                            fbx = fax
                            CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, ax, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, fax)

                        End If
                        K = K + 1
                    Loop

                    If fax < fbx Then
                        PressIn = ax
                        Sure = fax
                    Else
                        PressIn = cx
                        Sure = fbx
                    End If

                    If (K = 100) Then
                        GoTo BADBOY
                    End If

                    ' A minimum at or above zero means the residual does not cross zero there, so
                    ' the minimising pressure is accepted; a negative minimum brackets a root with
                    ' FirstEstimate, which the same secant search then refines.
                    If (Sure >= 0) Then
                        Mark = True
                    Else
                        PStart = FirstEstimate
                        Y1 = FirstResult
                        Pstar = PressIn
                        Y0 = Sure

                        If (System.Math.Abs(Y1) < System.Math.Abs(Y0)) Then

                            PressDown1 = PStart
                            PressUp = Pstar
                            YHigh1 = Y1
                            Y1 = Y0
                            Y0 = YHigh1

                        Else

                            PressUp = PStart
                            PressDown1 = Pstar

                        End If

                        For Counter = 1 To 100
                            Delta = (PressUp - PressDown1) * Y0 / (Y0 - Y1)
                            If (PressDown1 + Delta <= PStart) Then
                                Delta = PStart - PressDown1
                            End If
                            PressUp = PressDown1
                            Y1 = Y0
                            PressDown1 = PressDown1 + Delta
                            CompressibleSizeChangeFunction(ObjName, ObjVle, Fluid, Temp, PressDown1, FluxIn, RhoIn, PresOut, RhoOut, MassFluxOut, Gamma, ObsTwo, AreaIn, AreaOut, Angle, TwoPhase, Isothermal, Y0)

                            If (System.Math.Abs(Delta / PressDown1) < Solver.PresTolUnitOps * 0.01) Then
                                Mark = True
                                Exit For
                            End If
                        Next

                        PressIn = PressDown1
                    End If

                End If

            Else
                PressIn = PressureIn
                Mark = True
            End If

            ' For expansions the answer may not fall below the ConditionChoke pressure.
            If Mark Then
                If (ObsTwo = True) Then
                    If (PressIn < PressureIn) Then
                        PressIn = PressureIn
                    End If
                End If
            End If

            If PressIn < 0.1 Then  ' sanity check
                PressIn = 0.1      '  10kPa as an absolute minimum  ( cavitation of water at this pressure )
                MessageUpdate(2, "Solver", "Suspicious Compressible Fittings Density Behaviour For '" & ObjName & "'. Set To 0.1 bar abs")
            End If


            ' Final state at PressIn; DensityIn and VelIn from it are the outputs unless the
            ' stagnation check below revises them.
            Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, PressIn, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, FluxIn, StartEnth, False, False)

            DensityIn = Fluidarr(0).density
            VelIn = FluxIn / DensityIn
            EndSquared = PressIn + 0.000005 * DensityIn * VelIn ^ 2
            ' If the inlet total pressure is below Guess1, the inlet static pressure is re-solved
            ' as Guess1 minus the inlet head, up to 100 passes, with PresTolUnitOps used as a
            ' plain fraction.
            If EndSquared < Guess1 Then
                PresLast = Guess1 - 0.000005 * DensityIn * VelIn ^ 2
                K = 1
                Do
                    Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, PressIn, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, FluxIn, StartEnth, False, False)
                    DensityIn = Fluidarr(0).density
                    VelIn = FluxIn / DensityIn
                    PressIn = Guess1 - 0.000005 * DensityIn * VelIn ^ 2

                    If System.Math.Abs((PressIn - PresLast) / PressIn) < Solver.PresTolUnitOps Then
                        Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, PressIn, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, FluxIn, StartEnth, False, False)
                        DensityIn = Fluidarr(0).density
                        VelIn = FluxIn / DensityIn
                        PressIn = Guess1 - 0.000005 * DensityIn * VelIn ^ 2
                        Exit Do
                    End If
                    PresLast = PressIn
                    K = K + 1
                Loop While K <= 100
            End If

            CompInletPressureSizeChange = PressIn
            Exit Function
        End If

        'If no result is obtained in the generalised compressible routine then revert to the incompressible one.

BADBOY:

        ' Fallback: report, then return PresIncomp with density, velocity and sonic speed
        ' evaluated there, so outputs still match the returned pressure.
        MessageUpdate(2, "Solver", "Compressible Fittings Pressure Drop Failure For '" & ObjName & "'. Revert To Incompressible")
        Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, PresIncomp, Temp, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, FluxIn, StartEnth, False, False)
        DensityIn = Fluidarr(0).density
        VelIn = FluxIn / DensityIn

        Call SpeedOfSound(ObjVle, Solver.Enthalpy, PresIncomp, Temp, -32767, Fluidarr(0), SonicIn)

        CompInletPressureSizeChange = PresIncomp
    End Function
    '******************************************************************************
    '* This function returns the momentum residual for a compressible fitting    *
    '* It does both expansion and compression modes.                             *
    '* VB Version 1st Feb 2000                                                   *
    '******************************************************************************
    Public Sub CompressibleSizeChangeFunction(ByRef ObjName As String, ByVal ObjVle As Integer, ByRef Fluid As clsPhase, ByVal TempIn As Double, ByVal PresIn As Double, ByVal fluxIn As Double, ByRef RhoIn As Double, ByVal PresOut As Double, ByVal RhoOut As Double, ByVal fluxOut As Double, ByVal Ve2 As Double, ByVal Expansion As Boolean, ByVal AreaIn As Double, ByVal AreaOut As Double, ByVal Angle As Double, ByVal TwoPhase As Short, ByVal Isothermal As Short, ByRef value As Double)
        ' Residual for CompInletPressureSizeChange, returned in value and zero at the inlet
        ' pressure that satisfies the balance. Single-phase expansions use a momentum balance in
        ' Pa, single-phase contractions integrate specific volume over pressure with SIMPSON and
        ' subtract the kinetic-energy change, and two-phase cases do the same with VTP specific
        ' volumes, the contraction one in dimensionless form. Ve2 arrives by value and is
        ' recomputed from the outlet flash; RhoIn is written back only by the single-phase
        ' expansion.
        Dim Iloop As Integer
        Dim integral As Double
        Dim DeltaP As Double
        Dim MomentumTerm As Double
        Dim AreaRatio As Double
        Dim SpecVolIn As Double
        Dim QualityIn As Double
        Dim QualityOut As Double
        Dim ra(SIMPSONCount - 1) As Double
        Dim Xm(SIMPSONCount - 1) As Double
        Dim A3(SIMPSONCount - 1) As Double
        Dim A2(SIMPSONCount - 1) As Double
        Dim A1(SIMPSONCount - 1) As Double
        On Error Resume Next
        Dim Deltax As Double
        Dim VolRatio As Double
        Dim NPoints As Short
        Dim EndSquarred As Double
        Dim VelOut As Double

        Dim Fluidarr(SIMPSONCount - 1) As clsPhase

        InitPhases(Fluidarr)
        ' Local phases, so residual evaluations leave the shared work arrays alone.
        Fluidarr(0).Copy(Fluid)

        ' set the end pressure
        Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, PresOut, TempIn, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, -32767, -32767, False, False)

        If TwoPhase = 0 Or Fluidarr(1).density = -32767 Or Fluidarr(4).density = -32767 Then
            Ve2 = 1 / Fluidarr(0).density
        Else
            QualityOut = PhaseMassFraction(Fluidarr(0), Fluidarr(1))
            Ve2 = VTP(1 / Fluidarr(1).density, 1 / Fluidarr(4).density, QualityOut)
        End If

        VelOut = (fluxOut / Fluidarr(0).density)
        ' calculating of the output stagnation enthalpy from known gas flux value
        EndSquarred = StagnationEnthalpy(Fluidarr(0).Enthalpy, VelOut, Fluidarr(0).MolWt)

        ' Point 4 of the five-point grid is the outlet; points 0–3 are filled by the contraction
        ' branches.
        NPoints = 4
        ra(NPoints) = PresOut
        A2(NPoints) = Fluidarr(0).density
        A1(NPoints) = Ve2

        If TwoPhase = 0 Or Fluidarr(1).density = -32767 Or Fluidarr(4).density = -32767 Then
            If Expansion Then
                Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, PresIn, TempIn, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, fluxIn, EndSquarred, False, False)
                RhoIn = Fluidarr(0).density

                ' Pressure difference in Pa minus G²/(ρin·AR)·(ρin/(ρout·AR) − 1). Example: G 100
                ' kg/(m²·s), ρin = ρout = 10 and AR 2 give a term of 10000/20·(0.5 − 1) = −250 Pa,
                ' so the residual is ΔP + 250.
                DeltaP = (PresIn - PresOut) * 100000
                AreaRatio = AreaOut / AreaIn
                MomentumTerm = fluxIn * fluxIn / (RhoIn * AreaRatio) * (RhoIn / (RhoOut * AreaRatio) - 1)
                value = DeltaP - MomentumTerm
            Else
                ' Equal pressures give a zero integral without flashing.
                If Not PresIn = PresOut Then
                    ' Four equal steps from PresIn down to PresOut; the descending grid makes the
                    ' integral negative for a pressure drop, so at the root it cancels the
                    ' kinetic-energy gain 0.5·(u_out² − u_in²).
                    Deltax = (PresIn - PresOut) / NPoints
                    For Iloop = 0 To NPoints - 1
                        ra(Iloop) = PresIn - Iloop * Deltax
                        Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, ra(Iloop), TempIn, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, fluxIn, EndSquarred, False, False)
                        A2(Iloop) = Fluidarr(0).density
                        A1(Iloop) = 1 / A2(Iloop)

                        If Iloop = 0 Then SpecVolIn = A1(Iloop)

                    Next Iloop

                    ' N = 5 integrates points 0 to 4 as two three-point panels.
                    SIMPSON(SIMPSONCount, ra, A1, integral)
                Else

                    integral = 0

                End If

                ' Velocities come from the inlet and outlet fluxes at their grid densities; the
                ' integral is scaled from bar·m³/kg to J/kg.
                MomentumTerm = 0.5 * ((fluxIn / A2(0)) ^ 2 - (fluxOut / A2(NPoints)) ^ 2)
                DeltaP = integral * 100000
                value = DeltaP - MomentumTerm
            End If
        Else
            ' Two-phase expansion: the same momentum form with VTP specific volumes in place of
            ' 1/ρ.
            If Expansion Then
                Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, PresIn, TempIn, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, fluxIn, EndSquarred, False, False)
                QualityIn = PhaseMassFraction(Fluidarr(0), Fluidarr(1))
                SpecVolIn = VTP(1 / Fluidarr(1).density, 1 / Fluidarr(4).density, QualityIn)

                DeltaP = (PresIn - PresOut) * 100000
                AreaRatio = AreaOut / AreaIn
                MomentumTerm = fluxIn * fluxIn / AreaRatio * (Ve2 / AreaRatio - SpecVolIn)
                value = DeltaP - MomentumTerm
            Else
                Deltax = (PresIn - PresOut) / NPoints
                For Iloop = 0 To NPoints - 1
                    ra(Iloop) = PresIn - Iloop * Deltax
                    Call FlashToPressure(ObjName, ObjVle, Solver.Enthalpy, ra(Iloop), TempIn, Fluidarr(0), Fluidarr(1), Fluidarr(2), Fluidarr(3), Fluidarr(4), Isothermal, fluxIn, EndSquarred, False, False)
                    A2(Iloop) = Fluidarr(0).density
                    A1(Iloop) = VTP(1 / Fluidarr(1).density, 1 / Fluidarr(4).density, PhaseMassFraction(Fluidarr(0), Fluidarr(1)))

                    If Iloop = 0 Then SpecVolIn = A1(Iloop)
                Next Iloop

                ' Two-phase contraction in dimensionless form: pressure over PresIn and volume
                ' over the inlet volume; the residual is the momentum term minus the integral.
                For Iloop = 0 To NPoints
                    Xm(Iloop) = ra(Iloop) / PresIn
                    A3(Iloop) = A1(Iloop) / SpecVolIn
                Next Iloop

                SIMPSON(SIMPSONCount, Xm, A3, integral)

                DeltaP = integral
                VolRatio = Ve2 / SpecVolIn
                AreaRatio = AreaOut / AreaIn
                MomentumTerm = fluxIn * fluxIn * SpecVolIn / (2 * PresIn * 100000) * (1 - VolRatio * VolRatio / (AreaRatio * AreaRatio))
                value = MomentumTerm - integral
            End If
        End If

        ' DebugLevel 753 logs each contraction residual through MessageUpdate.
        If DebugLevel = 753 And Not Expansion Then

            MessageUpdate(2, "Sizing", "Name = " & ObjName & " : PresIn = " & String.Format("{0:0.00000}", PresIn) & " : TempIn = " & String.Format("{0:0.0000}", TempIn) & " : Value = " & String.Format("{0:0.000e+000}", value) & " : Integral = " & String.Format("{0:0.000e+000}", integral))

        End If

    End Sub
    '*********************************************************************
    '* This function calculates the Miller fitting inlet pressure given  *
    '* an estimate of the inlet pressure - This is the error function    *
    '* of the root extraction.                                           *
    '* vb Version - 19th January 2000                                    *
    '*********************************************************************
    Private Function MillerFunction(ByRef ObjName As String, ByRef Inlet As MillerEnd, ByRef Outlet As MillerEnd, ByVal Mode As Short, ByVal k As Double, ByVal ObjVle As Integer, ByVal Isothermal As Short, Optional ByRef MaxVel As Double = -32767) As Double
        ' Energy residual in Pa: (½ρv² + 10⁵p) at the inlet minus the same at the outlet, minus
        ' the loss ½Kρv² on the outlet head for Mode 0 or the inlet head otherwise; zero at the
        ' correct inlet pressure. Inlet.Fluid is flashed in place at Inlet.Pressure with
        ' MyWorkPhase slots 1–4 as scratch, and density and velocity are stored back into Inlet.
        On Error GoTo ERR_HANDLER

        Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, Inlet.Pressure, Inlet.Temperature, Inlet.Fluid, MyWorkPhase(1), MyWorkPhase(2), MyWorkPhase(3), MyWorkPhase(4))

        Inlet.density = Inlet.Fluid.density
        Inlet.Velocity = Inlet.MassFlow / (3600 * Inlet.density * Inlet.Area)

        ' A MaxVel other than the marker caps the inlet velocity before the balance.
        If Not (MaxVel = -32767) Then
            If Inlet.Velocity > MaxVel Then Inlet.Velocity = MaxVel
        End If

        If Mode = 0 Then
            'calculating turbulence creation function
            MillerFunction = 0.5 * Inlet.density * Inlet.Velocity * Inlet.Velocity + 100000 * Inlet.Pressure - ( _
                                0.5 * Outlet.density * Outlet.Velocity * Outlet.Velocity + 100000 * Outlet.Pressure) _
                                - 0.5 * k * Outlet.density * Outlet.Velocity * Outlet.Velocity
        Else
            'calculating vortex production function
            MillerFunction = 0.5 * Inlet.density * Inlet.Velocity * Inlet.Velocity + 100000 * Inlet.Pressure - ( _
            0.5 * Outlet.density * Outlet.Velocity * Outlet.Velocity + 100000 * Outlet.Pressure) _
            - 0.5 * k * Inlet.density * Inlet.Velocity * Inlet.Velocity
        End If
        Exit Function
ERR_HANDLER:
        Resume Next
    End Function
    '*********************************************************************
    '* This function calculates the Miller fitting inlet pressure given  *
    '* an estimate of the inlet pressure                                 *
    '* vb Version - 19th January 2000                                    *
    '*********************************************************************
    Private Function NewMillerPressure(ByRef ObjName As String, ByRef Inlet As MillerEnd, ByRef Outlet As MillerEnd, ByVal Mode As Short, ByVal k As Double, ByVal ObjVle As Integer, ByVal Isothermal As Short, Optional ByVal MaxVel As Double = -32767) As Double
        ' The same balance solved for the inlet pressure in bar with the inlet velocity fixed at
        ' the current guess, giving the next iterate. Example Mode 1, K 0.5, outlet ρv² 1000,
        ' inlet ρv² 4000, outlet 5 bar: 5 + 0.000005·(1000 − 4000 + 2000) = 4.995 bar.
        On Error GoTo ERR_HANDLER

        Call PHFlash(ObjName, ObjVle, Solver.Enthalpy, Inlet.Pressure, Inlet.Temperature, Inlet.Fluid, MyWorkPhase(1), MyWorkPhase(2), MyWorkPhase(3), MyWorkPhase(4))

        Inlet.density = Inlet.Fluid.density
        Inlet.Velocity = Inlet.MassFlow / (3600 * Inlet.density * Inlet.Area)

        If Not (MaxVel = -32767) Then
            If Inlet.Velocity > MaxVel Then Inlet.Velocity = MaxVel
        End If

        If Mode = 0 Then
            'calculating turbulence creation function
            NewMillerPressure = Outlet.Pressure + 0.000005 * _
                (Outlet.density * Outlet.Velocity * Outlet.Velocity - Inlet.density _
                * Inlet.Velocity * Inlet.Velocity + _
                Outlet.density * Outlet.Velocity * Outlet.Velocity * k)
        Else
            'calculating vortex production function
            NewMillerPressure = Outlet.Pressure + 0.000005 * ( _
                Outlet.density * Outlet.Velocity * Outlet.Velocity - Inlet.density * Inlet.Velocity * Inlet.Velocity + _
                Inlet.density * Inlet.Velocity * Inlet.Velocity * k)
        End If
        Exit Function
ERR_HANDLER:
        Resume Next
    End Function
    '*********************************************************************
    '* This routine initialises the module and sets up the clsPhase      *
    '* objects                                                           *
    '* VB Version - 19th January 2000                                    *
    '*********************************************************************
    Public Sub Initialise()
        ' Creates fresh clsPhase objects in both shared arrays; must run before
        ' InletPressureSizeChange, its sub-solvers or the Miller routines use them.
        On Error Resume Next
        Dim I As Short

        For I = 0 To SIMPSONCount - 1
            MyWorkPhase(I) = New clsPhase
            MyOtherWorkPhase(I) = New clsPhase
        Next
    End Sub

    '*********************************************************************
    '* This routine finishes the work of the module - it sets the global *
    '* clsPhase objects to nothing                                       *
    '* VB Version - 19th January 2000                                    *
    '*********************************************************************
    Public Sub Terminate()
        ' Releases the shared arrays' objects; the routines that use them need Initialise again
        ' before the next call.
        On Error Resume Next
        Dim I As Short
        For I = 0 To SIMPSONCount - 1
            MyWorkPhase(I) = Nothing
            MyOtherWorkPhase(I) = Nothing
        Next
    End Sub
    '******************************************************************************
    '* This function implements the numerical integration for the                 *
    '* Compressible Fitting Calculation Sequence                                  *
    '*                                                                            *
    '* VB Version 7th Feb 2000                                                    *
    '******************************************************************************
    Private Sub SIMPSON(ByVal N As Short, ByRef x() As Double, ByRef Y() As Double, ByRef sum As Double)
        ' Integrates Y over x in three-point panels, so with N odd every point is used; N = 5
        ' covers points 0–4. Each panel adds the integral of the straight line from its first
        ' point with the first gradient, plus a correction from the change in gradient, which
        ' together are exact for a quadratic. Example x 0,1,2 and y 0,1,4: 2 + 0.667 = 8/3. A
        ' descending x grid gives a negative result for positive Y.
        On Error Resume Next
        Dim K As Short
        Dim lowx As Double
        Dim lowy As Double
        Dim Midx As Double
        Dim Midy As Double
        Dim Highx As Double
        Dim Highy As Double
        Dim Last As Short
        Dim mlow As Double
        Dim mhigh As Double
        Dim saux As Double
        Dim DIFF As Double
        Dim HL As Double
        Dim dum1 As Double
        Dim dum2 As Double

        ' Highx and Highy carry the end of one panel into the start of the next.
        Highx = x(0)
        Highy = Y(0)
        sum = 0
        Last = N - 2

        For K = 0 To Last - 1 Step 2

            lowx = Highx
            lowy = Highy
            Midx = x(K + 1)
            Midy = Y(K + 1)
            Highx = x(K + 2)
            Highy = Y(K + 2)

            'The gradients
            mlow = (Midy - lowy) / (Midx - lowx)
            mhigh = (Highy - Midy) / (Highx - Midx)

            'The difference in gradients
            DIFF = mhigh - mlow

            HL = Highx - lowx

            ' dum1 is the line through the first point with gradient mlow, integrated over the
            ' panel width HL.
            dum1 = HL * (lowy + 0.5 * HL * mlow)
            dum2 = (2 * Highx ^ 2 - lowx * Highx + 3 * lowx * Midx - lowx ^ 2 - 3 * Midx * Highx) * DIFF / 6

            ' The linear interval then - quadratic extensions
            ' a2x2 + a1x + a0

            saux = dum1 + dum2

            sum = sum + saux

        Next K


    End Sub

    '************************************************************************
    '* This function returns the contraction coefficient of the            *
    '* vena contracta.                                                      *
    '* VB Version - 23th January 1999                                       *
    '************************************************************************
    Private Function cc(ByVal Sigma As Double, ByVal Angle As Double) As Double
        ' Contraction coefficient from the area ratio σ: 1 at σ = 1, 1/(1+√0.41) ≈ 0.610 at σ = 0,
        ' and ≈ 0.643 at σ = 0.25.
        cc = 1 / (1 + System.Math.Sqrt(0.41 * (1 - Sigma)))
    End Function
    '******************************************************************************
    '* This routine flashes the fluid to a given pressure, optionally based on    *
    '* the stagnation enthalpy                                                    *
    '*                                                                            *
    '* VB Version 5th Jan 2000                                                    *
    '******************************************************************************
    Private Sub FlashToPressure(ByRef ObjName As String, ByRef vle As Integer, ByRef Enthalpy As Integer, ByRef Pres As Double, ByRef Temp As Double, ByRef PhaseF As clsPhase, ByRef PhaseV As clsPhase, ByRef PhaseL As clsPhase, ByRef PhaseW As clsPhase, ByRef PhaseM As clsPhase, ByRef Isothermal As Short, ByRef Flux As Double, ByRef stagenth As Double, Optional ByRef UseStagEnth As Boolean = False, Optional ByRef Iterate As Boolean = False)
        ' Three modes. Iterate: up to 25 passes setting the enthalpy to stagnation enthalpy minus
        ' the kinetic energy at Flux over the current density and re-flashing until density
        ' changes by less than PresTolUnitOps as a fraction. UseStagEnth alone: one such
        ' correction and flash. Neither: a plain PHFlash, which is how every call in this module
        ' uses it, so Flux and stagenth have no effect there.
        On Error Resume Next
        Dim Densx As Double
        Dim Densy As Double
        Dim vofluxx As Double

        Dim J As Short

        If Iterate Then
            Densy = PhaseF.density
            For J = 1 To 25
                vofluxx = Flux / Densy
                PhaseF.Enthalpy = FluidEnthalpy(stagenth, vofluxx, PhaseF.MolWt)
                Call PHFlash(ObjName, vle, Enthalpy, Pres, Temp, PhaseF, PhaseV, PhaseL, PhaseW, PhaseM)

                Densx = PhaseF.density

                'end loop if close enough
                If System.Math.Abs((Densx - Densy) / Densx) < Solver.PresTolUnitOps Then Exit For

                Densy = Densx
            Next J
        Else

            If UseStagEnth = False Then
                Call PHFlash(ObjName, vle, Enthalpy, Pres, Temp, PhaseF, PhaseV, PhaseL, PhaseW, PhaseM)
            Else
                vofluxx = Flux / PhaseF.density
                PhaseF.Enthalpy = FluidEnthalpy(stagenth, vofluxx, PhaseF.MolWt)

                Call PHFlash(ObjName, vle, Enthalpy, Pres, Temp, PhaseF, PhaseV, PhaseL, PhaseW, PhaseM)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds the kinetic energy 0.0005·v²·MolWt, that is ½v² in J/kg times MolWt/1000, which gives
    ''' J/mol with MolWt in g/mol: 20 m/s and MolWt 18 add 3.6. FluidEnthalpy is its exact inverse.
    ''' </summary>
    Public Function StagnationEnthalpy(ByVal FluidEnthalpy As Double, ByVal Velocity As Double, ByVal MolWt As Double) As Double
        On Error Resume Next

        Dim Stagcorrection As Double  ' Enthalpy and Stagnation Enthalpy in J/mol and J/mol/m/s^2
        Stagcorrection = 0.0005 * Velocity * Velocity * MolWt
        StagnationEnthalpy = FluidEnthalpy + Stagcorrection
    End Function
    ''' <summary>
    ''' Inverse of StagnationEnthalpy: subtracts the same 0.0005·v²·MolWt.
    ''' </summary>
    Public Function FluidEnthalpy(ByVal StagnationEnthalpy As Double, ByVal Velocity As Double, ByVal MolWt As Double) As Double
        On Error Resume Next

        Dim Stagcorrection As Double  ' Enthalpy and Stagnation Enthalpy in J/mol and J/mol/m/s^2

        Stagcorrection = 0.0005 * Velocity * Velocity * MolWt
        FluidEnthalpy = StagnationEnthalpy - Stagcorrection
    End Function
    '*******************************************************************
    '* This function returns the critical droplet velocity              *
    '* Only VB version - 13th May 2004                                   *
    '*******************************************************************
    Public Function UcCalc(rhoV As Double, rhoL As Double, Ddrop As Double, c As Double) As Double
        ' Ddrop is converted from mm to m; the result is 1.15·√(g·d·(ρL−ρV)/(ρV·c)) with g 9.8, so
        ' a larger c lowers the velocity.
        On Error Resume Next
        Dim g As Double
        Dim d As Double

        g = 9.8
        d = Ddrop / 1000
        UcCalc = 1.15 * System.Math.Sqrt(g * d * (rhoL - rhoV) / rhoV / c)
    End Function
    Public Function Ccalc(cRe2 As Double) As Double
        On Error Resume Next
        Dim C5 As Double = 0.00111631769483847
        Dim C4 As Double = -0.0194296376463733
        Dim C3 As Double = 0.122450895000837
        Dim C2 As Double = -0.251031577471897
        Dim C1 As Double = -0.639427054415641
        Dim C0 As Double = 2.56985001698548
        Dim x As Double
        ' The fit works in log10(cRe2) and is then exponentiated, so the result is positive; cRe2
        ' must be positive for the logarithm.
        x = modIface.Log10(cRe2)   'here is the difference between slug and bubble flows .
        Ccalc = C5 * x ^ 5 + C4 * x ^ 4 + C3 * x ^ 3 + C2 * x ^ 2 + C1 * x + C0
        Ccalc = System.Math.Exp(Ccalc)    'fitted model which ranges from 50000 < cRe2 < 2.e07
    End Function
    Public Function cRe2calc(rhoV As Double, rhoL As Double, Ddrop As Double, ByVal mu As Double) As Double
        On Error Resume Next
        Dim d As Double

        ' Droplet diameter from mm to m; the value is cubic in that diameter, so doubling Ddrop
        ' multiplies it by 8.
        d = Ddrop / 1000
        cRe2calc = 13000000# * rhoV * d ^ 3 * (rhoL - rhoV) / mu ^ 2
    End Function
    '*******************************************************************
    '* This function calculates a liquid level from the pipe diam.       *
    '* and a corresponding area of the flow.                             *
    '* The bisection method algorithm is used                            *
    '*                                                                   *
    '*******************************************************************
    Public Function height(ByVal d As Double, Area As Double) As Double
        ' Bisection for the liquid depth in a circle of diameter d whose lower segment has the
        ' given Area. The segment area for depth h is πR²/2 + R²(asin(h/R−1) +
        ' ½sin(2·asin(h/R−1))), running from 0 at h = 0 to πR² at h = d, so the residual starts at
        ' Area and ends at Area − πR².
        Dim i As Short
        Const EPSS As Double = 1.0E-11 'available Precision
        Const JMAXS As Short = 100 'Number of iterations
        Dim av As Double
        Dim alo As Double
        Dim ahi As Double
        Dim flo As Double
        Dim fhi As Double
        Dim fmid As Double
        Dim R As Double
        Dim S As Double
        Dim dlim As Boolean
        R = d / 2
        height = -32767
        S = System.Math.PI
        ' Areas within 1e-11 of the circle area of empty or full return 0 or d directly.
        If System.Math.Abs(Area) <= EPSS * S * R ^ 2 Then
            height = 0
        Else
            If System.Math.Abs(Area - S * R ^ 2) <= EPSS * S * R ^ 2 Then
                height = d
            Else
                'find from the Low difference
                alo = 0
                flo = Area - S * R ^ 2 / 2 - R ^ 2 * (modIface.ASin(alo / R - 1) + 0.5 * System.Math.Sin(2 * modIface.ASin(alo / R - 1)))
                ahi = d
                fhi = Area - S * R ^ 2 / 2 - R ^ 2 * (modIface.ASin(ahi / R - 1) + 0.5 * System.Math.Sin(2 * modIface.ASin(ahi / R - 1)))
                dlim = False
                ' Up to 100 halvings; the result is set only when the residual at a midpoint drops
                ' below EPSS·πR², otherwise the -32767 marker set at the start is returned. Half
                ' the circle area lands on h = R at the first midpoint.
                For i = 1 To JMAXS
                    av = (alo + ahi) / 2
                    fmid = Area - S * R ^ 2 / 2 - R ^ 2 * (modIface.ASin(av / R - 1) + 0.5 * System.Math.Sin(2 * modIface.ASin(av / R - 1)))
                    If fmid * flo < 0 Then
                        fhi = fmid
                        ahi = av
                    ElseIf fmid * fhi < 0 Then
                        flo = fmid
                        alo = av
                    End If

                    If System.Math.Abs(fmid) < EPSS * S * R ^ 2 Then
                        dlim = True
                        Exit For
                    End If
                Next i
                If dlim Then height = av
            End If
        End If
    End Function
End Module
