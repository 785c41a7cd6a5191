' Reports the solver's settings, runs the pressure solve for one scenario and then runs the
' follow-up checks on the converged network. PreProcess writes the settings report and can run on
' its own. RateIndexedScenario switches Scenarios.Current to the requested scenario and loads that
' scenario's calculation sequence and tear data into the shared CalcSeq, PresSeq, TearNodes and
' TearPipes fields. It then clears old results through EraseResults and picks one of three
' pressure solvers. After a successful or kept solve, PostCalculateSPL, CalculateInvalidOrifice
' and CalculateInternalChoking walk the same CalcSeq. They also read mChokeStatusTracker, which
' RateIndexedScenario empties at the start of each run.
Option Strict Off
Option Explicit On

Partial Public Class clsSolver
    
#Region "Solver Data"

#End Region

#Region "Interface Restricted Data"

#End Region

#Region "Interface Functions & Procedures"

    ''' <summary>
    ''' Writes the calculation basis as "Basis" messages: general limits and tolerances,
    ''' unit-dependent ambient values, feature switches, methods and material temperature limits. On
    ''' Error Resume Next means a failing line is skipped and the rest of the report is still
    ''' written.
    ''' </summary>
    Public Sub PreProcess()
        Dim Banner As String
        Dim StartTime As Date

        On Error Resume Next

        ' A single captured time is used for both parts of the banner, so the time and the date
        ' cannot disagree.
        StartTime = Date.Now
        Banner = "Calculations Started At " & StartTime.ToShortTimeString() & " On " & StartTime.ToShortDateString()
        TraceUpdate(Banner)

        MessageUpdate(2, "Basis", "GENERAL")
        MessageUpdate(2, "Basis", "Properties Iterations  Limit = " & String.Format("{0:0}", IterationsProperties))
        MessageUpdate(2, "Basis", "Loop Iterations  Limit = " & String.Format("{0:0}", IterationsLoops))
        ' The "0.00E-00" pattern prints in scientific notation, so a tolerance of 0.001 is shown
        ' as "1.00E-03 %".
        MessageUpdate(2, "Basis", "Properties Pressure Tolerance = " & String.Format("{0:0.00E-00}", PresTolProperties) & " " & "%")
        MessageUpdate(2, "Basis", "Unit Operations Pressure Tolerance = " & String.Format("{0:0.00E-00}", PresTolUnitOps) & " " & "%")
        MessageUpdate(2, "Basis", "Loop Pressure Tolerance = " & String.Format("{0:0.00E-00}", PresTolLoops) & " " & "%")
        MessageUpdate(2, "Basis", "Loop Mass Balance Tolerance = " & String.Format("{0:0.00E-00}", MassTol) & " " & "%")
        MessageUpdate(2, "Basis", "Properties Damping Factor = " & String.Format("{0:0.00E-00}", DamperProperties))
        MessageUpdate(2, "Basis", "Loop Damping Factor = " & String.Format("{0:0.00E-00}", DamperLoops))

        ' Units 0 prints the stored values unchanged with metric labels. Any other setting applies
        ' the standard bar-to-psia, Celsius-to-Fahrenheit and m/s-to-ft/s factors and offsets, so
        ' the stored values are metric. For example, 1.01325 bar times 14.5037626 gives about
        ' 14.696 psia.
        If Preferences.Units = 0 Then


            MessageUpdate(2, "Basis", "Atmospheric Pressure = " & ExtendedFormat(AtmosphericPressure, 1, 0, "0.00000", True) & " " & "bar abs")
            MessageUpdate(2, "Basis", "Ambient Temperature = " & ExtendedFormat(AmbientTemperature, 1, 0, "0.00", True) & " " & "C")
            MessageUpdate(2, "Basis", "Wind Velocity = " & ExtendedFormat(WindSpeed, 1, 0, "0.00", True) & " " & "m/s")

        Else

            MessageUpdate(2, "Basis", "Atmospheric Pressure = " & ExtendedFormat(AtmosphericPressure, 14.5037626, 0, "0.00000", True) & " " & "psia")
            MessageUpdate(2, "Basis", "Ambient Temperature = " & ExtendedFormat(AmbientTemperature, 1.8, 32, "0.00", True) & " " & "F")
            MessageUpdate(2, "Basis", "Wind Velocity = " & ExtendedFormat(WindSpeed, 3.2808, 0, "0.00", True) & " " & "ft/s")

        End If

        MessageUpdate(2, "Basis", "Length Multiplier = " & String.Format("{0:0.00}", LengthMultiplier))
        MessageUpdate(2, "Basis", "Calculation Mode = " & lstCalcMode(Mode))

        If RatedFlow = Enums.fntYesNo.fntYes Then

            MessageUpdate(2, "Basis", "Rated Flow For Tailpipes = Enabled")

        Else

            MessageUpdate(2, "Basis", "Rated Flow For Tailpipes = Disabled")

        End If

        If WarnPressureBasis = Enums.NodeStatisPressureBasis.TotalPressure Then

            MessageUpdate(2, "Basis", "Basis For Pressure Warnings = Total Pressure")

        Else

            MessageUpdate(2, "Basis", "Basis For Pressure Warnings = Static Pressure")

        End If

        If RatedFlowNodes = Enums.fntYesNo.fntYes Then

            MessageUpdate(2, "Basis", "Rated Flow For Nodes Attached To Tailpipes = Enabled")

        Else

            MessageUpdate(2, "Basis", "Rated Flow For Nodes Attached To Tailpipes = Disabled")

        End If

        If RatedFlowInlet = Enums.fntYesNo.fntYes Then

            MessageUpdate(2, "Basis", "Rated Flow For Inlet Pipes = Enabled")

        Else

            MessageUpdate(2, "Basis", "Rated Flow For Inlet Pipes = Disabled")

        End If

        MessageUpdate(2, "Basis", "Inlet Pipe Pressure Drop Warning At " & String.Format("{0:0.0}", MassTol) & " " & "%")

        If HeatTransfer = Enums.fntYesNo.fntYes Then

            MessageUpdate(2, "Basis", "Heat Transfer Calculations = Enabled")

        Else

            MessageUpdate(2, "Basis", "Heat Transfer Calculations = Disabled")

        End If
        If RadiativeExternal = Enums.fntYesNo.fntYes Then

            MessageUpdate(2, "Basis", "Radiative External Heat Transfer Coefficient = Enabled")

        Else

            MessageUpdate(2, "Basis", "Radiative External Heat Transfer Coefficient = Disabled")

        End If

        If CalcIgnoredSources = Enums.fntYesNo.fntYes Then

            MessageUpdate(2, "Basis", "Calculations For Ignored Sources = Enabled")

        Else

            MessageUpdate(2, "Basis", "Calculations For Ignored Sources = Disabled")

        End If

        If IgnoreSourceSizeChangeWhenSizing = Enums.fntYesNo.fntYes Then

            MessageUpdate(2, "Basis", "Source To Pipe Size Changes Ignored in Design Mode = Enabled")

        Else

            MessageUpdate(2, "Basis", "Source To Pipe Size Changes Ignored in Design Mode = Disabled")

        End If

        If UseKineticEnergy = Enums.fntYesNo.fntYes Then

            MessageUpdate(2, "Basis", "Kinetic Energy Used In Energy Balance = Enabled")

            Select Case KineticEnergyBasis

                Case Enums.fntEnergyKinetic.fntEnergyKineticVelocity

                    MessageUpdate(2, "Basis", "Source Inlet Kinetic Energy From Inlet Pipe Velocity")

                Case Enums.fntEnergyKinetic.fntEnergyKineticDiameter

                    MessageUpdate(2, "Basis", "Source Inlet Kinetic Energy From Inlet Pipe Diameter")

                Case Enums.fntEnergyKinetic.fntEnergyKineticZero

                    MessageUpdate(2, "Basis", "Zero Source Inlet Kinetic Energy")

            End Select

            If IgnoreSepKineticEnergy = Enums.fntYesNo.fntYes Then

                MessageUpdate(2, "Basis", "Ignore Kinetic Energy In Energy Balance For Separators = Enabled")

            Else

                MessageUpdate(2, "Basis", "Ignore Kinetic Energy In Energy Balance For Separators = Disabled")

            End If

        Else

            MessageUpdate(2, "Basis", "Kinetic Energy Used In Energy Balance = Disabled")

        End If

        ' AllScenarios 0 names the current scenario number and 1 means all scenarios. Any other
        ' value is reported as selected scenarios.
        If AllScenarios = 0 Then

            MessageUpdate(2, "Basis", "Calculation For Scenario " & String.Format("{0:0}", Scenarios.Current))

        ElseIf AllScenarios = 1 Then

            MessageUpdate(2, "Basis", "Calculation For All Scenarios")

        Else

            MessageUpdate(2, "Basis", "Calculation For Selected Scenarios")

        End If

        MessageUpdate(2, "Basis", "METHODS")
        ' Each method setting is shifted by one when it indexes its name list, so a setting of 0
        ' reads entry 1 of the list. The calculation mode at the top is used without that shift.
        MessageUpdate(2, "Basis", "VLE Method = " & lstVle(vle + 1))
        MessageUpdate(2, "Basis", "Enthalpy Method = " & lstEnthalpy(Enthalpy + 1))
        MessageUpdate(2, "Basis", "Horizontal Pipes = " & lstAll(Horizontal + 1))
        MessageUpdate(2, "Basis", "Inclined Pipes = " & lstAll(Inclined + 1))
        MessageUpdate(2, "Basis", "Vertical Pipes = " & lstAll(Vertical + 1))
        MessageUpdate(2, "Basis", "Two Phase Elements = " & String.Format("{0:0}", Elements))
        MessageUpdate(2, "Basis", "Friction Factor Method = " & lstFrictionFactor(FrictionFactor + 1))

        MessageUpdate(2, "Basis", "WARNINGS")

        If Preferences.Units = 0 Then


            ' Index 0 of the temperature limit arrays is carbon steel and index 1 is stainless
            ' steel. The same Celsius-to-Fahrenheit pair as above converts them in the other
            ' branch.
            MessageUpdate(2, "Basis", "Minimum Temperature For Carbon Steel = " & ExtendedFormat(lclMinTemp(0), 1, 0, "0.00", True) & " " & "C")
            MessageUpdate(2, "Basis", "Maximum Temperature For Carbon Steel = " & ExtendedFormat(lclMaxTemp(0), 1, 0, "0.00", True) & " " & "C")
            MessageUpdate(2, "Basis", "Minimum Temperature For Stainless Steel = " & ExtendedFormat(lclMinTemp(1), 1, 0, "0.00", True) & " " & "C")
            MessageUpdate(2, "Basis", "Maximum Temperature For Stainless Steel = " & ExtendedFormat(lclMaxTemp(1), 1, 0, "0.00", True) & " " & "C")

        Else

            MessageUpdate(2, "Basis", "Minimum Temperature For Carbon Steel = " & ExtendedFormat(lclMinTemp(0), 1.8, 32, "0.00", True) & " " & "F")
            MessageUpdate(2, "Basis", "Maximum Temperature For Carbon Steel = " & ExtendedFormat(lclMaxTemp(0), 1.8, 32, "0.00", True) & " " & "F")
            MessageUpdate(2, "Basis", "Minimum Temperature For Stainless Steel = " & ExtendedFormat(lclMinTemp(1), 1.8, 32, "0.00", True) & " " & "F")
            MessageUpdate(2, "Basis", "Maximum Temperature For Stainless Steel = " & ExtendedFormat(lclMaxTemp(1), 1.8, 32, "0.00", True) & " " & "F")

        End If

    End Sub
    ''' <summary>
    ''' Clears every segment result and every source data entry of Scenarios.Active only.
    ''' RateIndexedScenario switches Current before calling it, so this clears the scenario being
    ''' rated. On Error Resume Next lets the loops continue past an item whose Clear fails.
    ''' </summary>
    Public Sub EraseResults()

        Dim objSegRes As clsSegRes
        Dim AddObj As clsSourceData

        On Error Resume Next

        Cooperate()

        For Each objSegRes In Scenarios.Active.SegRes

            objSegRes.Clear()

        Next objSegRes

        For Each AddObj In Scenarios.Active.SourceData

            AddObj.Clear()

        Next AddObj

        Cooperate()

    End Sub
    ''' <summary>
    ''' Runs one scenario, selected by zero-based Index. It returns False when loop analysis failed,
    ''' there is no flowing source, the forced loop shape is unsupported, KO drums sit in a
    ''' multiphase loop, the solve did not converge, or the run was stopped.
    ''' </summary>
    Private Function RateIndexedScenario(ByRef Index As Integer, ByRef DoPost As Boolean, Optional ByRef Save As Boolean = False) As Boolean

        Dim CurrentSave As Short
        Dim NoReturn As Short
        Dim objPipe As clsPipe
        Dim objUnitOp As IUnitOp
        Dim Conver As Boolean
        Dim objPsv As clsPsv
        Dim objVlv As clsVlv
        Dim objTee As clsTee
        Dim objHSep As clsHSep
        Dim SourceCount As Short
        Dim FlowBleedCount As Short
        Dim objUnit As IUnitOp
        Dim objScenario As clsScenario

        RateIndexedScenario = True

        ' Index is zero-based but Scenarios.Current is one-based, so Index 0 rates scenario 1. The
        ' previous value is restored at DoneScenario on every path.
        CurrentSave = Scenarios.Current
        Scenarios.Current = Index + 1
        objScenario = Scenarios.Active
        objScenario.Dirty = True

        ' Reset per run. It becomes True further down only when separators exist and the
        ' non-convergent loop method is in use.
        LoopWithSeparators = False
        ' Emptied first so that choke records from an earlier scenario are not analysed or
        ' reported by CalculateInternalChoking for this one.
        mChokeStatusTracker.ClearAll()

        If CalcSeqs(Index) Is Nothing Then

            DiagnosticMessage("Unable To Calculate Due To Failed Loop Analysis", Enums.fntMsgType.fntError, 1, 1)

            RateIndexedScenario = False

        Else

            If NoPoint(Index) = True Then

                DiagnosticMessage("Unable To Calculate Since No Active Non Zero Flow Sources", Enums.fntMsgType.fntError, 1, 1)

                RateIndexedScenario = False

            Else

                ' Counts relief and control valves in the sequence. The convergent loop solver is
                ' only forced when exactly two such sources and exactly one loop exist. Otherwise
                ' the run ends through DoneScenario with False.
                SourceCount = 0

                For Each objUnit In CalcSeqs(Index)

                    If objUnit.ItemType = ObjectTypeConstants.objReliefValve Or objUnit.ItemType = ObjectTypeConstants.objControlValve Then
                        SourceCount = SourceCount + 1
                    End If

                Next objUnit

                If IsLoopCalc(Index) = True And LoopMethod = Enums.fntLoopSolver.fntConvergent Then ' loop calculation
                    If SourceCount <> 2 Or LoopCount(Index) <> 1 Then
                        DiagnosticMessage("Unable To Force Convergent Solver", Enums.fntMsgType.fntError, 1, 1)

                        RateIndexedScenario = False
                        GoTo DoneScenario

                    End If
                End If
                ' if the network is looped/split and KO drums are present in the loops
                If IsLoopCalc(Index) = True And LoopMethod <> Enums.fntLoopSolver.fntConvergent And BadSepCount(Index) > 0 And CBool(Multiphase) Then

                    ' This check does not jump to DoneScenario, so the scenario is still solved.
                    ' It can even be marked Done, while the function reports False.
                    DiagnosticMessage("Networks where KO drums are present within a loop may not converge for multi-phase systems", Enums.fntMsgType.fntError, 1, 1)
                    RateIndexedScenario = False

                End If

                If IsLoopCalc(Index) = True And LoopMethod = Enums.fntLoopSolver.fntConvergent Then ' loop calculation
                    DiagnosticMessage("Tear Pipe Flow Estimates Ignored", Enums.fntMsgType.fntMessage, 1, 1)

                End If
                ' only pressure drop is supported in the flow bleeds when part of Looped network
                FlowBleedCount = 0

                For Each objUnit In CalcSeqs(Index)

                    If objUnit.ItemType = ObjectTypeConstants.objFlowBleed Then
                        FlowBleedCount = FlowBleedCount + 1
                    End If

                Next objUnit

                If IsLoopCalc(Index) = True And LoopMethod <> Enums.fntLoopSolver.fntConvergent And FlowBleedCount > 0 Then ' loop calculation
                    DiagnosticMessage("Only pressure drop is supported in flow bleeds when the flow bleeds are part of a looped/split Networks", Enums.fntMsgType.fntMessage, 1, 1)

                End If

                If TotalSeps > 0 And LoopMethod <> Enums.fntLoopSolver.fntConvergent Then
                    LoopWithSeparators = True
                End If

                ' The per-scenario results of loop analysis are copied into the shared working
                ' fields that the solvers and post-calculation methods read.
                CalcSeq = CalcSeqs(Index)
                PresSeq = PresSeqs(Index)
                TearNodes = TearNodess(Index)
                TearPipes = TearPipess(Index)

                ' Every pipe and node is first excluded. Only units in this scenario's sequence
                ' are then re-enabled, so units left over from another scenario stay out of the
                ' solve.
                For Each objUnitOp In Pipes

                    objUnitOp.CanCalc = False
                    objUnitOp.IsTear = False

                Next objUnitOp

                For Each objUnitOp In Nodes

                    objUnitOp.CanCalc = False
                    objUnitOp.IsTear = False

                Next objUnitOp

                ' NoReturn is the one-based position of the unit within CalcSeq. The third unit in
                ' the sequence, for example, reads InEnds(Index)(3), BalEnds(Index)(3) and
                ' TearEnds(Index)(3).
                NoReturn = 0

                For Each objUnitOp In CalcSeq

                    NoReturn = NoReturn + 1
                    objUnitOp.CanCalc = True

                    ' Only three-connection tees and horizontal separators need in, balance and
                    ' tear ends. Other three-connection types are left untouched.
                    If objUnitOp.ConCount = 3 Then

                        Select Case objUnitOp.ItemType

                            Case ObjectTypeConstants.objTee

                                objTee = objUnitOp

                                objTee.InEnd = InEnds(Index)(NoReturn)
                                objTee.BalEnd = BalEnds(Index)(NoReturn)
                                objTee.TearEnd = TearEnds(Index)(NoReturn)

                            Case ObjectTypeConstants.objHsep

                                objHSep = objUnitOp

                                objHSep.InEnd = InEnds(Index)(NoReturn)
                                objHSep.BalEnd = BalEnds(Index)(NoReturn)
                                objHSep.TearEnd = TearEnds(Index)(NoReturn)

                        End Select

                    End If

                Next objUnitOp

                ' Tear flags are set after the blanket reset above, so only this scenario's tear
                ' pipes and nodes end up marked.
                For Each objUnitOp In TearPipes
                    objUnitOp.IsTear = True
                Next objUnitOp

                For Each objUnitOp In TearNodes
                    objUnitOp.IsTear = True
                Next objUnitOp

                'Phase Property Results are rather large.  So we will create them only when required unless set to always show.
                'If the scenario is re-analyzed with new settings then remove and re-create again.

                If Preferences.ViewPhaseProperties = False Then
                    ' Phase property results are created here only while the preference is off.
                    ' The matching DestroyPhaseProperties at DoneScenario uses the same condition,
                    ' so they exist only for the length of this run.
                    For Each objPipe In Pipes

                        objPipe.SegRes.CreatePhaseProperties()

                    Next objPipe
                End If

                ' The status starts as no error and is changed only when the solver fails to
                ' converge. Active is checked before and after erasing so that a stop request
                ' skips the solve.
                mEngineStatus = Enums.fntEngineStatus.fntHasNoError
                If Active = False Then GoTo DoneScenario

                EraseResults()
                If Active = False Then GoTo DoneScenario

                ' Pressures are initialised before any solver runs. A network without loops uses
                ' SolvePressures_Convergant. A looped network uses SolvePressures_SimpleSplit
                ' under the convergent method and SolvePressures_Complex otherwise.
                Init_Pressures()

                If IsLoopCalc(Index) = False Then
                    Conver = SolvePressures_Convergant()
                Else
                    If LoopMethod = Enums.fntLoopSolver.fntConvergent Then
                        Conver = SolvePressures_SimpleSplit()
                    Else
                        Conver = SolvePressures_Complex()
                    End If

                End If

                Dim SolverName As String = GetFrameworkCurrentScenarioName()
                If Conver = False Then
                    RateIndexedScenario = False
                    mEngineStatus = Enums.fntEngineStatus.fntHasError
                    MessageUpdate(0, "Solver", "Scenario: " & SolverName & " Failed To Converge")
                End If
                If Active = True Then
                    ' Post-calculations run on a converged solve, or on a failed one when KeepBad
                    ' is yes.
                    If Conver = True Or KeepBad = Enums.fntYesNo.fntYes Then

                        For Each objUnit In CalcSeq

                            Select Case objUnit.ItemType

                                Case ObjectTypeConstants.ObjPipe
                                    objPipe = objUnit
                                    ' Pipe density-velocity, Mach and noise calculations are
                                    ' skipped when the upstream property pressure still holds
                                    ' -32767.
                                    If objPipe.SegRes.PresProp(Enums.fntPipeEnd.fntUpstream) <> -32767 Then objPipe.RhoV2()
                                    If objPipe.SegRes.PresProp(Enums.fntPipeEnd.fntUpstream) <> -32767 Then objPipe.MachNo()
                                    If objPipe.SegRes.PresProp(Enums.fntPipeEnd.fntUpstream) <> -32767 Then objPipe.Noise()

                                Case ObjectTypeConstants.objReliefValve
                                    ' Valve Pressure is recalculated only when the Enthalpy
                                    ' setting is nonzero.
                                    If Enthalpy <> 0 Then
                                        objPsv = objUnit
                                        objPsv.Pressure()
                                    End If
                                Case ObjectTypeConstants.objControlValve
                                    If Enthalpy <> 0 Then

                                        objVlv = objUnit
                                        objVlv.Pressure()
                                    End If

                            End Select

                        Next objUnit

                        ' Runs after the pipe and valve post-calculations above.
                        If IsAIVCalculationEnabled = True Then
                            PostCalculateSPL()
                        End If


                        Call CalculateInvalidOrifice()

                        Call CalculateInternalChoking()

                    End If
                End If

                ' A stop during solving or post-calculation discards the results just produced and
                ' reports False.
                If Active = False Then
                    RateIndexedScenario = False
                    EraseResults()
                Else

                    If Active = False Then GoTo DoneScenario

                    If Conver = True Or KeepBad = Enums.fntYesNo.fntYes Then

                        ' Done is set on the same condition that allowed the post-calculations to
                        ' run.
                        Scenarios.Active.Done = True

                    End If

                End If

            End If

        End If

