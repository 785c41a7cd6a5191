' Works out the upstream pressure at each inlet of a junction where one or two inlet pipes join a
' single outlet, starting from the outlet's downstream pressure and working back.
' PressureCalcMixer first reads the inlet diameters, temperatures, phases and flows and sums them
' into a total flow. It takes the outlet pressure and chooses a branch by connector completeness
' and LossMethod, which sets the body pressure and then each inlet pressure through
' loss-coefficient and size-change steps. Last, it writes density, velocity, sound speed and
' pressure back into each inlet segment result. Class fields hold the shared state: the body
' values (PresBody, VelBody, SonicBody, DenBody, MachBody), the Miller/Gardel status flags, and
' QrLast, which keeps damped K values from one call to the next.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class clsTee
    Implements IUnitOp

    '---------------------------------------------------------------------------------------
    ' Procedure : PressureCalcMixer
    ' DateTime  : 7/12/2008 15:41
    ' Purpose   : Perform pressure path
    '---------------------------------------------------------------------------------------

    Private Function PressureCalcMixer(ByRef LstInlet As Collection, ByRef LstInletIdx As Collection, ByRef LstOutlet As Collection, ByRef LstOutletIdx As Collection, ByRef Dbody As Double) As Double

        ' Any runtime error is skipped and execution goes on at the next statement, so a failing
        ' call leaves its target at its earlier value (often zero) rather than stopping the
        ' calculation; when the outlet pressure is set, the function still reaches the end and
        ' returns 0.
        On Error Resume Next

        '---------------------------------------------------------------------------------
        'Shared
        Dim PhaseOut As clsPhase
        ' AppStatus is True only when there are exactly two inlets. AppStatus2 comes back from
        ' PressureConAnalyse and gates the Miller K lookup. AppStatus3 is a copy of it that gates
        ' the Gardel lookup.
        Dim DinKas As Double, AppStatus As Boolean, AppStatus2 As Boolean, AppStatus3 As Boolean, AreaIn As Double
        Dim k As Double
        Dim MassFlowTot As Double
        Dim MassFlowBranch As Double
        ' PipeNoIn is the 1-based position in LstInlet of the inlet that gets the reduced diameter
        ' and volume ratio in methods 2, 3 and 5; a value of -1 means no such inlet, and the
        ' fallbacks below handle that case.
        Dim PipeNoIn As Short
        Dim PipeCoSizeFlows As Short
        Dim Dpara As Double
        ' PipeCheck and PipeCoCheck have three slots (0 to 2), are filled by PressureConAnalyse,
        ' and are passed unchanged to every K function below.
        Dim PipeCheck(2) As Short
        Dim PipeCoCheck(2) As Short
        Dim AreaOut As Double
        Dim AreaPipe As Double
        Dim PoutKas As Double
        Dim TDOut1 As Double
        Dim OutPipe As clsPipe
        Dim OutSegRes As clsSegRes
        Dim Msg As String
        '---------------------------------------------------------------------------------
        'Miller Incompressible Model
        Dim DinU As Double
        '---------------------------------------------------------------------------------
        'Calculation of Dynamic Pressure Cin
        Const EnKas As Double = 0.000005
        ' These three are used only by LossMethod 4, where the outlet's dynamic term is added to
        ' the static outlet pressure.
        Dim Rout As Double, VelOut As Double, PoutsTotal As Double
        '---------------------------------------------------------------------------------
        'Pressure dependant results from Miller
        Dim QrTemp As Double, DinTemp As Double
        ' These are outputs of TeeMillerKasMixer and are cleared before each call, so they
        ' describe only the current inlet's lookup.
        Dim KOutOfRange As Boolean, KExtrapolated As Boolean
        '---------------------------------------------------------------------------------
        'Phase arrays
        Dim LstPhase(4) As clsPhase
        ' The per-inlet arrays declared with upper bound 1 have two slots, and each one is indexed
        ' by the inlet loop counter minus one.
        Dim Inphase(1) As clsPhase
        Dim JunctionNo As Short
        '---------------------------------------------------------------------------------
        'Inlet values
        Dim InPipe(1) As clsPipe
        Dim InSegRes(1) As clsSegRes
        Dim Din(1) As Double
        Dim TinKas(1) As Double
        Dim MassFlowIn(1) As Double
        ' PresBodyVec holds each inlet's pressure as it is built up in stages: every step takes
        ' the previous value as its downstream pressure and overwrites it, and the final loop
        ' copies the last value into the inlet segment.
        Dim PresBodyVec(1) As Double
        Dim VelIn(1) As Double
        Dim SonicIn(1) As Double
        Dim DenIn(1) As Double
        '---------------------------------------------------------------------------------
        InitPhases(LstPhase)
        'Reset the Miller and Gardel status flags
        SuspectMiller = False
        ' These class-level flags are set only by the Miller and Gardel branches below, so
        ' clearing them first means that after the call they describe this call alone.
        SuspectMillerExtrapolated = False
        SuspectMillerTooLow = False
        BadMiller = False
        BadGardel = False

        'Start store for flow splitting
        isTee = False

        'Set up (pressure path) flags
        If LstInlet.Count = 2 Then AppStatus = True
        ' The by-reference outputs PipeCheck, PipeCoCheck, PipeNoIn and AppStatus2 all come from
        ' this call; it has to run before the K lookups and the PipeNoIn tests below.
        PressureConAnalyse(LstInlet, PipeCheck, LstOutlet, PipeCoCheck, PipeNoIn, PipeCoSizeFlows, Dpara, AppStatus2)

        ' Taking the copy here means the Gardel branch sees the same connection result that the
        ' Miller branch would.
        AppStatus3 = AppStatus2

        'Initialise a number of values associated with any specific calculation by this unit
        MassFlowTot = 0
        Dim LoopCounter As Short
        ' LstInlet and LstInletIdx are 1-based collections walked in step, so the Idx item at the
        ' same position picks the segment index inside that inlet's SegRes.
        For LoopCounter = 1 To LstInlet.Count

            'Get the pipe coming from the inlet end
            InPipe(LoopCounter - 1) = LstInlet.Item(LoopCounter)

            'Get inlet diameters
            Din(LoopCounter - 1) = LstInlet.Item(LoopCounter).Internal

            'Segment, Phase(s) and Stream(s)
            InSegRes(LoopCounter - 1) = LstInlet.Item(LoopCounter).SegRes
            'Getting inlet temperatures
            TinKas(LoopCounter - 1) = InSegRes(LoopCounter - 1).Temp(LstInletIdx.Item(LoopCounter))
            'Getting inlet phase(s)
            Inphase(LoopCounter - 1) = InSegRes(LoopCounter - 1).Phase(LstInletIdx.Item(LoopCounter), 0)

            'Mass flow on inlets
            If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, LstInlet.Item(LoopCounter)) Then
                'Runs on ratedflows
                MassFlowIn(LoopCounter - 1) = Abs(InSegRes(LoopCounter - 1).RatedFlow)
            Else
                'Runs on massflow
                MassFlowIn(LoopCounter - 1) = Abs(InSegRes(LoopCounter - 1).MassFlow)
            End If

            ' Flows are added as absolute values, so a reversed inlet still counts as positive;
            ' inlets of 30 and 70 give MassFlowTot = 100, which feeds the body pressure and the
            ' branch shares below.
            MassFlowTot += MassFlowIn(LoopCounter - 1)

        Next LoopCounter

        ' Only the first outlet is read; its pressure, temperature and phase set the downstream
        ' condition for every branch.
        OutPipe = LstOutlet.Item(1)
        'Segment, Phase(s) and Stream(s)
        OutSegRes = LstOutlet.Item(1).SegRes
        'Outlet Pipe diameter initialization
        AreaOut = LstOutlet.Item(1).Internal

        'Getting outlet pressure
        PoutKas = OutSegRes.Pres(LstOutletIdx.Item(1))
        'Getting TDOut (Needed for K)
        TDOut1 = OutSegRes.Temp(LstOutletIdx.Item(1))
        'Getting Outlet phase
        PhaseOut = OutSegRes.Phase(LstOutletIdx.Item(1), 0)

        ' -32767 marks an outlet pressure that is not yet set. In that case the sentinel is passed
        ' straight back, and no inlet segment is touched.
        If PoutKas = -32767 Then
            PressureCalcMixer = -32767

            'Frictional pressure drop, depending on given method
        Else
            'Incompressible pressure drop approach
            If AppStatus = False And ConnectorIfIncomplete = 1 Then

                'Incomplete connector
                Select Case Incomp
                    ' Incomp = 4 selects the ideal entry calculation in this incomplete-connector
                    ' case and in every body calculation below.
                    Case 4
                        'Assume a square edged sharp entry
                        PresBodyVec(0) = InletPressureIdeal(Me.ViewName, InPipe(0).ViewName, OutPipe.ViewName, Din(0), AreaOut, MassFlowTot, PhaseOut, TinKas(0), VleMethod(LstInlet.Item(1)), PoutKas, Solver.CheckChoke, VelIn(0), SonicIn(0), DenIn(0), Isothermal)
                    Case Else
                        ' With a single inlet and an incomplete connector, only slot 0 is
                        ' computed: the total flow passes directly from the inlet diameter to the
                        ' outlet diameter with no separate body step, so PresBody is left
                        ' unchanged.
                        PresBodyVec(0) = InletPressureSizeChange(Me.ViewName, InPipe(0).ViewName, OutPipe.ViewName, Din(0), AreaOut, Angle, MassFlowTot, PhaseOut, TinKas(0), VleMethod(LstInlet.Item(1)), PoutKas, Solver.CheckChoke, VelIn(0), SonicIn(0), DenIn(0), TwoPhase, Incomp, IncompTran, Isothermal)
                End Select

                'Calculate Pressure
            Else
                ' LossMethod 0 applies only the choke-only calculation, with no size-change or K
                ' loss at the body.
                If LossMethod = 0 Then
                    If DebugLevel = 420 Then
                        Msg = "Item = " & ViewName & " : Method = 0 : Common"
                        Msg = Msg & " : Dout   = " & AreaOut
                        Msg = Msg & " : Pout   = " & PoutKas
                        Msg = Msg & " : Rout   = " & OutSegRes.Phase(LstOutletIdx.Item(1), 0).Density
                        TraceUpdate(Msg)
                    End If
                    'Calculate Pressure for Common Node
                    PresBody = InletPressureChokeOnly(Me.ViewName, Me.ViewName, Dbody, MassFlowTot, PhaseOut, TempBody, VleMethod(LstOutlet.Item(1)), PoutKas, Solver.CheckChoke, VelBody, SonicBody, DenBody)

                    ' These are Double divisions, so a zero SonicBody gives Infinity or NaN rather
                    ' than raising an error.
                    MachBody = VelBody / SonicBody
                    'Trace
                    If DebugLevel = 420 Then
                        Msg = "Item = " & ViewName & " : Method = 0 : Common"
                        Msg = Msg & " : Dbody   = " & Dbody
                        Msg = Msg & " : Pbody   = " & PresBody
                        Msg = Msg & " : Rbody   = " & DenBody
                        Msg = Msg & " : Vbody   = " & VelBody
                        Msg = Msg & " : Tbody   = " & TempBody
                        TraceUpdate(Msg)
                    End If

                    'Calculate Pressure for input nodes
                    For LoopCounter = 1 To LstInlet.Count
                        ' In method 0, each inlet is referred to the outlet pressure PoutKas
                        ' rather than to PresBody, so the body result is used only for its
                        ' velocity, density and Mach values.
                        PresBodyVec(LoopCounter - 1) = InletPressureChokeOnly(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Din(LoopCounter - 1), MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PoutKas, Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1))
                        'Trace
                        If DebugLevel = 420 Then
                            Msg = "Item = " & ViewName & " : Method = 0 : " & LoopCounter
                            Msg = Msg & " : Din   = " & Din(LoopCounter - 1)
                            Msg = Msg & " : Pin   = " & PresBodyVec(LoopCounter - 1)
                            Msg = Msg & " : Rin   = " & DenIn(LoopCounter - 1)
                            Msg = Msg & " : Vin   = " & VelIn(LoopCounter - 1)
                            Msg = Msg & " : Tin   = " & TinKas(LoopCounter - 1)
                            TraceUpdate(Msg)
                        End If
                    Next

                ElseIf LossMethod = 4 Then
                    'Enthalpy preserving, total body (through total pressure)
                    Rout = OutSegRes.Phase(LstOutletIdx.Item(1), 0).Density
                    ' AreaOut holds the outlet internal diameter and Area is applied to it; for
                    ' example, 7200 / 3600 / 1000 / 0.001 gives VelOut = 2.
                    VelOut = MassFlowTot / 3600 / Rout / Area(AreaOut)
                    ' Example: Rout = 1000 and VelOut = 2 add 0.000005 × 1000 × 4 = 0.02 to
                    ' PoutKas, giving the total pressure that the inlets are referred to.
                    PoutsTotal = PoutKas + EnKas * Rout * VelOut * VelOut

                    'Calculation of pressures at unit body
                    PresBody = InletPressureChokeOnly(Me.ViewName, Me.ViewName, Dbody, MassFlowTot, PhaseOut, TempBody, VleMethod(LstOutlet.Item(1)), PoutKas, Solver.CheckChoke, VelBody, SonicBody, DenBody)
                    MachBody = VelBody / SonicBody
                    'Calculate Pressure for input nodes
                    For LoopCounter = 1 To LstInlet.Count
                        ' The inlet pressures in method 4 use PoutsTotal, the outlet pressure plus
                        ' its velocity term, as their downstream reference, while the body line
                        ' above still uses the static PoutKas.
                        PresBodyVec(LoopCounter - 1) = InletPressureChokeOnlyTotal(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Din(LoopCounter - 1), MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PoutsTotal, Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1))
                        'Trace
                        If DebugLevel = 420 Then
                            Msg = "Item = " & ViewName & " : Method = 0 : " & LoopCounter
                            Msg = Msg & " : Din   = " & Din(LoopCounter - 1)
                            Msg = Msg & " : Pin   = " & PresBodyVec(LoopCounter - 1)
                            Msg = Msg & " : Rin   = " & DenIn(LoopCounter - 1)
                            Msg = Msg & " : Vin   = " & VelIn(LoopCounter - 1)
                            Msg = Msg & " : Tin   = " & TinKas(LoopCounter - 1)
                            TraceUpdate(Msg)
                        End If
                    Next

                ElseIf LossMethod = 1 Then
                    'Homogeneous equilibrium & fixed K's
                    If DebugLevel = 420 Then
                        Msg = "Item = " & ViewName & " : Method = 1 : Common"
                        Msg = Msg & " : Dout   = " & AreaOut
                        Msg = Msg & " : Pout   = " & PoutKas
                        Msg = Msg & " : Rout   = " & OutSegRes.Phase(LstOutletIdx.Item(1), 0).Density
                        TraceUpdate(Msg)
                    End If
                    'Calculation of pressures at unit body
                    If Incomp = 4 Then
                        'Assume a square edged sharp entry
                        PresBody = InletPressureIdeal(Me.ViewName, Me.ViewName, OutPipe.ViewName, Dbody, AreaOut, MassFlowTot, PhaseOut, TempBody, VleMethod(LstOutlet.Item(1)), PoutKas, Solver.CheckChoke, VelBody, SonicBody, DenBody, Isothermal)
                    Else
                        ' The body pressure comes from the outlet pressure across a change from
                        ' Dbody to the outlet diameter, carrying the full flow. PresBody is passed
                        ' as the last argument, so its value from an earlier call is available to
                        ' the routine.
                        PresBody = InletPressureSizeChange(Me.ViewName, Me.ViewName, OutPipe.ViewName, Dbody, AreaOut, 3.141592654, MassFlowTot, PhaseOut, TempBody, VleMethod(LstOutlet.Item(1)), PoutKas, Solver.CheckChoke, VelBody, SonicBody, DenBody, TwoPhase, Incomp, IncompTran, Isothermal, PresBody)
                    End If
                    MachBody = VelBody / SonicBody
                    'Trace
                    If DebugLevel = 420 Then
                        Msg = "Item = " & ViewName & " : Method = 1 : Common"
                        Msg = Msg & " : DbOut = " & Dbody
                        Msg = Msg & " : PbOut = " & PresBody
                        Msg = Msg & " : RbOut = " & DenBody
                        Msg = Msg & " : VbOut = " & VelBody
                        Msg = Msg & " : TbOut = " & TempBody
                        TraceUpdate(Msg)
                    End If

                    'Mass flow used for branching
                    If AppStatus Then
                        ' The branch flow is the sum of both inlets when there are exactly two;
                        ' otherwise it is only the first inlet's flow, and each inlet's share of
                        ' it sets that inlet's effective diameter when PartialBody is not 0.
                        MassFlowBranch = MassFlowIn(0) + MassFlowIn(1)
                    Else
                        MassFlowBranch = MassFlowIn(0)
                    End If

                    'Calculate Pressure for input nodes
                    For LoopCounter = 1 To LstInlet.Count

                        ' TeeKasMixer gives a fixed K for this inlet position, depending only on
                        ' the connection arrays and Angle, so with method 1 it does not change
                        ' with flow.
                        k = TeeKasMixer(LoopCounter, PipeCheck, PipeCoCheck, Angle)

                        ' This first stage goes from PresBody to the body side of this inlet using
                        ' Dbody on both sides and the body temperature; the entry stage below then
                        ' takes this value as its downstream pressure.
                        PresBodyVec(LoopCounter - 1) = InletPressureFixedK(Me.ViewName, Me.ViewName, Me.ViewName, Dbody, Dbody, k, 1, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TempBody, VleMethod(LstInlet.Item(LoopCounter)), PresBody, Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), Isothermal)

                        'Trace
                        If DebugLevel = 420 Then
                            Msg = "Item = " & ViewName & " : Method = 1 : " & LoopCounter
                            Msg = Msg & " : DbIn  = " & Dbody
                            Msg = Msg & " : PbIn  = " & PresBodyVec(LoopCounter - 1)
                            Msg = Msg & " : RbIn  = " & DenIn(LoopCounter - 1)
                            Msg = Msg & " : VbIn  = " & VelIn(LoopCounter - 1)
                            Msg = Msg & " : TbIn  = " & TempBody
                            Msg = Msg & " : K     = " & k
                            TraceUpdate(Msg)
                        End If

                        ' With PartialBody = 0, each inlet enters the whole body diameter; with
                        ' any other value, it enters a diameter scaled to its share of the branch
                        ' flow.
                        If PartialBody = 0 Then

                            If Incomp = 4 Then
                                PresBodyVec(LoopCounter - 1) = InletPressureIdeal(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Me.ViewName, Din(LoopCounter - 1), Dbody, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PresBodyVec(LoopCounter - 1), Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), Isothermal)
                            Else
                                ' The entry from the inlet pipe diameter Din into Dbody is applied
                                ' on top of the K stage, so the inlet pressure includes both
                                ' losses in sequence.
                                PresBodyVec(LoopCounter - 1) = InletPressureSizeChange(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Me.ViewName, Din(LoopCounter - 1), Dbody, 3.141592654, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PresBodyVec(LoopCounter - 1), Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), TwoPhase, Incomp, IncompTran, Isothermal, PresBodyVec(LoopCounter - 1))
                            End If

                        Else
                            'Branching time
                            If MassFlowBranch > 0 Then
                                'Mass flow share
                                DinU = Dbody * Sqrt(MassFlowIn(LoopCounter - 1) / MassFlowBranch)
                                'Boundary checking
                                If DinU > Dbody Then
                                    ' DinU = Dbody × sqrt(share) makes the entered area
                                    ' proportional to the flow share. For example, with Dbody =
                                    ' 0.2 and flows 30 and 70, the diameters are 0.2 × sqrt(0.3) ≈
                                    ' 0.110 and 0.2 × sqrt(0.7) ≈ 0.167. The result is capped at
                                    ' Dbody.
                                    DinU = Dbody
                                End If
                                ' The floor of 0.000001 keeps a zero-flow inlet from producing a
                                ' zero diameter in the entry calculation.
                                If DinU < 0.000001 Then
                                    DinU = 0.000001
                                End If
                            Else
                                ' When the branch flow is zero, every inlet gets the minimum
                                ' diameter and no share is computed, which avoids dividing by
                                ' zero.
                                DinU = 0.000001
                            End If

                            If Incomp = 4 Then
                                PresBodyVec(LoopCounter - 1) = InletPressureIdeal(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Me.ViewName, Din(LoopCounter - 1), DinU, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PresBodyVec(LoopCounter - 1), Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), Isothermal)
                            Else
                                ' This is the same entry step as the PartialBody = 0 case, except
                                ' that the downstream diameter is the flow-scaled DinU.
                                PresBodyVec(LoopCounter - 1) = InletPressureSizeChange(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Me.ViewName, Din(LoopCounter - 1), DinU, 3.141592654, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PresBodyVec(LoopCounter - 1), Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), TwoPhase, Incomp, IncompTran, Isothermal, PresBodyVec(LoopCounter - 1))
                            End If

                        End If

                        If DebugLevel = 420 Then
                            Msg = "Item = " & ViewName & " : Method = 1 : " & LoopCounter
                            Msg = Msg & " : Din  = " & Din(LoopCounter - 1)
                            Msg = Msg & " : Pin  = " & PresBodyVec(LoopCounter - 1)
                            Msg = Msg & " : Rin  = " & DenIn(LoopCounter - 1)
                            Msg = Msg & " : Vin  = " & VelIn(LoopCounter - 1)
                            Msg = Msg & " : Tin  = " & TinKas(LoopCounter - 1)
                            TraceUpdate(Msg)
                        End If

                    Next

                ElseIf LossMethod = 2 Or LossMethod = 3 Then
                    'Mixer section Miller incomp
                    If LossMethod = 2 Then
                        ' Method 2 passes JunctionNo 0 and method 3 passes JunctionNo 1 to the
                        ' Miller lookup; apart from that, the two methods follow the same path.
                        JunctionNo = 0
                    Else
                        JunctionNo = 1
                    End If

                    If DebugLevel = 420 Then
                        Msg = "Item = " & ViewName & " : Method = 2 : Common"
                        Msg = Msg & " : Dout   = " & AreaOut
                        Msg = Msg & " : Pout   = " & PoutKas
                        Msg = Msg & " : Rout   = " & OutSegRes.Phase(LstOutletIdx.Item(1), 0).Density
                        TraceUpdate(Msg)
                    End If
                    'Calculation of pressures at unit body

                    If Incomp = 4 Then
                        'Assume a square edged sharp entry
                        PresBody = InletPressureIdeal(Me.ViewName, Me.ViewName, OutPipe.ViewName, Dbody, AreaOut, MassFlowTot, PhaseOut, TempBody, VleMethod(LstOutlet.Item(1)), PoutKas, Solver.CheckChoke, VelBody, SonicBody, DenBody, Isothermal)
                    Else
                        ' As in method 1, the body pressure comes from the outlet across the
                        ' Dbody-to-outlet change with the full flow, and it is the downstream
                        ' reference for every inlet below.
                        PresBody = InletPressureSizeChange(Me.ViewName, Me.ViewName, OutPipe.ViewName, Dbody, AreaOut, 3.141592654, MassFlowTot, PhaseOut, TempBody, VleMethod(LstOutlet.Item(1)), PoutKas, Solver.CheckChoke, VelBody, SonicBody, DenBody, TwoPhase, Incomp, IncompTran, Isothermal, PresBody)
                    End If
                    MachBody = VelBody / SonicBody
                    'Trace
                    If DebugLevel = 420 Then
                        Msg = "Item = " & ViewName & " : Method = 2 : Common"
                        Msg = Msg & " : DbOut = " & Dbody
                        Msg = Msg & " : PbOut = " & PresBody
                        Msg = Msg & " : RbOut = " & DenBody
                        Msg = Msg & " : VbOut = " & VelBody
                        Msg = Msg & " : TbOut = " & TempBody
                        TraceUpdate(Msg)
                    End If

                    'Calculate Pressure for input nodes
                    If PipeNoIn <> -1 Then
                        ' This loop only finds inlet PipeNoIn and caps its diameter at Dbody, so
                        ' DinKas can never exceed the body diameter.
                        For LoopCounter = 1 To LstInlet.Count
                            If LoopCounter = PipeNoIn Then
                                If Din(LoopCounter - 1) > Dbody Then
                                    DinKas = Dbody
                                Else
                                    DinKas = Din(LoopCounter - 1)
                                End If

                                Exit For
                            End If
                        Next

                    Else
                        ' With no designated K inlet, the diameter comes from connection object 2
                        ' when there is one, or else defaults to the body diameter, which gives an
                        ' area ratio of 1.
                        If ConObject(2) IsNot Nothing Then
                            DinKas = ConObject(2).Internal
                        Else
                            'Tee as a cross may end up here
                            DinKas = Dbody
                        End If
                    End If

                    ' This is the area ratio of the K inlet to the body; for example, 0.1 / 0.2
                    ' gives 0.25. It is then clamped to 0..1, so a larger connection still reads
                    ' as 1.
                    AreaIn = (DinKas / Dbody) ^ 2
                    AreaIn = BoundMe(AreaIn, 0.0#, 1.0#)

                    If PipeNoIn = -1 Then
                        QrTemp = 0
                    Else
                        With InSegRes(PipeNoIn - 1)
                            ' This is the volume-flow share of the K inlet: mass share × body
                            ' density / inlet density. For example, 30 / 100 × 900 / 1000 = 0.27.
                            ' The result is clamped to 0..1.
                            QrTemp = MassFlowIn(PipeNoIn - 1) * DenBody / (.Phase(LstInletIdx.Item(PipeNoIn), 0).Density * MassFlowTot)
                        End With
                        QrTemp = BoundMe(QrTemp, 0.0#, 1.0#)
                    End If

                    'No iteration here but a loop for k evaluation
                    For LoopCounter = 1 To LstInlet.Count

                        ' When PressureConAnalyse reports an incomplete connection, every inlet
                        ' uses BadMillerK, and BadMiller marks the result.
                        If Not AppStatus2 Then
                            'Incomplete technology connects, assume Bad K value
                            k = BadMillerK
                            BadMiller = True
                        Else
                            KOutOfRange = False
                            KExtrapolated = False
                            ' The Miller K depends on the inlet position, the connection arrays,
                            ' Angle, the area ratio, the volume ratio and JunctionNo. The two
                            ' flags come back set when the point is out of range or extrapolated.
                            k = TeeMillerKasMixer(LoopCounter, PipeCheck, PipeCoCheck, Angle, AreaIn, QrTemp, JunctionNo, lclMillerExtrapolate, KOutOfRange, KExtrapolated)
                            ' If both flags are set, the extrapolated path wins and
                            ' SuspectMillerTooLow ends up False. SuspectMillerExtrapolated is set
                            ' only when lclMillerExtrapolate is -1.
                            If KOutOfRange Or KExtrapolated Then
                                SuspectMiller = True
                                ' SuspectMillerK is overwritten for each suspect inlet, so after
                                ' the loop it holds the K of the last suspect inlet.
                                SuspectMillerK = k
                                If KExtrapolated Then
                                    SuspectMillerTooLow = False
                                    If lclMillerExtrapolate = -1 Then
                                        SuspectMillerExtrapolated = True
                                    Else
                                        SuspectMillerExtrapolated = False
                                    End If
                                Else
                                    SuspectMillerTooLow = True
                                    SuspectMillerExtrapolated = False
                                End If
                            End If
                        End If

                        'QrU Damping
                        If QrDamp And QrLast(LoopCounter - 1) <> -32767 Then
                            ' The damping moves halfway from the previous K toward the new one;
                            ' for example, a last value of 0.4 and a new value of 1.0 give 0.7. A
                            ' QrLast value of -32767 means no history, and then the raw K is used.
                            k = QrLast(LoopCounter - 1) + 0.5 * (k - QrLast(LoopCounter - 1))
                        End If
                        ' The damped K is stored per inlet slot and kept between calls, so the
                        ' next call damps from this value. Methods 2, 3 and 5 share the same
                        ' QrLast slots.
                        QrLast(LoopCounter - 1) = k

                        'Get the input Diameter - if we are at the K input then reduce the area

                        If LoopCounter = PipeNoIn Then
                            ' Only the K inlet enters through its reduced diameter DinKas; every
                            ' other inlet is treated as entering at the full body diameter.
                            DinTemp = DinKas
                        Else
                            DinTemp = Dbody
                        End If

                        ' The K loss goes from PresBody to the body side of this inlet; the total
                        ' flow and the body density are also passed, so the loss can be scaled
                        ' against the combined stream.
                        PresBodyVec(LoopCounter - 1) = InletPressureMillerK(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Me.ViewName, 0, DinTemp, Dbody, k, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PresBody, Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), Isothermal, MassFlowTot, DenBody)

                        'Trace
                        If DebugLevel = 420 Then
                            Msg = "Item = " & ViewName & " : Method = 2 : " & LoopCounter
                            Msg = Msg & " : DbIn  = " & DinKas
                            Msg = Msg & " : PbIn  = " & PresBodyVec(LoopCounter - 1)
                            Msg = Msg & " : RbIn  = " & DenIn(LoopCounter - 1)
                            Msg = Msg & " : VbIn  = " & VelIn(LoopCounter - 1)
                            Msg = Msg & " : TbIn  = " & TinKas(LoopCounter - 1)
                            Msg = Msg & " : K     = " & k
                            Msg = Msg & " : Ar    = " & AreaIn
                            Msg = Msg & " : Qr    = " & QrTemp
                            TraceUpdate(Msg)
                        End If

                        If LoopCounter = PipeNoIn Then
                            DinTemp = DinKas
                        Else
                            DinTemp = Dbody
                        End If
                        ' The inlet pipe's own size change, from Din to DinTemp, is applied after
                        ' the K stage, with the K result as its downstream pressure.
                        PresBodyVec(LoopCounter - 1) = InletPressureSizeChange(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Me.ViewName, Din(LoopCounter - 1), DinTemp, 3.141592654, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PresBodyVec(LoopCounter - 1), Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), TwoPhase, Incomp, IncompTran, Isothermal, PresBodyVec(LoopCounter - 1))

                        'Trace
                        If DebugLevel = 420 Then
                            Msg = "Item = " & ViewName & " : Method = 2 : " & LoopCounter
                            Msg = Msg & " : Din   = " & Din(LoopCounter - 1)
                            Msg = Msg & " : Pin   = " & PresBodyVec(LoopCounter - 1)
                            Msg = Msg & " : Rin   = " & DenIn(LoopCounter - 1)
                            Msg = Msg & " : Vin   = " & VelIn(LoopCounter - 1)
                            Msg = Msg & " : Tin   = " & TinKas(LoopCounter - 1)
                            TraceUpdate(Msg)
                        End If
                    Next

                ElseIf LossMethod = 5 Then
                    'Mixer section Gardel
                    If DebugLevel = 420 Then
                        Msg = "Item = " & ViewName & " : Method = 2 : Common"
                        Msg = Msg & " : Dout   = " & AreaOut
                        Msg = Msg & " : Pout   = " & PoutKas
                        Msg = Msg & " : Rout   = " & OutSegRes.Phase(LstOutletIdx.Item(1), 0).Density
                        TraceUpdate(Msg)
                    End If

                    'Calculation of pressures at unit body
                    If Incomp = 4 Then
                        'Assume a square edged sharp entry
                        PresBody = InletPressureIdeal(Me.ViewName, Me.ViewName, OutPipe.ViewName, Dbody, AreaOut, MassFlowTot, PhaseOut, TempBody, VleMethod(LstOutlet.Item(1)), PoutKas, Solver.CheckChoke, VelBody, SonicBody, DenBody, Isothermal)
                    Else
                        PresBody = InletPressureSizeChange(Me.ViewName, Me.ViewName, OutPipe.ViewName, Dbody, AreaOut, 3.141592654, MassFlowTot, PhaseOut, TempBody, VleMethod(LstOutlet.Item(1)), PoutKas, Solver.CheckChoke, VelBody, SonicBody, DenBody, TwoPhase, Incomp, IncompTran, Isothermal, PresBody)
                    End If
                    MachBody = VelBody / SonicBody
                    'Trace
                    If DebugLevel = 420 Then
                        Msg = "Item = " & ViewName & " : Method = 2 : Common"
                        Msg = Msg & " : DbOut = " & Dbody
                        Msg = Msg & " : PbOut = " & PresBody
                        Msg = Msg & " : RbOut = " & DenBody
                        Msg = Msg & " : VbOut = " & VelBody
                        Msg = Msg & " : TbOut = " & TempBody
                        TraceUpdate(Msg)
                    End If

                    'Calculate Pressure for input nodes
                    If PipeNoIn <> -1 Then
                        For LoopCounter = 1 To LstInlet.Count
                            If LoopCounter = PipeNoIn Then
                                If Din(LoopCounter - 1) > Dbody Then
                                    DinKas = Dbody
                                Else
                                    DinKas = Din(LoopCounter - 1)
                                End If

                                Exit For
                            End If
                        Next
                    Else
                        If ConObject(2) IsNot Nothing Then
                            DinKas = ConObject(2).Internal
                        Else
                            'Tee as a cross may end up here
                            DinKas = Dbody
                        End If
                    End If

                    AreaIn = (DinKas / Dbody) ^ 2
                    AreaIn = BoundMe(AreaIn, 0.0#, 1.0#)

                    If PipeNoIn = -1 Then
                        QrTemp = 0
                    Else
                        With InSegRes(PipeNoIn - 1)
                            QrTemp = MassFlowIn(PipeNoIn - 1) * DenBody / (.Phase(LstInletIdx.Item(PipeNoIn), 0).Density * MassFlowTot)
                        End With
                        QrTemp = BoundMe(QrTemp, 0.0#, 1.0#)
                    End If

                    'No iteration here but a loop for k evaluation
                    For LoopCounter = 1 To LstInlet.Count
                        ' Gardel is gated by AppStatus3, the copy of the connection result. When
                        ' that result is false, K is 0 and BadGardel marks the result; no suspect
                        ' flags are set on this path.
                        If Not AppStatus3 Then
                            'Incomplete technology connections
                            'Assume a BAD K value
                            k = 0
                            BadGardel = True
                        Else
                            ' Unlike the Miller lookup, the Gardel lookup takes no junction number
                            ' and returns no range or extrapolation flags.
                            k = TeeGardelKasMixer(LoopCounter, PipeCheck, PipeCoCheck, Angle, AreaIn, QrTemp)
                        End If

                        'QrU Damping
                        If QrDamp And QrLast(LoopCounter - 1) <> -32767 Then
                            ' The same halfway damping as in the Miller branch is applied here,
                            ' using the same QrLast slots, so a switch between methods damps from
                            ' the other method's last K.
                            k = QrLast(LoopCounter - 1) + 0.5 * (k - QrLast(LoopCounter - 1))
                        End If
                        QrLast(LoopCounter - 1) = k

                        'Get the input Diameter - if we are at the K input then reduce the area

                        If LoopCounter = PipeNoIn Then
                            DinTemp = DinKas
                        Else
                            DinTemp = Dbody
                        End If

                        ' The Gardel K goes through the same K-stage routine as the Miller K,
                        ' starting from PresBody.
                        PresBodyVec(LoopCounter - 1) = InletPressureMillerK(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Me.ViewName, 0, DinTemp, Dbody, k, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PresBody, Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), Isothermal, MassFlowTot, DenBody)

                        'Trace
                        If DebugLevel = 420 Then
                            Msg = "Item = " & ViewName & " : Method = 2 : " & LoopCounter
                            Msg = Msg & " : DbIn  = " & DinKas
                            Msg = Msg & " : PbIn  = " & PresBodyVec(LoopCounter - 1)
                            Msg = Msg & " : RbIn  = " & DenIn(LoopCounter - 1)
                            Msg = Msg & " : VbIn  = " & VelIn(LoopCounter - 1)
                            Msg = Msg & " : TbIn  = " & TinKas(LoopCounter - 1)
                            Msg = Msg & " : K     = " & k
                            Msg = Msg & " : Ar    = " & AreaIn
                            Msg = Msg & " : Qr    = " & QrTemp
                            TraceUpdate(Msg)
                        End If

                        If LoopCounter = PipeNoIn Then
                            DinTemp = DinKas
                        Else
                            DinTemp = Dbody
                        End If

                        ' As in the Miller branch, the inlet pipe's size change is applied last,
                        ' so the final inlet pressure includes the body, K and entry losses in
                        ' order.
                        PresBodyVec(LoopCounter - 1) = InletPressureSizeChange(Me.ViewName, InPipe(LoopCounter - 1).ViewName, Me.ViewName, Din(LoopCounter - 1), DinTemp, 3.141592654, MassFlowIn(LoopCounter - 1), Inphase(LoopCounter - 1), TinKas(LoopCounter - 1), VleMethod(LstInlet.Item(LoopCounter)), PresBodyVec(LoopCounter - 1), Solver.CheckChoke, VelIn(LoopCounter - 1), SonicIn(LoopCounter - 1), DenIn(LoopCounter - 1), TwoPhase, Incomp, IncompTran, Isothermal, PresBodyVec(LoopCounter - 1))

                        'Trace
                        If DebugLevel = 420 Then
                            Msg = "Item = " & ViewName & " : Method = 2 : " & LoopCounter
                            Msg = Msg & " : Din   = " & Din(LoopCounter - 1)
                            Msg = Msg & " : Pin   = " & PresBodyVec(LoopCounter - 1)
                            Msg = Msg & " : Rin   = " & DenIn(LoopCounter - 1)
                            Msg = Msg & " : Vin   = " & VelIn(LoopCounter - 1)
                            Msg = Msg & " : Tin   = " & TinKas(LoopCounter - 1)
                            TraceUpdate(Msg)
                        End If
                    Next

                End If

            End If

            'Set Inputs and update segment depending values
            For LoopCounter = 1 To LstInlet.Count
                ' Area is applied to the inlet pipe's own internal diameter, so the velocities
                ' written below refer to the pipe and not to the body.
                AreaPipe = Area(LstInlet.Item(LoopCounter).Internal)

                ' The density written here is the one found by the inlet pressure steps; both
                ' velocity formulas below divide by it.
                With InSegRes(LoopCounter - 1)
                    'Update density
                    .Phase(LstInletIdx.Item(LoopCounter), 0).Density = DenIn(LoopCounter - 1)
                    'Update velocity
                    .Velocity(LstInletIdx.Item(LoopCounter)) = Abs(InSegRes(LoopCounter - 1).MassFlow) / (AreaPipe * 3600 * DenIn(LoopCounter - 1))
                    'Velocity used
                    .VelocityUsed(LstInletIdx.Item(LoopCounter)) = MassFlowIn(LoopCounter - 1) / (AreaPipe * 3600 * DenIn(LoopCounter - 1))
                    'Speed of sound to pipe
                    .SpeedOfSound(LstInletIdx.Item(LoopCounter)) = SonicIn(LoopCounter - 1)
                    ' Velocity uses the segment's actual mass flow, while VelocityUsed uses the
                    ' flow this calculation actually used, which is the rated flow when rated-flow
                    ' mode applies. The two are equal otherwise.
                    .Pres(LstInletIdx.Item(LoopCounter)) = PresBodyVec(LoopCounter - 1)
                End With
            Next

            ' A return value of 0 means the inlet segments were updated; the only other return
            ' value is the -32767 sentinel from the unset-outlet case.
            PressureCalcMixer = 0
            ' isTee is cleared both on entry and on this exit, so it is always False after a
            ' completed update.
            isTee = False
        End If
    End Function

End Class
