Partial Public Class clsSourceData
    Private Const Ver As Integer = 19
    Private lclKey As String 'unique key for item
    'inputs
    Public Basis As Short
    Public ChokeMethod As Integer
    Public Composition As clsComposition
    Public Contingency As Short
    Public cp As Double
    Public CpF As Double
    Public cpl As Double
    Public density As Double
    Public DenCalc As Double
    Public Energy As Double
    ''enthalpy used for flash calc (jt and pv only)
    Public Enthalpy As Double
    'overall stagntion enthalpy of source
    Public EnthalpyCalc As Double
    Public StagnationEnthalpyCalc As Double
    Public Entropy As Double
    Public FluidType As Short
    Public Ignored As Short
    Private lclItemName As String
    Public LossMethod As Short
    Public LiqDens As Double
    Public LiqEnth As Double
    Public LiqVisc As Double
    Public MassFlow As Double
    Public MolWt As Double
    Public Quality As Double
    Public PresAllow As Double
    Public PresRate As Double
    Public PresCalc As Double
    Public PresIn As Double
    Public RatedFlow As Double
    Public SizeMethod As Short
    Public IsSubCooled As Boolean 'flash calc subcooled condition

    Public IsChoked As Boolean
    Public TempIn As Double
    Public tempincalc As Double 'inlet temp calculated adding SH to combined upstream temp
    Public TempOut As Double 'outlet temp for combined upstream temp using PH flash
    Public TempSpec As Short
    Public VelCalc As Double
    Public VleMethod As Short
    Public Z As Double
    Public k As Double
    Public FlowPath As Dictionary(Of String, IUnitOp)
    Public SonicCalc As Double
    Public HemCd As Double
    Public HemCdLiq As Double
    'temperatures returned from the source calculation due to changes in pres and temp in the sources (from property tables)
    Public TempCalc As Double

    'used for prorv only.. xxxxxx use source area
    Public WorkAllow As Double

    'used for calc'ed source lock. values will be different for API520
    Public VelCalcUsed As Double
    Public VapDens As Double
    Public VapEnth As Double
    Public QualityMass As Double
    'for isentropic entry
    Public KbUser As Double
    Public RuptureDisc As Boolean
    Public VfCalc As Double

    'xxxxx ep process variables
    Public HeaderVapourFraction As Double
    Public HeaderVapourMolWt As Double
    Public TwoPhase As Short
    Public Incomp As Short
    Public IncompTran As Double
    Public Isothermal As Short
    'changes for inlet flow model
    'velocity in the inlet based on inlet line size, this gives us no PDAug when we compare against the vessel
    Public InletDensity As Double
    Public InletVelocity As Double
    Public InletVelocityUsed As Double
    'overall stagntion enthalpy of source
    Public StagnationEnthalpy As Double
    Public Isentropic As Double
    Private lclLockReliefPressure As Integer
    Private lclLockMABP As Integer
    Private lclLockRatedFlow As Integer
    'test of total press really just static press plus MV2/2
    'DP losses for source
    Public StaticPresDrop As Double
    Public TotalPresDrop As Double
    Public NonRecoverablePresDrop As Double
    Public staticDpSeg() As Double
    Public totalDpSeg() As Double
    Public nonrecovDpSeg() As Double

    Private lclSPL As Double

    Private mVapour As clsPhase
    Private mLiquid As clsPhase

    Public HasProblem As Boolean
    Public HasProblemDp As Boolean
    Public HasProblemVel As Boolean
    Public HasProblemMach As Boolean
    Public HasProblemChoke As Boolean
    Public HasProblemRhoV2 As Boolean
    Public HasProblemPres As Boolean
    Public HasProblemTemp As Boolean

    ''' <summary>
    ''' Every input and result starts unknown (NOT_DEFINED_VALUE). gblClassInitialiseNoData skips
    ''' the defaults for one construction and is reset here.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        Composition = New clsComposition
        mVapour = New clsPhase
        mLiquid = New clsPhase
        FlowPath = New Dictionary(Of String, IUnitOp)

        If gblClassInitialiseNoData = False Then
            lclItemName = vbNullString
            MassFlow = NOT_DEFINED_VALUE
            MolWt = NOT_DEFINED_VALUE
            PresIn = NOT_DEFINED_VALUE
            PresAllow = NOT_DEFINED_VALUE
            PresRate = NOT_DEFINED_VALUE
            TempIn = NOT_DEFINED_VALUE
            tempincalc = NOT_DEFINED_VALUE
            TempOut = NOT_DEFINED_VALUE
            RatedFlow = NOT_DEFINED_VALUE
            KbUser = NOT_DEFINED_VALUE
            HeaderVapourFraction = NullD
            HeaderVapourMolWt = NullD
            Enthalpy = NOT_DEFINED_VALUE
            Entropy = NOT_DEFINED_VALUE
            Energy = NOT_DEFINED_VALUE
            Quality = NOT_DEFINED_VALUE
            QualityMass = NOT_DEFINED_VALUE
            k = NOT_DEFINED_VALUE
            Z = NOT_DEFINED_VALUE
            Isentropic = NOT_DEFINED_VALUE
            HemCd = NOT_DEFINED_VALUE
            HemCdLiq = NOT_DEFINED_VALUE
            VleMethod = metDefault
            Ignored = 0
            LossMethod = 1
            TwoPhase = 1
            Incomp = 1
            IncompTran = 10.0#
            Isothermal = 0
            RuptureDisc = False
            IsChoked = False
            IsSubCooled = False
            lclLockReliefPressure = 0
            lclLockMABP = 0
            lclLockRatedFlow = 0
            lclSPL = NOT_DEFINED_VALUE
            Clear()
            ClearInletPresDrop()
        End If
        gblClassInitialiseNoData = False
    End Sub
    Public Sub New()
        Call Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        Call Dispose()
    End Sub

    ''' <summary>
    ''' FlowPath is cleared before release, so the dictionary is empty for any other holder of the
    ''' same reference.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        If Composition IsNot Nothing Then Composition = Nothing
        If Me.FlowPath IsNot Nothing Then
            Me.FlowPath.Clear()
            Me.FlowPath = Nothing
        End If
    End Sub

    Public Sub Calculate(ByRef InitFlag As Boolean, Optional ByRef Force As Boolean = False, Optional ByRef KeepVapour As Boolean = False)

        Dim ok As Boolean

        Dim ttemp As Double
        Dim locphases(4) As clsPhase

        'this routine calculates the enthalpy, entropy etc of the source
        'indicates whether the routine itself should initialise and terminate
        'exception handler
        On Error Resume Next
        'initialise the physprop dll
        'should only be done once not every time....

        'initialise local phases
        Call InitPhases(locphases)

        ' Without an active solver or auto flash, and unless forced, the flashed results are
        ' marked undefined and nothing is flashed. Callers must check for NOT_DEFINED_VALUE before
        ' using Enthalpy or Energy.
        If Not (Solver.Active Or Preferences.AutoFlashSources = 1) And Not Force Then
            Enthalpy = NOT_DEFINED_VALUE
            Entropy = NOT_DEFINED_VALUE
            Energy = NOT_DEFINED_VALUE
            Quality = NOT_DEFINED_VALUE
            tempincalc = NOT_DEFINED_VALUE
            IsSubCooled = False
            'note go to exit when not active
            'any reason why we might still want to flash the sources?
            'and be calculating edp for the source outlet line...??
            Exit Sub
        End If

        ' Energy divides by MolWt later, so a zero or negative molecular weight leaves every
        ' flashed result undefined instead of flashing.
        If MolWt <= 0 Then
            Enthalpy = NOT_DEFINED_VALUE
            Entropy = NOT_DEFINED_VALUE
            Energy = NOT_DEFINED_VALUE
            Quality = NOT_DEFINED_VALUE
            tempincalc = NOT_DEFINED_VALUE
            Exit Sub
        End If

        Call Cooperate()
        Dim initOk As Boolean = False
        ' Terminate is called at the end only when this call did its own initialisation and it
        ' succeeded. A caller passing InitFlag False must manage the physical property session
        ' itself.
        If InitFlag Then
            initOk = modPhysProp.Initialise(False)
        End If

        'deal with subcooled sources before main calcs
        'if expander or pump allow subcooled
        'look at composition as it does not match expander and pump composition
        'which could have been in moles
        'anyway, obviously do not use this correction if subcooling correction set

        'subcool correction is to correct isothermal source si liquid
        'to reach nbp for vapourisation so can get total enthalpy
        'with trap and gas line on the source code has not been set up
        'as multiple sources to account for gas being routed to different places

        'trap/two outlets or pump  (has already done these pressure changes)
        'need to differentiate between fluid reaching saturation at actaul conditions
        'for vapourisation and reaching nbp at higher temp and pressure??????
        'need to be very very careful here of how enthalpy is calculated

        Dim tcomp As New clsComposition
        Dim phases(4) As clsPhase
        Dim tenth As Double

        'create a working composition
        Call InitPhases(phases)
        tcomp.Copy(Composition)

        tcomp.MassToMoles()
        phases(0).Composition.Copy(tcomp)
        If TempSpec = 0 Or modIface.VleMethod(Me) = 0 Then
            IsSubCooled = False
            tempincalc = TempIn
            ttemp = tempincalc
            ok = PTFlash("", modIface.VleMethod(Me), Solver.Enthalpy, PresIn, ttemp, phases(0), phases(1), phases(2), phases(3), phases(4))
            ok = TransportProperties(PresIn, ttemp, phases(0), phases(1), phases(2), phases(3), phases(4))
            cp = phases(1).HeatCap
            CpF = phases(0).HeatCap
            cpl = phases(4).HeatCap
            Z = phases(1).Zfactor
            ' Heat capacity ratio is taken as cp / (cp - 8.314), with cv = cp - R for an ideal
            ' gas. Example: cp 29.1 gives 29.1 / 20.786, about 1.40.
            k = cp / (cp - 8.314)
            LiqDens = phases(4).density
            LiqEnth = phases(4).Enthalpy
            LiqVisc = phases(4).Viscosity
            VapDens = phases(1).density
            VapEnth = phases(1).Enthalpy
            density = phases(0).density
            ' The molar vapour fraction is converted to a mass fraction with the vapour and feed
            ' molecular weights. Example: fraction 0.5, vapour MolWt 20 and feed MolWt 30 give
            ' 0.333.
            QualityMass = phases(1).Fraction * phases(1).MolWt / phases(0).MolWt
        Else
            IsSubCooled = False
            ' Vapour fraction is set before the PV flash, so ttemp comes back as a saturation
            ' temperature at PresIn. TempSpec 1 gives fraction 1 and TempSpec 2 gives fraction 0.
            ' TempIn is then an offset from that temperature rather than an absolute temperature.
            phases(1).Fraction = 2 - TempSpec 'xxxxxx -2-=0 1-=1
            ok = PVFlash("", modIface.VleMethod(Me), Solver.Enthalpy, PresIn, ttemp, phases(0), phases(1), phases(2), phases(3), phases(4))
            ok = TransportProperties(PresIn, ttemp, phases(0), phases(1), phases(2), phases(3), phases(4))
            cp = phases(1).HeatCap
            CpF = phases(0).HeatCap
            cpl = phases(4).HeatCap
            Z = phases(1).Zfactor
            k = cp / (cp - 8.314)
            LiqDens = phases(4).density
            LiqEnth = phases(4).Enthalpy
            LiqVisc = phases(4).Viscosity
            VapDens = phases(1).density
            VapEnth = phases(1).Enthalpy
            density = phases(0).density
            QualityMass = phases(1).Fraction * phases(1).MolWt / phases(0).MolWt
            ' TempSpec 1 adds the offset above the saturation temperature and any other value
            ' subtracts it. Example: ttemp 350 and TempIn 10 give 360 for TempSpec 1 and 340 for
            ' TempSpec 2.
            If TempSpec = 1 Then
                tempincalc = ttemp + TempIn
            Else
                tempincalc = ttemp - TempIn
            End If
            ' The reflash only happens for a non-zero offset. With a zero offset, the phases from
            ' the saturation flash are already at the inlet temperature.
            If Math.Abs(TempIn) > 0.000001 Then
                'it is isothermal.. should correct liquid enthalpy to what it will
                'have at whatever temp the vapour is going to have?? not if PH flash
                'the final temp is not known. also entropies will not be comparable
                'unless they are corrected back .. can look at a DH estimate !!
                'only correct energy of isothermal liquid...
                If Solver.Enthalpy = 0 Then
                    ttemp = TempOut 'PT flash
                Else
                    ttemp = tempincalc 'PH flash
                End If
                ok = PTFlash("", modIface.VleMethod(Me), Solver.Enthalpy, PresIn, ttemp, phases(0), phases(1), phases(2), phases(3), phases(4))
                ok = TransportProperties(PresIn, ttemp, phases(0), phases(1), phases(2), phases(3), phases(4))
                cp = phases(1).HeatCap
                CpF = phases(0).HeatCap
                cpl = phases(4).HeatCap
                Z = phases(1).Zfactor
                k = cp / (cp - 8.314)
                LiqDens = phases(4).density
                LiqEnth = phases(4).Enthalpy
                LiqVisc = phases(4).Viscosity
                VapDens = phases(1).density
                VapEnth = phases(1).Enthalpy
                density = phases(0).density
                QualityMass = phases(1).Fraction * phases(1).MolWt / phases(0).MolWt
            End If
            'check if subcooled
            locphases(0).Copy(phases(0))
            locphases(1).Fraction = 0
            ok = PVFlash("", modIface.VleMethod(Me), Solver.Enthalpy, PresIn, tenth, locphases(0), locphases(1), locphases(2), locphases(3), locphases(4))
            If ok Then
                ' A fraction 0 flash gives the bubble temperature in tenth. If that is at or above
                ' the temperature actually flashed, the source is flagged subcooled. IsSubCooled
                ' stays False when this flash fails.
                If tenth >= ttemp Then
                    IsSubCooled = True
                End If
            End If
        End If
        'source is liquid if its quality is 0 at inlet temp unless subcooled

        Quality = phases(1).Fraction
        Enthalpy = phases(0).Enthalpy
        Entropy = phases(0).Entropy
        ' MassFlow / MolWt turns the mass flow into a molar flow for the enthalpy. Example:
        ' Enthalpy 1000, MassFlow 36 and MolWt 18 give 2000.
        Energy = Enthalpy * MassFlow / MolWt

        ' Vapour and Liquid are returned only after a call with KeepVapour True. Any other call
        ' sets both to Nothing.
        If KeepVapour Then
            mVapour = New clsPhase
            mVapour.Copy(phases(1))
            mLiquid = New clsPhase
            mLiquid.Copy(phases(4))
        Else
            mVapour = Nothing
            mLiquid = Nothing
        End If

        If InitFlag And initOk Then Call modPhysProp.Terminate()

        Call Cooperate()
    End Sub

    ''' <summary>
    ''' Calculates the inlet pressure drop for sources 
    ''' </summary>
    ''' <param name="InitFlag"></param>
    ''' <param name="source"></param>
    ''' <remarks> When Inlet Line rating optionis selected then only simple pressure drop method is allowed i.e. clsInletpipe
    ''' withough detailed DP calculation option
    ''' </remarks>
    Public Sub CalculateInletPresDrop(ByRef InitFlag As Boolean, ByRef source As ISource, Optional ByVal InletLineRating As Boolean = False)

        Dim ok As Boolean
        Dim initOk As Boolean
        Dim vflow As Double
        Dim phases(4) As clsPhase

        'object that stores static props etc for the line
        'nl denotes line, na denotes array of lines
        Dim nlPipeSimple As tPipeDataSimple
        Dim naPipeProps() As Double
        Dim naPres() As Double
        Dim naTempOut() As Double
        Dim naVfOut() As Double
        Dim ia As Short
        Dim CheckSec As Short 'section of line that needs to be combined
        Dim mlLine As Boolean
        Dim naPresIn As Double
        Dim naTempSource As Double
        Dim naPresOld As Double
        Dim naTempOld As Double
        Dim naDPStatic() As Double
        Dim naDpTotal() As Double
        Dim naDpNonRecov() As Double
        Dim tSSCompFrac() As Double
        Dim tComp As New clsComposition
        Dim DeltaP As Double 'delta P between inlet pressure of pipe and pipe line pressure
        Dim tempPid As Double, tdpcos As Double, KbContr As Double
        Dim prevInternal As Double, curInternal As Double

        'check rosettas ????????????????????????????????
        'if pipe press loss is NOT added you get large outlet diameters
        'not tested to see if effect critical or sub critical size, but looks right
        Dim tDenEx As Double
        Dim lclPipeResults As tPipeResultsSimple
        Dim lclPipeBypass As tPipeProps
        Dim lclPipeProp As tPipeProps
        Dim inletPipe As clsInletPipe

        On Error Resume Next

        'check array of phases
        Call InitPhases(phases)

        'initialise physprop
        'For now: deal with backwards line losses by calculating from
        'pipe outlet to inlet.

        'develop list to build bit by bit... missing last GV line section
        'which is evaluated after sources are flashed

        'RatedFlow used for declaration of API520 relief sytems relating to nozzle charateristics
        'can only be the source flow and we assume this is the summed flow of ALL
        'contributing sources and it is based on the max flow available though the nozzle
        'Turn feedinprogress off if the pressure drop is not to be considered in moc calc

        If Not Solver.Active And Preferences.AutoFlashSources <> 1 And InletLineRating = False Then
            StaticPresDrop = NOT_DEFINED_VALUE
            TotalPresDrop = NOT_DEFINED_VALUE
            NonRecoverablePresDrop = NOT_DEFINED_VALUE
            HasProblemDp = False
            Call Cooperate()
            Exit Sub
        End If

        If InitFlag Then initOk = modPhysProp.Initialise(False)

        ' The flow basis is RatedFlow when RatedFlowInlet is 1, otherwise MassFlow. A zero flow is
        ' replaced by 0.00001, so the pipe routines never receive zero flow.
        vflow = If(Solver.RatedFlowInlet = 1, RatedFlow, MassFlow) : vflow = If(vflow = 0, 0.00001, vflow)

        'create a working composition
        tComp.Copy(Composition)
        tComp.MassToMoles()

        phases(0).Composition.Copy(tComp)

        'need this otherwise if no pressure drop is calculated then this is zero and not -32767
        StaticPresDrop = 0.0#
        TotalPresDrop = 0.0#
        NonRecoverablePresDrop = 0.0#

        ' With no inlet pipes the arrays are empty and the loop does not run, so all three drops
        ' stay at 0.
        ReDim naDPStatic(source.InletPipesCount - 1)
        ReDim naDpTotal(source.InletPipesCount - 1)
        ReDim naDpNonRecov(source.InletPipesCount - 1)

        For ia = 0 To source.InletPipesCount - 1
            naDPStatic(ia) = 0
            naDpTotal(ia) = 0
            naDpNonRecov(ia) = 0
        Next ia

        mlLine = False
        ' Sections are walked from the last pipe down to pipe 0. The last pipe starts at PresIn
        ' and tempincalc, and each earlier pipe starts at the outlet pressure and temperature of
        ' the one before it. Reversing the loop would feed every section the wrong start
        ' conditions.
        For ia = source.InletPipesCount - 1 To 0 Step -1
            'ia header (super) pipe section..end at vap outlet.. each section has Its own results
            'ia = 1 is lowest section ends at source

            'naPresIn, naTempSource is P & T at the inlet to the pipe
            'lastknown is at PresCalc supplied by original source calcs
            'kbcontr is the contingency for devices downstream of sources, subtract 10 from
            'contingency to find source cont. this stops sources and devices
            'stacking up their contingencies
            'xxxx actually probably should have a user interface
            'as cont should be specified for the source and the device..
            'xxxxx should contingencies then multiply????????????????

            If ia = source.InletPipesCount - 1 Then
                'end of line (inlet of main vessel)
                naPresIn = PresIn
                naTempSource = tempincalc
            Else
                naPresIn = naPresOld
                naTempSource = naTempOld
            End If

            'set the feed composition
            ok = PTFlash("", modIface.VleMethod(Me), Solver.Enthalpy, naPresIn, naTempSource, phases(0), phases(1), phases(2), phases(3), phases(4))
            ok = TransportProperties(naPresIn, naTempSource, phases(0), phases(1), phases(2), phases(3), phases(4))

            'use separate line prop and hem for each section of ll
            'to allow correct multi-phase methods for each section
            lclPipeProp.RefPres = naPresIn
            lclPipeProp.VapourFrac = phases(1).Fraction
            lclPipeProp.Feed.MolWt = phases(0).MolWt
            lclPipeProp.Feed.density = phases(0).density
            lclPipeProp.Feed.Viscosity = phases(0).Viscosity
            lclPipeProp.Feed.cp = phases(0).HeatCap
            lclPipeProp.Feed.SurfTen = phases(0).SurfTen

            lclPipeProp.Vapour.MolWt = phases(1).MolWt
            lclPipeProp.Vapour.density = phases(1).density
            lclPipeProp.Vapour.Viscosity = phases(1).Viscosity
            lclPipeProp.Vapour.cp = phases(1).HeatCap
            lclPipeProp.Vapour.SurfTen = phases(1).SurfTen

            lclPipeProp.Liquid.MolWt = phases(4).MolWt
            lclPipeProp.Liquid.density = phases(4).density
            lclPipeProp.Liquid.Viscosity = phases(4).Viscosity
            lclPipeProp.Liquid.cp = phases(4).HeatCap
            lclPipeProp.Liquid.SurfTen = phases(4).SurfTen

            ' The bypass properties are a field-by-field duplicate of lclPipeProp. The density
            ' used for the total drop is read from this bypass copy.
            lclPipeBypass.RefPres = naPresIn
            lclPipeBypass.VapourFrac = lclPipeProp.VapourFrac
            lclPipeBypass.Feed.MolWt = lclPipeProp.Feed.MolWt
            lclPipeBypass.Feed.density = lclPipeProp.Feed.density
            lclPipeBypass.Feed.Viscosity = lclPipeProp.Feed.Viscosity
            lclPipeBypass.Feed.cp = lclPipeProp.Feed.cp
            lclPipeBypass.Feed.SurfTen = lclPipeProp.Feed.SurfTen


            lclPipeBypass.Vapour.MolWt = lclPipeProp.Vapour.MolWt
            lclPipeBypass.Vapour.density = lclPipeProp.Vapour.density
            lclPipeBypass.Vapour.Viscosity = lclPipeProp.Vapour.Viscosity
            lclPipeBypass.Vapour.cp = lclPipeProp.Vapour.cp
            lclPipeBypass.Vapour.SurfTen = lclPipeProp.Vapour.SurfTen

            lclPipeBypass.Liquid.MolWt = lclPipeProp.Liquid.MolWt
            lclPipeBypass.Liquid.density = lclPipeProp.Liquid.density
            lclPipeBypass.Liquid.Viscosity = lclPipeProp.Liquid.Viscosity
            lclPipeBypass.Liquid.cp = lclPipeProp.Liquid.cp
            lclPipeBypass.Liquid.SurfTen = lclPipeProp.Liquid.SurfTen

            inletPipe = source.GetInletPipe(ia)
            With inletPipe
                nlPipeSimple.Length = .Length
                ' Internal diameter and roughness are divided by 25.4 before use. Example: 101.6
                ' becomes 4.0.
                nlPipeSimple.Diameter = .Internal / 25.4#
                nlPipeSimple.Elevation = .Elevation
                nlPipeSimple.Ka = .Koffset
                nlPipeSimple.Kb = .Kmultiply
                nlPipeSimple.Rough = .Roughness / 25.4#
                nlPipeSimple.FittingRough = .Roughness / 25.4#
            End With

            nlPipeSimple.LengthMultipler = Solver.LengthMultiplier

            ReDim naPipeProps(Solver.Elements)
            ReDim naPres(Solver.Elements)
            ReDim naTempOut(Solver.Elements)
            ReDim naVfOut(Solver.Elements)
            ReDim tSSCompFrac(modGlobal.Components.Count - 1)

            ' Every element starts at the section inlet pressure and feed enthalpy as the initial
            ' profile for the pipe routines.
            naPres(Solver.Elements) = naPresIn
            naPipeProps(Solver.Elements) = phases(0).Enthalpy

            For CheckSec = Solver.Elements To 1 Step -1
                'naPipeProps is an array of line physprops (just enthalpy!!)
                naPipeProps(CheckSec - 1) = naPipeProps(CheckSec)
                'naPres is an array of pressures in the line
                naPres(CheckSec - 1) = naPres(CheckSec)
            Next CheckSec

            naPres(0) = naPresIn

            ' Composition is indexed from 1, while tSSCompFrac is indexed from 0.
            For CheckSec = 0 To modGlobal.Components.Count - 1
                tSSCompFrac(CheckSec) = phases(0).Composition(CheckSec + 1)
            Next CheckSec

            ' Zero elevation uses the horizontal method setting. An elevation whose magnitude
            ' differs from the length uses the inclined setting, and a pipe that is fully vertical
            ' uses the vertical setting. In each case 0 calls IsoVapDp and 1 calls AdiaVapDp. Any
            ' other value calls NewTwoPhaseDp, which receives the setting itself as its method
            ' argument.
            If inletPipe.Elevation = 0 Then
                Select Case Solver.Horizontal 'Case 0, 1: ok = True
                    Case 0
                        ok = CBool(IsoVapDp(Solver.FrictionFactor, naPresIn, vflow, lclPipeProp, lclPipeBypass, nlPipeSimple, lclPipeResults, 1, naPresIn, 0.01 * Solver.PresTolUnitOps))
                    Case 1
                        ok = CBool(AdiaVapDp(Solver.FrictionFactor, naPresIn, vflow, lclPipeProp, lclPipeBypass, nlPipeSimple, lclPipeResults, 1, naPresIn, 0.01 * Solver.PresTolUnitOps))
                    Case Else
                        ok = CBool(NewTwoPhaseDp(Solver.FrictionFactor, Solver.Horizontal, Solver.Elements, Components.Count, modIface.VleMethod(Me), Solver.Enthalpy, nlPipeSimple, lclPipeResults, vflow, naPres(0), naPipeProps(0), tSSCompFrac(0), naTempOut(0), naVfOut(0), 0.01 * Solver.PresTolUnitOps, PhysPropTol, 0, 0, 0, Solver.PayneCorrForBB))
                End Select
            ElseIf Math.Abs(inletPipe.Elevation) <> inletPipe.Length Then
                Select Case Solver.Inclined 'Case 0, 1: ok = True
                    Case 0
                        ok = CBool(IsoVapDp(Solver.FrictionFactor, naPresIn, vflow, lclPipeProp, lclPipeBypass, nlPipeSimple, lclPipeResults, 1, naPresIn, 0.01 * Solver.PresTolUnitOps))
                    Case 1
                        ok = CBool(AdiaVapDp(Solver.FrictionFactor, naPresIn, vflow, lclPipeProp, lclPipeBypass, nlPipeSimple, lclPipeResults, 1, naPresIn, 0.01 * Solver.PresTolUnitOps))
                    Case Else 'calls latest & more recent code set, feb 05
                        ok = CBool(NewTwoPhaseDp(Solver.FrictionFactor, Solver.Inclined, Solver.Elements, Components.Count, modIface.VleMethod(Me), Solver.Enthalpy, nlPipeSimple, lclPipeResults, vflow, naPres(0), naPipeProps(0), tSSCompFrac(0), naTempOut(0), naVfOut(0), 0.01 * Solver.PresTolUnitOps, PhysPropTol, 0, 0, 0, Solver.PayneCorrForBB))
                End Select
            Else 'Case 0, 1: vertical  case 2: vertical bubble
                'the check on vflow is done in newton three phase simmons
                Select Case Solver.Vertical
                    Case 0
                        ok = CBool(IsoVapDp(Solver.FrictionFactor, naPresIn, vflow, lclPipeProp, lclPipeBypass, nlPipeSimple, lclPipeResults, 1, naPresIn, 0.01 * Solver.PresTolUnitOps))
                    Case 1
                        ok = CBool(AdiaVapDp(Solver.FrictionFactor, naPresIn, vflow, lclPipeProp, lclPipeBypass, nlPipeSimple, lclPipeResults, 1, naPresIn, 0.01 * Solver.PresTolUnitOps))
                    Case Else
                        ok = CBool(NewTwoPhaseDp(Solver.FrictionFactor, Solver.Vertical, Solver.Elements, Components.Count, modIface.VleMethod(Me), Solver.Enthalpy, nlPipeSimple, lclPipeResults, vflow, naPres(0), naPipeProps(0), tSSCompFrac(0), naTempOut(0), naVfOut(0), 0.01 * Solver.PresTolUnitOps, PhysPropTol, 0, 0, 0, Solver.PayneCorrForBB))
                End Select
            End If
            'this must be done after all sources have been called!!!


            'the values of pressures are not defaulted are they, if the algorithm fails (check on the failure)

            'NOTE IT RARELY FAILS????????????????????????????????????????????????????????????


            If Not ok Then

                ' A failed section leaves all three totals undefined and stops the loop.
                ' HasProblemDp is cleared because no drop exists to check.
                mlLine = True

                StaticPresDrop = NOT_DEFINED_VALUE
                TotalPresDrop = NOT_DEFINED_VALUE
                NonRecoverablePresDrop = NOT_DEFINED_VALUE
                HasProblemDp = False

                Exit For


            End If

            'the source inlet condition assuming no pipe losses
            naPresOld = lclPipeResults.Pressure
            naTempOld = naTempOut(0)

            'some scenarios (gas inject well blowouts, say, can throw validation checks)
            'because the pressure drop is calculated and is high
            'this check firstly checks if the pressure change is calculated is significant
            'i.e passing a big double header which has a big pressure change calculated
            'so that the outlet conditions change.  if this is the case only at the outlet
            'for the nozzle do we continue with the multiple header a big pressure change calculation
            'if not the method has gone adrift and we terminate this calculation
            'and make no calculation to the DP drop!  this stops the rest of the moc still
            'working.

            Dim tprestemp As Double


            Dim tPresDegCriticalAllow As Double ' allowance in pressure to dsiregard as noise
            tPresDegCriticalAllow = 0.01

            ' Without a diameter change, the section's end pressure is the pipe result itself.
            tprestemp = naPresOld
            KbContr = 0
            tempPid = 0

            'to account for varying internal diameter
            'this check/validation could be done outside the loop
            'thus saving many needless checks and flashes
            If ia > 0 Then
                prevInternal = source.GetInletPipe(ia - 1).Internal
                curInternal = source.GetInletPipe(ia).Internal
                ' The 0.01 allowance is used here as a relative diameter change. Only a change of
                ' more than 1 percent between adjacent pipes triggers the outlet reflash and the
                ' size-change pressure calculation. Example: 100 to 98 gives 0.02 and triggers it.
                If Math.Abs((prevInternal - curInternal) / prevInternal) > tPresDegCriticalAllow Then
                    'REDO THE NOZZLE OUTLET FLASH USING THE RESULTS FROM THE double header
                    ok = PTFlash("", modIface.VleMethod(Me), Solver.Enthalpy, naPresOld, naTempOld, phases(0), phases(1), phases(2), phases(3), phases(4))
                    ok = TransportProperties(naPresOld, naTempOld, phases(0), phases(1), phases(2), phases(3), phases(4))
                    ' LossMethod 1 with Incomp 4 uses InletPressureIdeal, and LossMethod 1
                    ' otherwise uses InletPressureSizeChange. Any other LossMethod uses
                    ' InletPressureChokeOnly. All of them write tempPid, DeltaP and KbContr back
                    ' by reference.
                    If LossMethod = 1 Then
                        If Incomp = 4 Then
                            tprestemp = InletPressureIdeal(itemName, "28C6E0AF-33E0-47EC-915B-E658D8F30F49_" & ia - 1, "28C6E0AF-33E0-47EC-915B-E658D8F30F49_" & ia, prevInternal, curInternal, vflow, phases(0), naTempOld, modIface.VleMethod(Me), naPresOld, Solver.CheckChoke, tempPid, DeltaP, KbContr, Isothermal)
                        Else
                            tprestemp = InletPressureSizeChange(itemName, "28C6E0AF-33E0-47EC-915B-E658D8F30F49_" & ia - 1, "28C6E0AF-33E0-47EC-915B-E658D8F30F49_" & ia, prevInternal, curInternal, 3.141592654, vflow, phases(0), naTempOld, modIface.VleMethod(Me), naPresOld, Solver.CheckChoke, tempPid, DeltaP, KbContr, TwoPhase, Incomp, IncompTran, Isothermal, naPresOld)
                        End If
                    Else
                        tprestemp = InletPressureChokeOnly(itemName, "28C6E0AF-33E0-47EC-915B-E658D8F30F49_" & ia - 1, prevInternal, vflow, phases(0), naTempOld, modIface.VleMethod(Me), naPresOld, Solver.CheckChoke, tempPid, DeltaP, KbContr)
                    End If

                    ' NaN, infinity or -32767 from the size-change calculation is treated like a
                    ' failed pipe calculation. The totals are set undefined and the remaining
                    ' sections are skipped.
                    If Double.IsNaN(tprestemp) Or Double.IsInfinity(tprestemp) Or tprestemp = -32767.0# Then

                        mlLine = True

                        StaticPresDrop = NOT_DEFINED_VALUE
                        TotalPresDrop = NOT_DEFINED_VALUE
                        NonRecoverablePresDrop = NOT_DEFINED_VALUE
                        HasProblemDp = False

                        Exit For

                    End If

                End If
            End If

            tdpcos = lclPipeResults.Velocity1

            tDenEx = lclPipeBypass.Feed.density

            ' Static drop is the section end pressure minus its start pressure. Example: start
            ' 10.0 and end 9.5 give -0.5.
            naDPStatic(ia) = tprestemp - naPresIn

            ' Total drop adds the change in the term 0.000005 x density x velocity squared to the
            ' static drop. It uses the pipe's Velocity1 with the bypass feed density, minus
            ' KbContr x tempPid squared. KbContr and tempPid are written only by the size-change
            ' calls and are reset to zero for each section, so otherwise they are zero. Example:
            ' density 5, velocity 20, KbContr 0 gives 0.000005 x 5 x 400 = 0.01 added to the
            ' static drop.
            naDpTotal(ia) = naDPStatic(ia) + 0.000005 * (tDenEx * tdpcos ^ 2 - KbContr * tempPid ^ 2)

            ' When the pipe routine leaves dpF at -32767, the non-recoverable drop falls back to
            ' the static drop of the section.
            naDpNonRecov(ia) = If(lclPipeResults.dpF <> -32767, lclPipeResults.dpF, naDPStatic(ia))


            'dpNonRecov() includes any energy transform to the fluid below A1
            '(which should be taken care of with vap)
            'if dP s not mix flow dependant this will be fine
            'suggest initially setting pipes up so node has diam after the node


            StaticPresDrop += naDPStatic(ia)
            TotalPresDrop += naDpTotal(ia)
            NonRecoverablePresDrop += naDpNonRecov(ia)


        Next ia

        ' The failure message is sent once per call, after the loop, whichever section failed.
        If mlLine Then

            Dim frameWorkScenarioName As String = vbNullString
            Dim frameWorkItemName As String = vbNullString
            Dim tStr As String = vbNullString

            frameWorkScenarioName = GetFrameworkCurrentScenarioName()
            frameWorkItemName = itemName

            tStr = "Inlet line pressure drop calculation for Source:" & frameWorkItemName & " & Scenario: " & frameWorkScenarioName & " failed to converge"
            MessageUpdate(0, "Solver", tStr)
            TraceUpdate(tStr)

        End If

        'reinstate values for physpropalgorithm

        If InitFlag And initOk Then Call modPhysProp.Terminate()
        Call Cooperate()

    End Sub

    ''' <summary>
    ''' Checks the inlet pressure drop for sources under check vavle
    ''' </summary>
    ''' <param name="InitFlag"></param>
    ''' <param name="Valve"></param>
    ''' <remarks>It assumes that gauge inlet check option has been selected and Inlet pressure drop
    ''' is more than the allowed percentage of set pressure.
    '''</remarks>
    Public Sub CheckInletPresDrop(ByRef InitFlag As Boolean, ByRef Valve As IUnitOp)
        On Error Resume Next
        ' Only a clsPsv valve is checked, and any other device clears the flag.
        If TypeName(Valve) = "clsPsv" Then
            Dim psv As clsPsv
            Dim userinletCheckPresAllowance As Double
            psv = Valve

            ' With the gauge check on, atmospheric pressure is removed from MAWP first, so the
            ' allowance is a percentage of gauge pressure.
            If Solver.GaugeInletCheck = 1 Then
                userinletCheckPresAllowance = Solver.AtmosphericPressure
            Else
                userinletCheckPresAllowance = 0
            End If
            ' InletFlowCheck is a percentage. Example: InletFlowCheck 3, MAWP 11.013 and
            ' atmospheric 1.013 give a limit of 0.03 x 10 = 0.3.
            If NonRecoverablePresDrop > 0.01 * Solver.InletFlowCheck * (psv.MAWP - userinletCheckPresAllowance) Then
                HasProblemDp = True
            Else
                HasProblemDp = False
            End If
        Else
            HasProblemDp = False
        End If
    End Sub

    Public Sub ClearInletPresDrop()

        StaticPresDrop = NOT_DEFINED_VALUE
        TotalPresDrop = NOT_DEFINED_VALUE
        NonRecoverablePresDrop = NOT_DEFINED_VALUE
        HasProblemDp = False
        InletVelocity = NOT_DEFINED_VALUE
        InletVelocityUsed = NOT_DEFINED_VALUE
        InletDensity = NOT_DEFINED_VALUE
    End Sub

    ''' <summary>
    ''' Only the name, key and Ignored flag are copied. The itemName setter upper-cases the name
    ''' into the key, and the key is then overwritten with the source's own key.
    ''' </summary>
    Public Sub CopyStatus(ByRef From As clsSourceData)
        With From
            itemName = .itemName 'used in retrieve..
            lclKey = .Key 'should be unique in scenario, SO NO PROBLEM setting key?
            Ignored = .Ignored

        End With
    End Sub

    ''' <summary>
    ''' Cp, densities, transport properties, Vapour, Liquid, FlowPath and SPL are not copied. A copy
    ''' needs Calculate before those are valid.
    ''' </summary>
    Public Sub Copy(ByRef From As clsSourceData)

        With From
            itemName = .itemName
            Ignored = .Ignored
            MassFlow = .MassFlow
            PresAllow = .PresAllow
            PresRate = .PresRate
            PresCalc = .PresCalc
            TempCalc = .TempCalc
            SonicCalc = .SonicCalc
            PresIn = .PresIn
            TempIn = .TempIn
            TempOut = .TempOut
            TempSpec = .TempSpec
            ChokeMethod = .ChokeMethod
            LossMethod = .LossMethod
            VleMethod = .VleMethod
            k = .k
            Z = .Z
            Basis = .Basis
            MolWt = .MolWt
            FluidType = .FluidType
            Energy = .Energy
            Enthalpy = .Enthalpy
            Entropy = .Entropy
            Quality = .Quality
            tempincalc = .tempincalc

            RatedFlow = .RatedFlow
            Contingency = .Contingency
            SizeMethod = .SizeMethod
        End With


        ' The composition is copied into the existing Composition object, so Composition must not
        ' be Nothing here.
        Composition.Copy(From.Composition)

        NonRecoverablePresDrop = From.NonRecoverablePresDrop
        StaticPresDrop = From.StaticPresDrop
        TotalPresDrop = From.TotalPresDrop
        InletVelocity = From.InletVelocity
        InletVelocityUsed = From.InletVelocityUsed
        InletDensity = From.InletDensity


        HasProblem = From.HasProblem
        HasProblemDp = From.HasProblemDp
        HasProblemVel = From.HasProblemVel
        HasProblemMach = From.HasProblemMach
        HasProblemChoke = From.HasProblemChoke
        HasProblemRhoV2 = From.HasProblemRhoV2
        HasProblemPres = From.HasProblemPres
        HasProblemTemp = From.HasProblemTemp

        With From
            Isentropic = .Isentropic
            HemCd = .HemCd
            HemCdLiq = .HemCdLiq
            KbUser = .KbUser
            RuptureDisc = .RuptureDisc

            'xxxxxxx ep
            HeaderVapourFraction = .HeaderVapourFraction
            HeaderVapourMolWt = .HeaderVapourMolWt
            TwoPhase = .TwoPhase
            Incomp = .Incomp
            IncompTran = .IncompTran
            Isothermal = .Isothermal


            LockReliefPressure = .LockReliefPressure
            LockMABP = .LockMABP
            LockRatedFlow = .LockRatedFlow

            DenCalc = .DenCalc
            VelCalc = .VelCalc
            VelCalcUsed = .VelCalcUsed
            IsSubCooled = .IsSubCooled
            IsChoked = .IsChoked

        End With

    End Sub

    Public ReadOnly Property ItemDescription() As String
        Get
            ItemDescription = "Scenario Source Data"
        End Get
    End Property

    Public Property itemName() As String
        Get
            itemName = lclItemName
        End Get
        Set(ByVal Value As String)
            ' The key is the upper-cased name, so two names that differ only in case give the same
            ' key. Example: "Src-1" gives "SRC-1".
            lclItemName = Value
            lclKey = UCase(Value)
        End Set
    End Property

    Public ReadOnly Property Key() As String
        Get
            Key = lclKey
        End Get
    End Property

    Public ReadOnly Property PresTotalCalc() As Double
        Get
            On Error Resume Next
            If PresCalc = NOT_DEFINED_VALUE Then
                PresTotalCalc = NOT_DEFINED_VALUE
            ElseIf DenCalc = NOT_DEFINED_VALUE Or VelCalc = NOT_DEFINED_VALUE Then
                PresTotalCalc = NOT_DEFINED_VALUE
            Else
                ' Total pressure is static pressure plus 0.000005 x density x velocity squared. An
                ' undefined input gives an undefined result. Example: PresCalc 5, DenCalc 10 and
                ' VelCalc 100 give 5.5.
                PresTotalCalc = PresCalc + (0.000005 * DenCalc * VelCalc ^ 2)
            End If
        End Get
    End Property

    Public ReadOnly Property PresTotalCalcUsed() As Double
        Get
            On Error Resume Next
            If PresCalc = NOT_DEFINED_VALUE Then
                PresTotalCalcUsed = NOT_DEFINED_VALUE
            ElseIf DenCalc = NOT_DEFINED_VALUE Or VelCalcUsed = NOT_DEFINED_VALUE Then
                PresTotalCalcUsed = NOT_DEFINED_VALUE
            Else
                PresTotalCalcUsed = PresCalc + (0.000005 * DenCalc * VelCalcUsed ^ 2)
            End If
        End Get
    End Property

    Public ReadOnly Property InletPresTotalCalc() As Double
        Get
            On Error Resume Next
            If InletDensity = NOT_DEFINED_VALUE Or InletVelocity = NOT_DEFINED_VALUE Then
                InletPresTotalCalc = NOT_DEFINED_VALUE
            Else
                ' The inlet total uses PresIn as the static part with the inlet density and
                ' velocity, independent of PresCalc.
                InletPresTotalCalc = PresIn + (0.000005 * InletDensity * InletVelocity ^ 2)
            End If
        End Get
    End Property

    Public ReadOnly Property InletPresTotalCalcUsed() As Double
        Get
            On Error Resume Next
            If InletDensity = NOT_DEFINED_VALUE Or InletVelocityUsed = NOT_DEFINED_VALUE Then
                InletPresTotalCalcUsed = NOT_DEFINED_VALUE
            Else
                InletPresTotalCalcUsed = PresIn + (0.000005 * InletDensity * InletVelocityUsed ^ 2)
            End If
        End Get
    End Property

    Public ReadOnly Property MachNo() As Double
        Get
            On Error Resume Next
            ' A zero or negative velocity or sonic speed gives NOT_DEFINED_VALUE rather than 0.
            If SonicCalc > 0 And VelCalc > 0 Then MachNo = VelCalc / SonicCalc Else MachNo = NOT_DEFINED_VALUE
        End Get
    End Property

    Public ReadOnly Property MachNoUsed() As Double
        Get
            On Error Resume Next
            If SonicCalc > 0 And VelCalcUsed > 0 Then MachNoUsed = VelCalcUsed / SonicCalc Else MachNoUsed = NOT_DEFINED_VALUE
        End Get
    End Property

    Public ReadOnly Property RhoV2Calc() As Double
        Get
            On Error Resume Next
            If DenCalc = NOT_DEFINED_VALUE Or VelCalc = NOT_DEFINED_VALUE Then
                RhoV2Calc = NOT_DEFINED_VALUE
            Else
                RhoV2Calc = DenCalc * VelCalc ^ 2
            End If
        End Get
    End Property

    Public ReadOnly Property RhoV2CalcUsed() As Double
        Get
            On Error Resume Next
            If DenCalc = NOT_DEFINED_VALUE Or VelCalcUsed = NOT_DEFINED_VALUE Then
                RhoV2CalcUsed = NOT_DEFINED_VALUE
            Else
                RhoV2CalcUsed = DenCalc * VelCalcUsed ^ 2
            End If
        End Get
    End Property

    Public Property LockReliefPressure() As Integer
        Get
            On Error Resume Next
            LockReliefPressure = lclLockReliefPressure
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            lclLockReliefPressure = Value
        End Set
    End Property

    Public Property LockRatedFlow() As Integer
        Get
            On Error Resume Next
            LockRatedFlow = lclLockRatedFlow
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            lclLockRatedFlow = Value
        End Set
    End Property

    Public Property LockMABP() As Integer
        Get
            On Error Resume Next
            LockMABP = lclLockMABP
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            lclLockMABP = Value
        End Set
    End Property

    Public ReadOnly Property Vapour() As clsPhase
        Get
            Vapour = mVapour
        End Get
    End Property

    Public ReadOnly Property Liquid() As clsPhase
        Get
            Liquid = mLiquid
        End Get
    End Property

    ''' <summary>
    ''' Inlet pressure drops, inlet velocities and HasProblemDp are not reset here.
    ''' ClearInletPresDrop handles those.
    ''' </summary>
    Public Sub Clear()
        On Error Resume Next

        SonicCalc = NOT_DEFINED_VALUE
        PresCalc = NOT_DEFINED_VALUE
        VelCalc = NOT_DEFINED_VALUE
        VelCalcUsed = NOT_DEFINED_VALUE
        TempCalc = NOT_DEFINED_VALUE
        DenCalc = NOT_DEFINED_VALUE

        VfCalc = NOT_DEFINED_VALUE
        EnthalpyCalc = NOT_DEFINED_VALUE
        StagnationEnthalpy = NOT_DEFINED_VALUE
        StagnationEnthalpyCalc = NOT_DEFINED_VALUE
        HasProblem = False
        HasProblemVel = False
        HasProblemMach = False
        HasProblemChoke = False
        HasProblemRhoV2 = False
        HasProblemPres = False
        HasProblemTemp = False
    End Sub

    Public Property SPL() As Double
        Get
            SPL = lclSPL
        End Get
        Set(ByVal Value As Double)
            lclSPL = Value
        End Set
    End Property

    ''' <summary>
    ''' Flashes with the solver's outlet-temperature VLE and enthalpy settings instead of this
    ''' source's VleMethod. Temp and Enthalpy are both returned by reference.
    ''' </summary>
    Public Sub SourceTempForOutletEstimate(ByRef Temp As Double, ByRef Enthalpy As Double)

        'this sub returns a VLE temp and enthalpy based on a source isentropic
        'exit gas/liquid temp, whether or not these are allowed to move from source
        'conditions is dependent upon the exit pressure->system and ormoc methods!!

        Dim ok As Integer
        Dim tempTemp As Double
        Dim phases(4) As clsPhase
        On Error Resume Next

        Call Cooperate()

        Dim tcomp As clsComposition
        Dim tstatus As Boolean
        Dim phase As Short


        'create a working composition
        tstatus = modPhysProp.Initialise(False)
        tcomp = New clsComposition
        For phase = 0 To 4
            phases(phase) = New clsPhase
        Next
        tcomp.Copy(Composition)
        tcomp.MassToMoles()
        phases(0).Composition.Copy(tcomp)

        If TempSpec = 0 Then
            ok = PTFlash("", Solver.VLESourceOutletTemp, Solver.EnthalpySourceOutletTemp, PresIn, TempIn, phases(0), phases(1), phases(2), phases(3), phases(4))
            Temp = TempIn
            Enthalpy = phases(0).Enthalpy
        Else
            phases(1).Fraction = 2 - TempSpec
            ' Temp is the PV flash output here, so its value on entry is overwritten with the
            ' saturation temperature.
            ok = PVFlash("", Solver.VLESourceOutletTemp, Solver.EnthalpySourceOutletTemp, PresIn, Temp, phases(0), phases(1), phases(2), phases(3), phases(4))

            If TempSpec = 1 Then
                tempTemp = Temp + TempIn
            Else
                tempTemp = Temp - TempIn
            End If
            ' For a zero offset, Temp stays at the saturation temperature from the PV flash.
            If Math.Abs(TempIn) > 0.000001 Then
                ok = PTFlash("", Solver.VLESourceOutletTemp, Solver.EnthalpySourceOutletTemp, PresIn, tempTemp, phases(0), phases(1), phases(2), phases(3), phases(4))
                Temp = tempTemp
            End If

            Enthalpy = phases(0).Enthalpy
        End If

        ' Terminate is called only when the Initialise at the start of this routine succeeded.
        If tstatus Then Call modPhysProp.Terminate()
        Call Cooperate()

    End Sub

End Class