DoneScenario:
        Scenarios.Current = CurrentSave

        If Preferences.ViewPhaseProperties = False Then
            For Each objPipe In Pipes

                objPipe.SegRes.DestroyPhaseProperties()

            Next objPipe
        End If

        ' Clears the status line whether the run succeeded, failed or was stopped.
        StatusUpdate(1, "")
    End Function
    ''' <summary>
    ''' Returns the field itself, so callers work on the same tracker that RateIndexedScenario
    ''' clears and the choke methods read.
    ''' </summary>
    Friend Function GetChokeStatusTracker() As ChokeStatusTracker
        Return mChokeStatusTracker
    End Function

    ''' <summary>
    ''' Works out values through each unit's CalculateSPL, using SPLDone to record which units have
    ''' finished.
    ''' </summary>
    Public Sub PostCalculateSPL()
        Dim objUnitOp As IUnitOp
        Dim LoopTracker As Integer

        ' All flags are reset so that results from an earlier run do not count.
        For Each objUnitOp In CalcSeq
            objUnitOp.SPLDone = False
        Next

        ' Control and relief valves are tried first. A valve whose CalculateSPL returns False
        ' stays unfinished and is retried in the passes below.
        For Each objUnitOp In CalcSeq
            If objUnitOp.ItemType = ObjectTypeConstants.objControlValve Or objUnitOp.ItemType = ObjectTypeConstants.objReliefValve Then
                If objUnitOp.CalculateSPL = True Then objUnitOp.SPLDone = True
            End If
        Next
        ' Repeated passes over the unfinished units continue while at least one unit finishes per
        ' pass. Since the set of units is finite, this ends. For example, if a pass finishes two
        ' units and the next finishes none, the loop stops and any remaining units keep SPLDone
        ' False.
        Do

            LoopTracker = 0

            For Each objUnitOp In CalcSeq
                If objUnitOp.SPLDone = False Then
                    If objUnitOp.CalculateSPL = True Then
                        objUnitOp.SPLDone = True
                        LoopTracker += 1
                    End If
                End If
            Next
        Loop Until LoopTracker = 0

    End Sub
    ''' <summary>
    ''' Warns about choked flow found inside units. Pipes, relief valves and control valves produce
    ''' no message here.
    ''' </summary>
    Public Sub CalculateInternalChoking()
        Dim objUnitOp As IUnitOp

        ' Choke types must be analysed first, because the lists of invisible chokes queried below
        ' depend on AnalyzeChokeType having run.
        DetermineUnitOpsWithInternalChoking()

        For Each objUnitOp In CalcSeq
            If objUnitOp.ItemType = ObjectTypeConstants.ObjPipe Then
                'do nothing

            ElseIf objUnitOp.ItemType = ObjectTypeConstants.objReliefValve Then
                'do nothing

            ElseIf objUnitOp.ItemType = ObjectTypeConstants.objControlValve Then
                'do nothing


            ElseIf objUnitOp.ItemType = ObjectTypeConstants.objTip Then

                ' Flare tips get a message about their exit. Every other unit in the sequence gets
                ' a message about its inside, one warning per unit with any invisible choke.
                If mChokeStatusTracker.getInvisibleChokes(objUnitOp.ViewName).Count > 0 Then
                    MessageUpdate(Enums.fntMsgType.fntWarning, "ChokedFlow", "Choked Flow detected at exit of following flaretip: " + objUnitOp.ViewName + " in Scenario: " + modGlobal.GetFrameworkCurrentScenarioName)
                End If


            Else
                If mChokeStatusTracker.getInvisibleChokes(objUnitOp.ViewName).Count > 0 Then
                    MessageUpdate(Enums.fntMsgType.fntWarning, "ChokedFlow", "Choked Flow detected inside the following node: " + objUnitOp.ViewName + " in Scenario: " + modGlobal.GetFrameworkCurrentScenarioName)

                End If



            End If
        Next
    End Sub
    ''' <summary>
    ''' For each unit in the sequence, every choke the tracker holds under that unit's ViewName is
    ''' passed to AnalyzeChokeType with the unit. Lookups are keyed by ViewName alone.
    ''' </summary>
    Public Sub DetermineUnitOpsWithInternalChoking()
        ' Mark all unitops that 'can' and 'are due to have a choke condition

        Dim objUnitOp As IUnitOp
        Dim chokes As List(Of ChokeResult)
        For Each objUnitOp In CalcSeq


            chokes = mChokeStatusTracker.getAllChokes(objUnitOp.ViewName)

            For Each choke As ChokeResult In chokes
                choke.AnalyzeChokeType(objUnitOp)
            Next
        Next objUnitOp
    End Sub
  
    ''' <summary>
    ''' Adds one warning for each orifice plate in the sequence whose isValidOrifice returns False.
    ''' Other unit types are ignored.
    ''' </summary>
    Public Sub CalculateInvalidOrifice()
        Dim objUnitOp As IUnitOp

        For Each objUnitOp In CalcSeq
            If objUnitOp.ItemType = ObjectTypeConstants.objOrificePlate Then
                Dim objOrifice As clsOrifice
                ' The assignment from the interface to clsOrifice relies on Option Strict Off
                ' allowing the narrowing conversion. It is reached only for orifice plate items.
                objOrifice = objUnitOp
                If objOrifice.isValidOrifice() = False Then
                    MessageUpdate(Enums.fntMsgType.fntWarning, "InvalidOrifice", "Orifice has a diameter greater than connecting pipes: " + objUnitOp.ViewName)
                End If
            End If


        Next objUnitOp
    End Sub
#End Region
End Class
