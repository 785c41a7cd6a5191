''' <summary>
''' Wraps an external property package. Initialise copies the component table and two binary
''' interaction matrices into 0-based arrays and opens the package, and Terminate closes it. Each
''' flash routine first converts the feed phase's composition to mole fractions and fills the shared
''' global composition arrays. It then fills the module's five-slot property arrays with -32767 as
''' "unset", writes its specification into one slot (temperature, enthalpy, entropy or vapour
''' fraction) and calls Prop3. ExtractFlashResults then copies the slots into the vapour, light,
''' heavy, feed and mixed phase objects, which TransportProperties, SpeedOfSound and ConditionChoke
''' go on to use. Pressures arrive in bar and temperatures in °C, and are scaled by 100 and offset
''' by 273.16 before the external calls, while On Error Resume Next means success is judged by
''' return codes and sentinels.
''' </summary>
Module modPhysProp
    ''' <summary>
    ''' Set only after OpenProps runs; together with x it decides whether Initialise does any work,
    ''' and Terminate calls CloseProps only when it is set.
    ''' </summary>
    Private Initialised As Boolean = False
    Private compData() As tCompData
    ''' <summary>
    ''' Five-slot results from Prop3, indexed as ExtractFlashResults reads them: 0 vapour, 1 light
    ''' liquid, 2 heavy liquid, 3 feed, 4 mixed liquid; -32767 marks a slot with no value.
    ''' </summary>
    Private cc(4), fractions(4), hh(4), mm(4), ss(4), Vv(4) As Double
    Private Phases(2) As Integer
    ''' <summary>
    ''' Scratch composition shared by every flash and ConditionChoke to turn mass fractions into
    ''' mole fractions; when it is Nothing the flashes call Initialise(True) first.
    ''' </summary>
    Private x As clsComposition
    ''' <summary>
    ''' Component count from Initialise; every loop that fills gblFluidComps runs 1 to nc on it.
    ''' </summary>
    Private nc As Integer
    Public PhysPropTol As tPhysPropTol
    ''' <summary>
    ''' Only PHFlash passes this to Prop3, and it resets it to 0 afterwards, so a nonzero value
    ''' affects a single PH flash.
    ''' </summary>
    Public DbFlag As Integer
    ''' <summary>
    ''' When nonzero, only PHFlash stops reporting its failures; the other flashes report
    ''' regardless.
    ''' </summary>
    Public IgnoreError As Integer
    ''' <summary>
    ''' Returns False without work when already initialised and Regardless is False; otherwise it
    ''' rebuilds all data and returns True even if a step failed, since errors are resumed.
    ''' </summary>
    Public Function Initialise(Optional ByRef Regardless As Boolean = False) As Boolean
        On Error Resume Next
        Dim compix As Short, jx As Short
        Initialise = True
        If Initialised And (x IsNot Nothing) And Not Regardless Then
            Initialise = False
            Exit Function
        End If
        x = New clsComposition
        Dim c As clsComponent
        Dim kljs As clsKij, Kij As Double(,), Klj As Double(,)
        ' Tolerance record passed on to every Prop3, sonic velocity and choke call.
        With PhysPropTol
            .Temp = 0.0001
            .Enth = 1
            .Entr = 0.01
            .Vapf = 0.000001
        End With
        ' Components is 1-based while compData is 0-based, hence Components(compix + 1).
        nc = Components.Count
        ReDim compData(nc - 1)
        For compix = 0 To nc - 1
            With compData(compix)
                c = Components(compix + 1)
                .Id = c.Id
                .MolWt = c.MolWt
                .Nbp = c.Nbp
                .StdDensity = c.StdDensity
                .Watson = c.WatsonK
                ' Scaled by 100, the same factor applied to every pressure before it becomes pkpa.
                .Pc = c.Pc * 100
                .Tc = c.Tc
                .Vc = c.Vc
                .Vchar = c.Vchar
                .Omega = c.Omega
                .OmegaSrk = c.OmegaSrk
                .H0 = c.Ha
                .H1 = c.Hb
                .H2 = c.Hc
                .H3 = c.Hd
                .H4 = c.He
                .H5 = c.Hf
                .S = c.S
                .Visc0 = c.ViscA
                .Visc1 = c.ViscB
                ' ItemType becomes the index of the entry in lstCompType(0..11) equal to the
                ' trimmed type text; with no match the field is left as the ReDim created it.
                For jx = 0 To 11
                    If Trim(c.ItemType) = lstCompType(jx) Then
                        .ItemType = jx
                        Exit For
                    End If
                Next jx
            End With
        Next compix
        With Components
            ' First interaction set, copied from its 1-based value(i, j) into a 0-based nc by nc
            ' array; the second set below is copied the same way.
            kljs = .kijs(1)(1)
            ReDim Kij(0 To nc - 1, 0 To nc - 1)
            For compix = 0 To nc - 1
                For jx = 0 To nc - 1
                    Kij(compix, jx) = kljs.value(compix + 1, jx + 1)
                Next jx
            Next compix
            kljs = .kijs(2)(1)
            ReDim Klj(0 To nc - 1, 0 To nc - 1)
            For compix = 0 To nc - 1
                For jx = 0 To nc - 1
                    Klj(compix, jx) = kljs.value(compix + 1, jx + 1)
                Next jx
            Next compix
        End With
        ' Each array goes through its first element, the same convention the flashes use for the
        ' global composition arrays; Initialised is set only after this call.
        OpenProps(nc, compData(0), Kij(0, 0), Klj(0, 0))
        Initialised = True
    End Function

    Public Sub Terminate()
        On Error Resume Next
        ' x and compData are cleared even when never initialised, so the next flash runs
        ' Initialise(True) again.
        x = Nothing : compData = Nothing
        If Not Initialised Then Exit Sub
        CloseProps()
        Initialised = False
    End Sub

    Public Function PHFlash(ByRef ObjName As String, ByRef vle As Integer, ByRef Enthalpy As Integer, ByRef Pres As Double, ByRef Temp As Double _
      , ByRef PhaseF As clsPhase, ByRef PhaseV As clsPhase, ByRef PhaseL As clsPhase, ByRef PhaseW As clsPhase, ByRef PhaseM As clsPhase _
      , Optional ByRef Guess As Double = -32767) As Boolean
        On Error Resume Next
        Dim Fails As Boolean, pkpa As Double, tk As Double, Hspec As Integer, str1 As String, i As Integer, tkGuess As Double
        Dim savedEnth As Double
        If x Is Nothing Then Initialise(True)
        pkpa = Pres * 100
        ' tk stays at the sentinel because temperature is the unknown; the specified enthalpy goes
        ' into the feed slot hh(3).
        tk = -32767
        For i = 0 To 4
            fractions(i) = -32767
            hh(i) = -32767
            ss(i) = -32767
            Vv(i) = -32767
            cc(i) = -32767
        Next i
        savedEnth = PhaseF.Enthalpy
        hh(3) = savedEnth
        With x
            .Copy(PhaseF.Composition)
            .MassToMoles()
            ' Fraction is 1-based and gblFluidComps is 0-based.
            For i = 1 To nc
                gblFluidComps(i - 1) = .Fraction(i)
            Next i
        End With
        ' The guess in °C becomes kelvin, e.g. 25 becomes 298.16; without a guess the sentinel is
        ' passed.
        If Guess <> -32767 Then tkGuess = Guess + 273.16 Else tkGuess = -32767
        Hspec = Prop3(vle, Enthalpy, tk, pkpa, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), Phases(0), fractions(0), hh(0), ss(0), cc(0), Vv(0), mm(0), tkGuess, PhysPropTol, DbFlag)
        Fails = False
        PhaseF.Enthalpy = savedEnth
        ' Failure is a nonzero return or a temperature left unset. In the one-line nested If the
        ' Else belongs to the inner If, so Temp becomes Guess, or 15 °C without one, only when tk
        ' was never set; a nonzero return with tk set leaves Temp unchanged.
        If Hspec <> 0 Or tk = -32767 Then
            Fails = True
            If tk = -32767 Then If Guess <> -32767 Then Temp = Guess Else Temp = 15
        Else
            Temp = tk - 273.16
        End If
        ' Results are copied even after a failure, so any slot still at -32767 comes through as a
        ' blanked phase.
        Call ExtractFlashResults(Pres, tk, PhaseF, PhaseV, PhaseL, PhaseW, PhaseM)
        If Not Fails Then
            PHFlash = True
        Else
            PHFlash = False
            ' The message needs IgnoreError at 0, a non-empty name and warning switch 12 set to 1.
            If IgnoreError = 0 Then
                str1 = "PH Flash Failure For " & ObjName & " At " & Format(Pres, "0.00000") & " bar abs : " & Format(savedEnth, "0.00") & " kJ/kgmole"
                If Len(ObjName) > 0 And Solver.Warning(12) = 1 Then
                    MessageUpdate(0, "Solver", str1)
                End If
            End If
        End If
        Err.Clear()
        Cooperate()
        DbFlag = 0
    End Function

    ''' <summary>
    ''' Same sequence as PHFlash with the specified entropy in ss(3), but no temperature guess, a
    ''' debug flag of 0, no IgnoreError check, and Temp left unchanged on failure.
    ''' </summary>
    Public Function PSFlash(ByRef ObjName As String, ByRef vle As Integer, ByRef Enthalpy As Integer, ByRef Pres As Double, ByRef Temp As Double _
    , ByRef PhaseF As clsPhase, ByRef PhaseV As clsPhase, ByRef PhaseL As clsPhase, ByRef PhaseW As clsPhase, ByRef PhaseM As clsPhase) As Boolean
        On Error Resume Next
        Dim Fails As Boolean, pkpa As Double, tk As Double, str1 As String, i As Integer, savedEnts As Double
        Dim PS_Flash As Integer
        If x Is Nothing Then Initialise(True)
        pkpa = Pres * 100
        tk = -32767
        For i = 0 To 4
            fractions(i) = -32767
            hh(i) = -32767
            ss(i) = -32767
            Vv(i) = -32767
            cc(i) = -32767
        Next i
        savedEnts = PhaseF.Entropy
        ss(3) = savedEnts
        With x
            .Copy(PhaseF.Composition)
            .MassToMoles()
            For i = 1 To nc
                gblFluidComps(i - 1) = .Fraction(i)
            Next i
        End With
        PS_Flash = Prop3(vle, Enthalpy, tk, pkpa, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), Phases(0), fractions(0), hh(0), ss(0), cc(0), Vv(0), mm(0), -32767, PhysPropTol, 0)
        Fails = False
        PhaseF.Entropy = savedEnts
        If PS_Flash <> 0 Or tk = -32767 Then
            Fails = True
        Else
            Temp = tk - 273.16
        End If
        Call ExtractFlashResults(Pres, tk, PhaseF, PhaseV, PhaseL, PhaseW, PhaseM)
        If Not Fails Then
            PSFlash = True
        Else
            PSFlash = False
            str1 = "PS Flash Failure For " & ObjName & " At " & Format(Pres, "0.00000") & " bar abs : " & Format(savedEnts, "0.00") & " kJ/kgmole/K"
            If Len(ObjName) > 0 And Solver.Warning(12) = 1 Then
                MessageUpdate(0, "Solver", str1)
            End If
        End If
        Cooperate()
        Err.Clear()
    End Function

    ''' <summary>
    ''' Temperature and pressure are both given, so only Prop3's return code decides failure and
    ''' Temp is never written back.
    ''' </summary>
    Public Function PTFlash(ByRef ObjName As String, ByRef vle As Integer, ByRef Enthalpy As Integer, ByRef Pres As Double, ByRef Temp As Double _
    , ByRef PhaseF As clsPhase, ByRef PhaseV As clsPhase, ByRef PhaseL As clsPhase, ByRef PhaseW As clsPhase, ByRef PhaseM As clsPhase) As Boolean
        On Error Resume Next
        Dim Fails As Boolean, pkpa As Double, tk As Double, str1 As String, i As Integer, PT_Flash As Integer
        If x Is Nothing Then Initialise(True)
        pkpa = Pres * 100
        tk = Temp + 273.16
        For i = 0 To 4
            fractions(i) = -32767
            hh(i) = -32767
            ss(i) = -32767
            Vv(i) = -32767
            cc(i) = -32767
        Next i
        With x
            .Copy(PhaseF.Composition)
            .MassToMoles()
            For i = 1 To nc
                gblFluidComps(i - 1) = .Fraction(i)
            Next i
        End With
        PT_Flash = Prop3(vle, Enthalpy, tk, pkpa, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), Phases(0), fractions(0), hh(0), ss(0), cc(0), Vv(0), mm(0), -32767, PhysPropTol, 0)
        Fails = False
        If PT_Flash <> 0 Then Fails = True
        Call ExtractFlashResults(Pres, tk, PhaseF, PhaseV, PhaseL, PhaseW, PhaseM)
        If Not Fails Then
            PTFlash = True
        Else
            PTFlash = False
            str1 = "PT Flash Failure For " & Trim(ObjName) & " At " & Format(Pres, "0.00000") & " bar abs : " & Format(Temp, "0.00") & " C"
            If Len(ObjName) > 0 And Solver.Warning(12) = 1 Then
                MessageUpdate(0, "Solver", str1)
            End If
        End If
        Err.Clear()
        Cooperate()
    End Function
    ''' <summary>
    ''' The vapour fraction is taken from PhaseV and placed in fractions(0) before the call.
    ''' </summary>
    Public Function PVFlash(ByRef ObjName As String, ByRef vle As Integer, ByRef Enthalpy As Integer, ByRef Pres As Double, ByRef Temp As Double _
    , ByRef PhaseF As clsPhase, ByRef PhaseV As clsPhase, ByRef PhaseL As clsPhase, ByRef PhaseW As clsPhase, ByRef PhaseM As clsPhase) As Boolean
        On Error Resume Next
        Dim Fails As Boolean, pkpa As Double, tk As Double, str1 As String, i As Integer, PV_Flash As Integer
        If x Is Nothing Then Initialise(True)
        pkpa = Pres * 100
        tk = -32767
        For i = 0 To 4
            fractions(i) = -32767
            hh(i) = -32767
            ss(i) = -32767
            Vv(i) = -32767
            cc(i) = -32767
        Next i
        fractions(0) = PhaseV.Fraction
        With x
            .Copy(PhaseF.Composition)
            .MassToMoles()
            For i = 1 To nc
                gblFluidComps(i - 1) = .Fraction(i)
            Next i
        End With
        PV_Flash = Prop3(vle, Enthalpy, tk, pkpa, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), Phases(0), fractions(0), hh(0), ss(0), cc(0), Vv(0), mm(0), -32767, PhysPropTol, 0)
        ' Temp is updated whenever Prop3 set tk, even if it then returned an error code.
        If tk <> -32767 Then Temp = tk - 273.16
        Fails = False
        If PV_Flash <> 0 Then Fails = True
        Call ExtractFlashResults(Pres, tk, PhaseF, PhaseV, PhaseL, PhaseW, PhaseM)
        If Not Fails Then
            PVFlash = True
        Else
            PVFlash = False
            str1 = "PV Flash Failure For " & Trim(ObjName) & " At " & Format(Pres, "0.00000") & " bar abs : " & Format(Temp, "0.00") & " C"
            If Len(ObjName) > 0 And Solver.Warning(12) = 1 Then
                MessageUpdate(0, "Solver", str1)
            End If
        End If
        Cooperate()
    End Function

    ''' <summary>
    ''' Writes the five result slots into the phase objects; it must follow a Prop3 call, since it
    ''' reads the module arrays and global compositions that call filled.
    ''' </summary>
    Private Sub ExtractFlashResults(ByRef Pres As Double, ByRef tk As Double, ByRef PhaseF As clsPhase, ByRef PhaseV As clsPhase, ByRef PhaseL As clsPhase _
    , ByRef PhaseW As clsPhase, ByRef PhaseM As clsPhase)
        On Error Resume Next
        Dim i As Short
        Dim ph As clsPhase = Nothing
        For i = 0 To 4
            Select Case i
                ' PhaseF keeps its own composition; the other phases take theirs from the matching
                ' global array.
                Case 0 : ph = PhaseV : ph.Composition.FractionsFromArray(gblVapourComps)
                Case 1 : ph = PhaseL : ph.Composition.FractionsFromArray(gblLightComps)
                Case 2 : ph = PhaseW : ph.Composition.FractionsFromArray(gblHeavyComps)
                Case 3 : ph = PhaseF
                Case 4 : ph = PhaseM : ph.Composition.FractionsFromArray(gblMixedComps)
            End Select
            With ph
                .Fraction = fractions(i)
                ' A fraction of 0 or -32767 blanks every property to -32767, so users of a phase
                ' must test Fraction first.
                If .Fraction > 0 Then
                    .MolWt = mm(i)
                    .Enthalpy = hh(i)
                    .Entropy = ss(i)
                    .HeatCap = cc(i)
                    ' Vv is a molar volume: density is molar mass over it, and Z = PV/(RT) with R
                    ' = 0.08314 bar m3/(kmol K); e.g. 1 bar, Vv 22.4 and 273.16 K give Z ≈ 0.986.
                    .density = .MolWt / Vv(i)
                    .Zfactor = (Pres * Vv(i)) / (0.08314 * tk)
                Else
                    .MolWt = -32767
                    .Enthalpy = -32767
                    .Entropy = -32767
                    .HeatCap = -32767
                    .density = -32767
                    .Zfactor = -32767
                End If
            End With
        Next i
    End Sub

    ''' <summary>
    ''' Needs phases already filled by a flash and nc from Initialise; T_Prop codes are not checked
    ''' and it always returns True. Vapour, light and heavy phases without a positive fraction keep
    ''' whatever transport values they held.
    ''' </summary>
    Public Function TransportProperties(ByRef Pres As Double, ByRef Temp As Double, ByRef PhaseF As clsPhase, ByRef PhaseV As clsPhase, ByRef PhaseL As clsPhase _
    , ByRef PhaseW As clsPhase, ByRef PhaseM As clsPhase) As Boolean
        Dim i As Integer, T_Prop As Integer
        Dim pkPa As Double, tc As Double
        Dim phasex(3) As Double, Fdens As Double, Frac As Double
        On Error Resume Next
        pkPa = Pres * 100
        tc = Temp + 273.16
        Dim Visc As Double, Therm As Double
        With PhaseV
            If .Fraction > 0 Then
                With .Composition
                    For i = 1 To nc
                        ' Uses the phase's own composition fractions directly, without the
                        ' mass-to-mole step the flashes apply.
                        gblFluidComps(i - 1) = .Fraction(i)
                    Next i
                End With
                T_Prop = ViscVapour(gblFluidComps(0), tc, Visc)
                .Viscosity = Visc
                T_Prop = ThermCondVapour(gblFluidComps(0), tc, .density, Therm)
                .ThermCond = Therm
                .SurfTen = -32767
            End If
        End With
        With PhaseL
            If .Fraction > 0 Then      'Calculate Viscosity, Thermal Cond. and Surface Tension
                'Initialise For liquid
                With .Composition
                    For i = 1 To nc
                        gblFluidComps(i - 1) = .Fraction(i)
                    Next i
                End With
                T_Prop = ViscLiquid(gblFluidComps(0), pkPa, tc, .density, Visc)
                .Viscosity = Visc
                T_Prop = ThermCondLiquid(gblFluidComps(0), tc, Therm)
                .ThermCond = Therm
                ' Therm is reused to receive the surface tension.
                T_Prop = SurfTenLiquid(gblFluidComps(0), tc, Therm)
                .SurfTen = Therm
            End If
        End With
        With PhaseW
            If .Fraction > 0 Then      'Calculate Viscosity, Thermal Cond. and Surface Tension
                'Initialise For liquid
                With .Composition
                    For i = 1 To nc
                        gblFluidComps(i - 1) = .Fraction(i)
                    Next i
                End With
                T_Prop = ViscLiquid(gblFluidComps(0), pkPa, tc, .density, Visc)
                .Viscosity = Visc
                T_Prop = ThermCondLiquid(gblFluidComps(0), tc, Therm)
                .ThermCond = Therm
                T_Prop = SurfTenLiquid(gblFluidComps(0), tc, Therm)
                .SurfTen = Therm
            End If
        End With
        ' Fdens is the feed's fraction times its molar volume; dividing each phase's fraction
        ' times molar volume by it gives phase volume fractions phasex(0..2), with phasex(3) the
        ' total liquid. A phase blanked with Fraction 0 gives 0, since its MolWt/density is
        ' -32767/-32767.
        Fdens = PhaseF.Fraction * PhaseF.MolWt / PhaseF.density
        With PhaseV : phasex(0) = .Fraction * .MolWt / .density / Fdens : End With
        With PhaseL : phasex(1) = .Fraction * .MolWt / .density / Fdens : End With
        With PhaseW : phasex(2) = .Fraction * .MolWt / .density / Fdens : End With
        phasex(3) = phasex(1) + phasex(2)
        ' Frac is the light liquid's share of the liquid volume, or -32767 when there is no
        ' liquid.
        If phasex(3) > 0 Then Frac = phasex(1) / phasex(3) Else Frac = -32767
        'Find Density
        With PhaseM
            If Frac = -32767 Then .density = -32767 Else .density = (PhaseL.density * phasex(1) + PhaseW.density * phasex(2)) / phasex(3)
            ' Above 0.65 the light viscosity is used, below 0.35 the heavy one, and in between the
            ' light value times exp(3.6 × (1 − Frac)); e.g. Frac 0.5 gives about 6.05 times the
            ' light viscosity.
            If Frac > 0.65 Then
                .Viscosity = PhaseL.Viscosity
            ElseIf Frac < 0.35 And Frac <> -32767 Then
                .Viscosity = PhaseW.Viscosity
            ElseIf Frac = -32767 Then
                .Viscosity = -32767
            Else
                .Viscosity = PhaseL.Viscosity * System.Math.Exp(3.6 * (1 - Frac))
            End If
            ' Thermal conductivity and surface tension are liquid-volume-weighted averages of the
            ' two liquids.
            If Frac = -32767 Then .ThermCond = -32767 Else .ThermCond = (PhaseL.ThermCond * phasex(1) + PhaseW.ThermCond * phasex(2)) / phasex(3)
            If Frac = -32767 Then .SurfTen = -32767 Else .SurfTen = (PhaseL.SurfTen * phasex(1) + PhaseW.SurfTen * phasex(2)) / phasex(3)
        End With
        'Find Mixed-Phase Properties
        With PhaseF
            ' Weighted by vapour and total liquid volume fractions; with no liquid phasex(3) is 0,
            ' so the mixed phase's -32767 drops out of the sum.
            .Viscosity = PhaseV.Viscosity * phasex(0) + PhaseM.Viscosity * phasex(3)
            .ThermCond = PhaseV.ThermCond * phasex(0) + PhaseM.ThermCond * phasex(3)
            ' Surface tension is kept only when no vapour is present.
            If phasex(0) > 0 Then .SurfTen = -32767 Else .SurfTen = PhaseM.SurfTen
        End With
        Cooperate()
        TransportProperties = True
    End Function


    ''' <summary>
    ''' The composition is not reloaded: gblFluidComps is read as the last routine left it, which
    ''' after TransportProperties is the last phase it processed. The fast path passes temperature,
    ''' entropy and Vf; the other passes a -32767 temperature with the feed enthalpy. DbFlag here is
    ''' a parameter that hides the module field, and the function always returns True.
    ''' </summary>
    Public Function SpeedOfSound(ByVal vle As Integer, ByVal Enthalpy As Integer, ByVal Pres As Double, ByVal Temp As Double, ByVal Vf As Double _
      , ByRef PhaseF As clsPhase, ByRef Sonic As Double, Optional ByRef DbFlag As Integer = 0, Optional ByRef Fast As Boolean = False) As Boolean
        On Error Resume Next
        Dim Fails As Boolean, pkpa As Double, tc As Double
        Dim t_sos As Integer, sosMsg As String
        Dim soso As Double
        pkpa = Pres * 100
        tc = Temp + 273.16
        With PhaseF
            If Fast Then
                t_sos = FastSonicVelocity(vle, Enthalpy, pkpa, tc, Vf, .Entropy, gblFluidComps(0), .MolWt, .density, .HeatCap, Sonic, PhysPropTol, DbFlag)
            Else
                t_sos = SonicVelocity(vle, Enthalpy, pkpa, -32767, .Enthalpy, gblFluidComps(0), .MolWt, .density, .HeatCap, Sonic, PhysPropTol, DbFlag)
            End If
        End With
        Fails = False
        soso = Sonic
        ' Sonic is clamped to 0.1 to 10000 m/s, e.g. 12000 becomes 10000, while the message shows
        ' the unclamped value; this message ignores the warning switch.
        If Sonic > 10000 Then Sonic = 10000 : Fails = True
        If Sonic < 0.1 Then Sonic = 0.1 : Fails = True
        If Fails Then
            sosMsg = "Speed Of Sound Bounds Violation (" & Format(soso, "0.0") & " m/s) " & "At " & Format(Pres, "0.00000") & " bar abs : " & Format(Temp, "0.00000") & " C"
            MessageUpdate(0, "Solver", sosMsg)
        End If
        Cooperate()
        SpeedOfSound = True
    End Function

    ''' <summary>
    ''' x is used without a Nothing check, so Initialise must already have run. Pres and Temp are
    ''' converted back from pkPa and tc after the call.
    ''' </summary>
    Public Function ConditionChoke(ByVal vle As Integer, ByVal Enthalpy As Integer, ByVal Area As Double, ByVal mass As Double, ByRef Pres As Double, ByRef Temp As Double _
    , ByRef PhaseF As clsPhase, ByRef density As Double, ByRef vel As Double, ByRef mach As Double, ByVal PrefDir As Integer, Optional ByVal DbFlag As Integer = 0) As Boolean
        On Error Resume Next
        Dim pkPa As Double, tc As Double, i As Integer
        pkPa = Pres * 100
        tc = Temp + 273.16
        With x
            .Copy(PhaseF.Composition)
            .MassToMoles()
            For i = 1 To nc
                gblFluidComps(i - 1) = .Fraction(i)
            Next i
        End With
        ' CBool of the negated code gives False only for 0 and True for any nonzero code; the mass
        ' rate goes in as its absolute value, so its sign does not matter.
        ConditionChoke = CBool(-PressureChoke(vle, Enthalpy, Area, System.Math.Abs(mass), PhaseF.Enthalpy, pkPa, tc, _
        gblFluidComps(0), PhysPropTol, density, vel, mach, Solver.TighterChoke, PrefDir, DbFlag))
        Pres = pkPa / 100 : Temp = tc - 273.16
        Cooperate()
    End Function

    ''' <summary>
    ''' phaseArray needs at least five elements; each of slots 0 to 4 gets a new clsPhase, dropping
    ''' any phase held there.
    ''' </summary>
    Public Sub InitPhases(ByRef phaseArray() As clsPhase)
        Dim o As Short
        For o = 0 To 4
            phaseArray(o) = Nothing
            phaseArray(o) = New clsPhase
        Next o
    End Sub

End Module
