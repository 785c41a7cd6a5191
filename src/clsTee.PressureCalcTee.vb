' Computes the pressure balance across a tee with one inlet pipe and two outlet pipes. It works
' backwards from each outlet pipe's node pressure, through the tee body, towards the inlet pipe's
' node. Flows, phases, temperatures and diameters are first read from the pipes' SegRes objects,
' and LossMethod then picks the chain of pressure steps: choke-only, total-pressure, fixed K, or
' Miller or Gardel K combined with size changes. The first outlet's chain sets the shared body
' fields PresBody, DenBody, VelBody, SonicBody and MachBody, and once carried to the inlet it also
' gives the values written back into the inlet node. The result is the body pressure implied by
' outlet 2 minus that implied by outlet 1, so it is zero when both branches agree; it is -32767
' when an outlet pressure holds that marker.
Option Strict Off
Option Explicit On

Imports System.Math
Partial Public Class clsTee
    Implements IUnitOp


    ''' <summary>
    ''' LstInlet and LstOutlet hold the connected pipes, and LstInletIdx and LstOutletIdx hold the
    ''' node index into each pipe's SegRes arrays at the tee end. Only the first inlet is read, and
    ''' the outlet arrays are sized for two outlets. Dbody is the tee body diameter used on the body
    ''' side of the steps.
    ''' </summary>
    Private Function PressureCalcTee(ByRef LstInlet As Collection, ByRef LstInletIdx As Collection, _
                                     ByRef LstOutlet As Collection, ByRef LstOutletIdx As Collection, _
                                     ByRef Dbody As Double) As Double

        '-----Local Variables-----------------------------------------------------

        Dim CondOutAv As Double, CondComb As Double
        Dim ConTypeIn As Short
        Dim VelOut(1) As Double
        Dim ConIdxIn(2) As Short, _
            DiamOut(1) As Double, ConIdxOut(2) As Short
        Dim Kasidx As Short, _
            Kas(1) As Double, _
            PresOut(1) As Double, DensityOut(1) As Double

        ' VelOutUsed and VelInUsed hold absolute mass flow (or rated flow), not velocity. The
        ' LossMethod 4 branch turns them into a velocity by dividing by 3600, density and Area.
        Dim VelOutUsed(1) As Double, VelInUsed As Double
        Dim PresBodyOutAv As Double
        Dim TempBodyAv(1) As Double
        ' PresBodyCalc holds each outlet's running pressure as it passes from step to step.
        ' Element 0 finishes as the pressure stored on the inlet node.
        Dim PresBodyCalc(1) As Double, DbodyOut As Double
        Dim DensityBodyOut(1) As Double
        Dim DbodyMin As Double
        Dim SecRes As clsSegRes, ArOut(1) As clsSegRes
        ' PresBodySave and PresBodyZero keep the pressure from the outlet 1 and outlet 2 chains
        ' before any inlet step, and their difference is the function result.
        Dim PresBodySave As Double, VelBodySonic(1) As Double
        Dim PresBodyZero As Double

        Dim ParOut(1) As clsPhase, ParIn As clsPhase
        Dim I As Short
        ' Index and Kasidx count outlets from 1, so Kasidx - 1 addresses the matching slot of the
        ' zero-based outlet arrays.
        Dim Index As Short, IndexChoked As Boolean
        Dim TempBodyOut As Double, DbodyTemp As Double
        Dim DiamBody As Double
        Dim PresRec As Short
        Dim PresInterm As Double, PresBodyMin As Double
        Dim DbodyK As Double
        Dim RecordStr As String

        Dim outMillerExtrapolate1 As Boolean
        Dim outGardelExtrapolate1 As Boolean
        Dim PhaseTrans As Boolean


        Dim DiamInTee As Double

        ' With On Error Resume Next, a statement that raises is skipped and execution continues,
        ' so the target of a failed call keeps its previous value. Floating-point division by zero
        ' does not raise here; it gives an infinite or NaN value.
        On Error Resume Next

        ' These flags are cleared on every call so they describe only this evaluation; the Miller
        ' and Gardel branches below set them again.
        SuspectMiller = False
        SuspectMillerExtrapolated = False
        SuspectMillerTooLow = False
        BadMiller = False
        BadGardel = False


        ' Kasidx, IndexChoked and the connection index arrays are read after this call and set
        ' nowhere else here, so their values come from it. Kasidx is tested against -1 below, and
        ' IndexChoked decides whether methods 2 and 3 compute a Miller K.
        Call PressureConAnalyse(LstInlet, ConIdxIn, LstOutlet, ConIdxOut, Kasidx, ConTypeIn, PresBodyOutAv, IndexChoked)

        ' PhaseTrans is a copy of IndexChoked. It gates the Gardel K in LossMethod 5 the way
        ' IndexChoked gates the Miller K in methods 2 and 3.
        PhaseTrans = IndexChoked

        Dim PipeINTEE As clsPipe
        Dim PipeOUTEE(1) As clsPipe
        ' Only the first inlet is used, so the tee is handled as one inlet feeding the outlets.
        PipeINTEE = LstInlet(1)


        'Get inlet information x IN THE TEE
        DiamInTee = LstInlet(1).Internal
        SecRes = LstInlet(1).SegRes
        ' Element 0 starts at the inlet node's current pressure. If LossMethod matches none of the
        ' branches below, this value is written back unchanged and the result is 0.
        PresBodyCalc(0) = SecRes.Pres(CShort(LstInletIdx(1)))
        ' VB And does not short-circuit, so FlowFromTailPipe is called even when RatedFlowNodes is
        ' not 1; rated flow replaces mass flow only when both conditions hold. Abs drops the flow
        ' sign, so the steps below see a flow magnitude whatever the direction.
        If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(CType(Me, IUnitOp), CType(LstInlet(1), clsPipe)) Then
            VelInUsed = Abs(SecRes.RatedFlow)
        Else
            VelInUsed = Abs(SecRes.MassFlow)
        End If

        ' TempBodyOut and ParIn are the inlet node's temperature and phase, used by the steps that
        ' end on the inlet pipe.
        TempBodyOut = SecRes.Temp(CShort(LstInletIdx(1)))
        ParIn = SecRes.Phase(CShort(LstInletIdx(1)))


        'Get outlet(s) information
        For I = 1 To LstOutlet.Count
            'Bug #58 - for tees do not multiply flow by flow multiplier
            PipeOUTEE(I - 1) = LstOutlet(I)
            DiamOut(I - 1) = LstOutlet(I).Internal
            ArOut(I - 1) = LstOutlet(I).SegRes
            VelOutUsed(I - 1) = Abs(ArOut(I - 1).MassFlow)
            ' Each outlet follows the same rated-flow rule as the inlet.
            If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(CType(Me, IUnitOp), CType(LstOutlet(I), clsPipe)) Then
                VelOutUsed(I - 1) = Abs(ArOut(I - 1).RatedFlow)
            Else
                VelOutUsed(I - 1) = Abs(ArOut(I - 1).MassFlow)
            End If
            ' Outlet temperatures and phases are taken at each outlet's tee-end node; the
            ' body-side steps use the class field TempBody instead.
            TempBodyAv(I - 1) = ArOut(I - 1).Temp(CShort(LstOutletIdx(I)))
            ParOut(I - 1) = ArOut(I - 1).Phase(CShort(LstOutletIdx(I)))
        Next I

        ' ERROR if an outlet pressure is in error
        For I = 1 To 2
            ' Both outlet slots are checked whatever LstOutlet.Count is. -32767 marks an outlet
            ' pressure in error and is passed straight back, so on this path the body fields, the
            ' inlet node and istee are left untouched.
            If ArOut(I - 1).Pres(CShort(LstOutletIdx(I))) = -32767 Then
                PressureCalcTee = -32767
                Exit Function
            End If
        Next

        'Evaluate Pbody first, if possible using the Idelchik assuming the flow divides equally in the three nodes
        If LossMethod = 0 Then

            ' In LossMethod 0 each outlet gets two choke-only steps. The first goes from the
            ' outlet pressure to the body pressure on Dbody, with that outlet's flow and phase.
            ' The second goes from the body pressure to the inlet node pressure on the inlet
            ' diameter, with the inlet flow. Both outlets run the inlet step, but only outlet 1's
            ' result in element 0 is written back later.
            For I = 1 To LstOutlet.Count
                PresOut(I - 1) = ArOut(I - 1).Pres(CShort(LstOutletIdx(I)))
                PresBodyCalc(I - 1) = InletPressureChokeOnly(ViewName, ViewName, Dbody, VelOutUsed(I - 1), _
                    ParOut(I - 1), TempBody, modIface.VleMethod(LstOutlet(I)), _
                    PresOut(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), VelBodySonic(I - 1), DensityBodyOut(I - 1))
                ' The first outlet's body step defines the shared body state; the second outlet
                ' only supplies PresBodyZero for the result.
                If I = 1 Then
                    PresBody = PresBodyCalc(I - 1)
                    DenBody = DensityBodyOut(I - 1)
                    VelBody = VelOut(I - 1)
                    SonicBody = VelBodySonic(I - 1)
                    ' MachBody is body velocity over sonic speed; a zero SonicBody gives an
                    ' infinite or NaN value rather than an error.
                    MachBody = VelBody / SonicBody
                    PresBodySave = PresBodyCalc(I - 1)
                Else
                    PresBodyZero = PresBodyCalc(I - 1)
                End If
                ' DebugLevel 420 turns on per-step trace records through TraceUpdate; they are
                ' output only and nothing below reads them.
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 0 : " & CStr(I)
                    RecordStr = RecordStr & " : Dbody   = " & CStr(Dbody)
                    RecordStr = RecordStr & " : PbOut   = " & CStr(PresBodyCalc(I - 1))
                    RecordStr = RecordStr & " : Rbout   = " & CStr(DensityBodyOut(I - 1))
                    RecordStr = RecordStr & " : Vbout   = " & CStr(VelOut(I - 1))
                    RecordStr = RecordStr & " : Tbody   = " & CStr(TempBody)
                    Call TraceUpdate(RecordStr)
                End If
                ' The body pressure just found is the starting pressure of the inlet step. The
                ' write-back below reads the VelBodySonic and DensityBodyOut slots of index 0 as
                ' inlet values.
                PresBodyCalc(I - 1) = InletPressureChokeOnly(ViewName, PipeINTEE.ViewName, DiamInTee, VelInUsed, ParIn, TempBodyOut, _
                        modIface.VleMethod(LstInlet(1)), PresBodyCalc(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), VelBodySonic(I - 1), DensityBodyOut(I - 1))
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 0 : " & CStr(I)
                    RecordStr = RecordStr & " : Din   = " & CStr(DiamInTee)
                    RecordStr = RecordStr & " : Pin   = " & CStr(PresBodyCalc(I - 1))
                    RecordStr = RecordStr & " : Rin   = " & CStr(DensityBodyOut(I - 1))
                    RecordStr = RecordStr & " : Vin   = " & CStr(VelOut(I - 1))
                    RecordStr = RecordStr & " : Tin   = " & CStr(TempBodyOut)
                    Call TraceUpdate(RecordStr)
                End If
            Next I
        ElseIf LossMethod = 4 Then
            ' LossMethod 4 makes one step per outlet and has no separate body step. The outlet's
            ' static pressure is raised to a total pressure and handed to a routine working on the
            ' inlet diameter and inlet flow.
            For I = 1 To LstOutlet.Count
                PresOut(I - 1) = ArOut(I - 1).Pres(CShort(LstOutletIdx(I)))
                Dim RhoK As Double = ArOut(I - 1).Phase(CShort(LstOutletIdx(I))).density
                ' Velocity comes from mass flow per hour: 7200 at density 1000 and Area 0.002
                ' gives 7200/3600/1000/0.002 = 1.0.
                Dim Vk As Double = VelOutUsed(I - 1) / 3600 / RhoK / Area(DiamOut(I - 1))
                ' The added term is 0.000005*rho*v^2, which is half of rho v squared times 1e-5.
                ' For rho 1000 and Vk 2 it adds 0.02 to the outlet pressure.
                Dim PresTotal As Double = PresOut(I - 1) + 0.000005 * RhoK * Vk * Vk
                ' The value found here is already the inlet-side pressure for this outlet, and it
                ' serves both as the body value and as element 0.
                PresBodyCalc(I - 1) = InletPressureChokeOnlyTotal(ViewName, PipeINTEE.ViewName, DiamInTee, VelInUsed, ParIn, TempBodyOut, modIface.VleMethod(LstInlet(1)), _
                                PresTotal, Solver.CheckChoke <> 0, VelOut(I - 1), VelBodySonic(I - 1), DensityBodyOut(I - 1))
                If I = 1 Then
                    PresBody = PresBodyCalc(I - 1)
                    DenBody = DensityBodyOut(I - 1)
                    VelBody = VelOut(I - 1)
                    SonicBody = VelBodySonic(I - 1)
                    MachBody = VelBody / SonicBody
                    PresBodySave = PresBodyCalc(I - 1)
                Else
                    PresBodyZero = PresBodyCalc(I - 1)
                End If
            Next I
        ElseIf LossMethod = 1 Then
            ' DbodyMin is the summed outlet flow magnitude. It only guards the partial-body
            ' scaling below against both outlets having no flow.
            DbodyMin = Abs(ArOut(0).MassFlow) + Abs(ArOut(1).MassFlow)
            For I = 1 To LstOutlet.Count
                PresOut(I - 1) = ArOut(I - 1).Pres(CShort(LstOutletIdx(I)))
                ' With PartialBody 0 the full body diameter is used for the outlet step. Otherwise
                ' each branch sees a body diameter reduced to its share of the inlet flow. Incomp
                ' 4 selects the ideal routine, and any other value selects the size-change
                ' routine.
                If PartialBody = 0 Then
                    If Incomp = 4 Then
                        PresBodyCalc(I - 1) = InletPressureIdeal(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, Dbody, _
                            DiamOut(I - 1), VelOutUsed(I - 1), ParOut(I - 1), _
                            TempBody, modIface.VleMethod(LstOutlet(I)), PresOut(I - 1), _
                            Solver.CheckChoke <> 0, VelBody, SonicBody, _
                            DenBody, Isothermal)
                    Else
                        PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, Dbody, _
                            DiamOut(I - 1), 3.141592654, VelOutUsed(I - 1), ParOut(I - 1), TempBody, modIface.VleMethod(LstOutlet(I)), _
                            PresOut(I - 1), Solver.CheckChoke <> 0, VelBody, _
                            SonicBody, DenBody, TwoPhase, Incomp, IncompTran, _
                            Isothermal, PresBody)
                    End If
                Else
                    If DbodyMin > 0 Then
                        ' The diameter scales with the square root of the flow split, so the
                        ' branch area is in proportion to its flow share. Dbody 0.2 with an outlet
                        ' carrying a quarter of the inlet flow gives 0.2 * Sqrt(0.25) = 0.1.
                        DbodyOut = Dbody * Sqrt(Abs(ArOut(I - 1).MassFlow / SecRes.MassFlow))
                        ' The diameter is clamped to the range 1e-6 to Dbody. An outlet flow above
                        ' the inlet flow, or a zero inlet flow giving an infinite ratio, still
                        ' yields Dbody; a near-zero share yields 1e-6 rather than zero.
                        If DbodyOut > Dbody Then DbodyOut = Dbody
                        If DbodyOut < 0.000001 Then DbodyOut = 0.000001
                    Else
                        DbodyOut = 0.000001
                    End If
                    If Incomp = 4 Then
                        PresBodyCalc(I - 1) = InletPressureIdeal(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, DbodyOut, _
                            DiamOut(I - 1), VelOutUsed(I - 1), ParOut(I - 1), _
                            TempBody, modIface.VleMethod(LstOutlet(I)), PresOut(I - 1), _
                            Solver.CheckChoke <> 0, VelBody, SonicBody, _
                            DenBody, Isothermal)
                    Else
                        PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, DbodyOut, _
                            DiamOut(I - 1), 3.141592654, VelOutUsed(I - 1), ParOut(I - 1), TempBody, modIface.VleMethod(LstOutlet(I)), _
                            PresOut(I - 1), Solver.CheckChoke <> 0, VelBody, _
                            SonicBody, DenBody, TwoPhase, Incomp, IncompTran, _
                            Isothermal, PresBody)
                    End If
                End If
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 1 : " & CStr(I)
                    RecordStr = RecordStr & " : Dbout   = " & CStr(Dbody)
                    RecordStr = RecordStr & " : PbOut   = " & CStr(PresBodyCalc(I - 1))
                    RecordStr = RecordStr & " : Rbout   = " & CStr(DensityBodyOut(I - 1))
                    RecordStr = RecordStr & " : Vbout   = " & CStr(VelOut(I - 1))
                    RecordStr = RecordStr & " : Tbout   = " & CStr(TempBody)
                    Call TraceUpdate(RecordStr)
                End If

                ' The K for this branch comes from TeeKasSplit using the connection indices and
                ' Angle. It is then applied with Dbody on both sides and with the inlet flow and
                ' phase, starting from the body pressure just found.
                Kas(I - 1) = TeeKasSplit(I, ConIdxIn, ConIdxOut, Angle)
                PresBodyCalc(I - 1) = InletPressureFixedK(ViewName, ViewName, ViewName, Dbody, Dbody, Kas(I - 1), 1, VelInUsed, _
                    ParIn, TempBody, modIface.VleMethod(LstInlet(1)), PresBodyCalc(I - 1), _
                    Solver.CheckChoke <> 0, VelOut(I - 1), VelBodySonic(I - 1), DensityBodyOut(I - 1), Isothermal)
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 1 : " & CStr(I)
                    RecordStr = RecordStr & " : Dbin   = " & CStr(Dbody)
                    RecordStr = RecordStr & " : Pbin   = " & CStr(PresBodyCalc(I - 1))
                    RecordStr = RecordStr & " : Rbin   = " & CStr(DensityBodyOut(I - 1))
                    RecordStr = RecordStr & " : Vbout   = " & CStr(VelOut(I - 1))
                    RecordStr = RecordStr & " : Tbout   = " & CStr(TempBody)
                    Call TraceUpdate(RecordStr)
                End If

                If I = 1 Then
                    PresBody = PresBodyCalc(I - 1)
                    DenBody = DensityBodyOut(I - 1)
                    VelBody = VelOut(I - 1)
                    SonicBody = VelBodySonic(I - 1)
                    MachBody = VelBody / SonicBody
                    PresBodySave = PresBodyCalc(I - 1)
                Else
                    PresBodyZero = PresBodyCalc(I - 1)
                End If
                ' Only outlet 1 continues through the size change from the body diameter to the
                ' inlet diameter. Element 0 therefore ends as the inlet node pressure, while
                ' element 1 stays at body level.
                If I = 1 Then
                    If Incomp = 4 Then
                        PresBodyCalc(I - 1) = InletPressureIdeal(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                        Dbody, VelInUsed, ParIn, TempBodyOut, modIface.VleMethod(LstInlet(1)), _
                        PresBodyCalc(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), VelBodySonic(I - 1), _
                        DensityBodyOut(I - 1), Isothermal)
                    Else
                        PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                            Dbody, 3.141592654, VelInUsed, ParIn, TempBodyOut, modIface.VleMethod(LstInlet(1)), _
                            PresBodyCalc(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                            VelBodySonic(I - 1), DensityBodyOut(I - 1), TwoPhase, Incomp, IncompTran, _
                            Isothermal, PresBodyCalc(I - 1))
                    End If
                    If DebugLevel = 420 Then
                        RecordStr = "Item = " & ViewName & " : Method = 1 : " & CStr(I)
                        RecordStr = RecordStr & " : Din   = " & CStr(DiamInTee)
                        RecordStr = RecordStr & " : Pin   = " & CStr(PresBodyCalc(I - 1))
                        RecordStr = RecordStr & " : Rin   = " & CStr(DensityBodyOut(I - 1))
                        RecordStr = RecordStr & " : Vin   = " & CStr(VelOut(I - 1))
                        RecordStr = RecordStr & " : Tin   = " & CStr(TempBodyOut)
                        Call TraceUpdate(RecordStr)
                    End If
                End If
            Next I
        ElseIf LossMethod = 2 Or LossMethod = 3 Then
            ' LossMethod 2 passes PresRec 0 and LossMethod 3 passes 1 to TeeMillerKasSplit;
            ' otherwise the two methods run the same code.
            If LossMethod = 2 Then PresRec = 0 Else PresRec = 1
            ' DbodyTemp is the smaller of the Kasidx outlet's diameter and Dbody. With no such
            ' branch (Kasidx -1), the diameter of ConObject(2) is used, or Dbody when that is
            ' Nothing.
            If Not Kasidx = -1 Then
                For Index = 1 To LstOutlet.Count
                    If Index = Kasidx Then
                        If DiamOut(Index - 1) > Dbody Then
                            DbodyTemp = Dbody
                        Else
                            DbodyTemp = DiamOut(Index - 1)
                        End If
                        Exit For
                    End If
                Next Index
            Else
                If ConObject(2) IsNot Nothing Then
                    DbodyTemp = ConObject(2).Internal
                Else
                    DbodyTemp = Dbody
                End If
            End If
            'Compute the two areas ratio

            If IndexChoked Then
                ' CondOutAv is the area ratio of DbodyTemp to Dbody, and CondComb is the
                ' volumetric flow ratio of the Kasidx branch to the inlet; both pass through
                ' BoundMe with limits 0 and 1. DbodyTemp 0.1 with Dbody 0.2 gives an area ratio of
                ' 0.25. A branch flow of 1000 at density 500 over an inlet flow of 3000 at density
                ' 500 gives 2/6 = 0.333. Both stay 0 when IndexChoked is False.
                CondOutAv = (DbodyTemp / Dbody) ^ 2
                CondOutAv = BoundMe(CondOutAv, 0, 1)
                CondComb = Abs((ArOut(Kasidx - 1).MassFlow / ArOut(Kasidx - 1).Phase(CShort(LstOutletIdx(Kasidx)), 0).density) / _
                    (SecRes.MassFlow / SecRes.Phase(CShort(LstInletIdx(1)), 0).density))
                CondComb = BoundMe(CondComb, 0, 1)
            End If

            For I = 1 To LstOutlet.Count
                PresOut(I - 1) = ArOut(I - 1).Pres(CShort(LstOutletIdx(I)))
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 2 : " & CStr(I)
                    RecordStr = RecordStr & " : Dout   = " & CStr(DbodyTemp)
                    RecordStr = RecordStr & " : Pout   = " & CStr(PresOut(I - 1))
                    RecordStr = RecordStr & " : Rout   = " & CStr(ParOut(I - 1).density)
                    RecordStr = RecordStr & " : Vout   = " & CStr(ArOut(I - 1).Velocity(CShort(LstOutletIdx(I))))
                    Call TraceUpdate(RecordStr)
                End If
                'Evaluate Pbody first, if possible using the Kas and the Idelchik
                If Not I = Kasidx Or (I = Kasidx And DiamOut(I - 1) > Dbody) Then
                    If Incomp = 4 Then
                        PresBodyCalc(I - 1) = InletPressureIdeal(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, Dbody, _
                            DiamOut(I - 1), VelOutUsed(I - 1), ParOut(I - 1), _
                            TempBody, modIface.VleMethod(LstOutlet(I)), PresOut(I - 1), _
                            Solver.CheckChoke <> 0, VelOut(I - 1), _
                            VelBodySonic(I - 1), DensityBodyOut(I - 1), Isothermal)
                    Else
                        PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, Dbody, _
                            DiamOut(I - 1), 3.141592654, VelOutUsed(I - 1), ParOut(I - 1), TempBody, modIface.VleMethod(LstOutlet(I)), _
                            PresOut(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                            VelBodySonic(I - 1), DensityBodyOut(I - 1), TwoPhase, Incomp, IncompTran, _
                            Isothermal, PresOut(I - 1))
                    End If
                Else
                    If Incomp = 4 Then
                        PresBodyCalc(I - 1) = InletPressureIdeal(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, DiamOut(I - 1), _
                            DiamOut(I - 1), VelOutUsed(I - 1), ParOut(I - 1), TempBody, modIface.VleMethod(LstOutlet(I)), _
                            PresOut(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                            VelBodySonic(I - 1), DensityBodyOut(I - 1), Isothermal)
                    Else
                        PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, DiamOut(I - 1), _
                            DiamOut(I - 1), 3.141592654, VelOutUsed(I - 1), ParOut(I - 1), TempBody, modIface.VleMethod(LstOutlet(I)), _
                            PresOut(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                            VelBodySonic(I - 1), DensityBodyOut(I - 1), TwoPhase, Incomp, IncompTran, _
                            Isothermal, PresOut(I - 1))
                    End If
                End If
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 2 : " & CStr(I)
                    RecordStr = RecordStr & " : Dbout   = " & CStr(DbodyTemp)
                    RecordStr = RecordStr & " : PbOut   = " & CStr(PresBodyCalc(I - 1))
                    RecordStr = RecordStr & " : Rbout   = " & CStr(DensityBodyOut(I - 1))
                    RecordStr = RecordStr & " : Vbout   = " & CStr(VelOut(I - 1))
                    RecordStr = RecordStr & " : Tbout   = " & CStr(TempBody)
                    Call TraceUpdate(RecordStr)
                End If

                ' Without IndexChoked no Miller K is computed; the K becomes BadMillerK and
                ' BadMiller is raised.
                If Not IndexChoked Then
                    Kas(I - 1) = BadMillerK
                    BadMiller = True
                Else
                    ' Both out flags are reset before each call, so one branch's flag does not
                    ' carry over into the next branch's test.
                    outMillerExtrapolate1 = False
                    outGardelExtrapolate1 = False
                    Kas(I - 1) = TeeMillerKasSplit(I, ConIdxIn, ConIdxOut, Angle, _
                            CondOutAv, CondComb, PresRec, lclMillerExtrapolate, outMillerExtrapolate1, outGardelExtrapolate1)
                    ' Either flag marks the K as suspect and stores it in SuspectMillerK. A Gardel
                    ' flag clears SuspectMillerTooLow and sets SuspectMillerExtrapolated only when
                    ' lclMillerExtrapolate is -1; a Miller-only flag sets SuspectMillerTooLow. A
                    ' flagged outlet 2 overwrites what outlet 1 set, but SuspectMiller itself
                    ' stays True.
                    If outMillerExtrapolate1 Or outGardelExtrapolate1 Then
                        SuspectMiller = True
                        SuspectMillerK = Kas(I - 1)
                        If outGardelExtrapolate1 Then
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
                ' The K step uses DbodyTemp as its second diameter on the Kasidx branch and Dbody
                ' elsewhere.
                If I = Kasidx Then
                    DbodyK = DbodyTemp
                Else
                    DbodyK = Dbody
                End If
                ' The K is applied from the body pressure just found, using the inlet flow and
                ' phase together with this outlet's flow in VelOutUsed.
                PresBodyCalc(I - 1) = InletPressureMillerK(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, 1, Dbody, DbodyK, _
                    Kas(I - 1), VelInUsed, ParIn, TempBody, modIface.VleMethod(LstOutlet(I)), _
                    PresBodyCalc(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                    VelBodySonic(I - 1), DensityBodyOut(I - 1), Isothermal, VelOutUsed(I - 1), DensityBodyOut(I - 1))
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 2 : " & CStr(I)
                    RecordStr = RecordStr & " : DbIn   = " & CStr(Dbody)
                    RecordStr = RecordStr & " : PbIn   = " & CStr(PresBodyCalc(I - 1))
                    RecordStr = RecordStr & " : RbIn   = " & CStr(DensityBodyOut(I - 1))
                    RecordStr = RecordStr & " : VbIn   = " & CStr(VelOut(I - 1))
                    RecordStr = RecordStr & " : TbIn   = " & CStr(TempBody)
                    RecordStr = RecordStr & " : K     = " & CStr(Kas(I - 1))
                    RecordStr = RecordStr & " : Ar    = " & CStr(CondOutAv)
                    RecordStr = RecordStr & " : Qr    = " & CStr(CondComb)
                    RecordStr = RecordStr & " : Dbout = " & CStr(DbodyTemp)
                    Call TraceUpdate(RecordStr)
                End If
                If I = 1 Then
                    PresBody = PresBodyCalc(I - 1)
                    DenBody = DensityBodyOut(I - 1)
                    VelBody = VelOut(I - 1)
                    SonicBody = VelBodySonic(I - 1)
                    MachBody = VelBody / SonicBody
                    PresBodySave = PresBodyCalc(I - 1)
                Else
                    PresBodyZero = PresBodyCalc(I - 1)
                End If
                ' As in method 1, only outlet 1 continues through the body-to-inlet size change,
                ' so element 0 becomes the inlet node pressure.
                If I = 1 Then
                    If Incomp = 4 Then
                        PresBodyCalc(I - 1) = InletPressureIdeal(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                            Dbody, VelInUsed, ParIn, TempBodyOut, _
                            modIface.VleMethod(LstInlet(1)), PresBodyCalc(I - 1), _
                            Solver.CheckChoke <> 0, VelOut(I - 1), VelBodySonic(I - 1), _
                            DensityBodyOut(I - 1), Isothermal)
                    Else
                        PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                            Dbody, 3.141592654, VelInUsed, ParIn, _
                            TempBodyOut, modIface.VleMethod(LstInlet(1)), PresBodyCalc(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                            VelBodySonic(I - 1), DensityBodyOut(I - 1), TwoPhase, Incomp, IncompTran, _
                            Isothermal, PresBodyCalc(I - 1))
                    End If
                    If DebugLevel = 420 Then
                        RecordStr = "Item = " & ViewName & " : Method = 2 : " & CStr(I)
                        RecordStr = RecordStr & " : Din   = " & CStr(DiamInTee)
                        RecordStr = RecordStr & " : Pin   = " & CStr(PresBodyCalc(I - 1))
                        RecordStr = RecordStr & " : Rin   = " & CStr(DensityBodyOut(I - 1))
                        RecordStr = RecordStr & " : Vin   = " & CStr(VelOut(I - 1))
                        RecordStr = RecordStr & " : Tin   = " & CStr(TempBodyOut)
                        Call TraceUpdate(RecordStr)
                    End If
                End If
            Next I
        ElseIf LossMethod = 5 Then
            ' LossMethod 5 picks DbodyTemp and the two ratios exactly as methods 2 and 3 do. It
            ' gates them on PhaseTrans instead, and takes its K from TeeGardelKasSplit.
            If Not Kasidx = -1 Then
                For Index = 1 To LstOutlet.Count
                    If Index = Kasidx Then
                        If DiamOut(Index - 1) > Dbody Then
                            DbodyTemp = Dbody
                        Else
                            DbodyTemp = DiamOut(Index - 1)
                        End If
                        Exit For
                    End If
                Next Index
            Else
                If ConObject(2) IsNot Nothing Then
                    DbodyTemp = ConObject(2).Internal
                Else
                    DbodyTemp = Dbody
                End If
            End If
            'Compute the two areas ratio

            If PhaseTrans Then
                CondOutAv = (DbodyTemp / Dbody) ^ 2
                CondOutAv = BoundMe(CondOutAv, 0, 1)
                CondComb = Abs((ArOut(Kasidx - 1).MassFlow / ArOut(Kasidx - 1).Phase(CShort(LstOutletIdx(Kasidx)), 0).density) / _
                    (SecRes.MassFlow / SecRes.Phase(CShort(LstInletIdx(1)), 0).density))
                CondComb = BoundMe(CondComb, 0, 1)
            End If

            For I = 1 To LstOutlet.Count
                PresOut(I - 1) = ArOut(I - 1).Pres(CShort(LstOutletIdx(I)))
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 2 : " & CStr(I)
                    RecordStr = RecordStr & " : Dout   = " & CStr(DbodyTemp)
                    RecordStr = RecordStr & " : Pout   = " & CStr(PresOut(I - 1))
                    RecordStr = RecordStr & " : Rout   = " & CStr(ParOut(I - 1).density)
                    RecordStr = RecordStr & " : Vout   = " & CStr(ArOut(I - 1).Velocity(CShort(LstOutletIdx(I))))
                    Call TraceUpdate(RecordStr)
                End If
                'Evaluate Pbody first, if possible using the Kas and the Idelchik
                If Not I = Kasidx Or (I = Kasidx And DiamInTee < Dbody) Then
                    If Incomp = 4 Then
                        PresBodyCalc(I - 1) = InletPressureIdeal(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                            Dbody, VelInUsed, ParOut(I - 1), _
                            TempBody, modIface.VleMethod(LstOutlet(I)), PresOut(I - 1), _
                            Solver.CheckChoke <> 0, VelOut(I - 1), VelBodySonic(I - 1), _
                            DensityBodyOut(I - 1), Isothermal)
                    Else
                        PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                            Dbody, 3.141592654, VelOutUsed(I - 1), ParOut(I - 1), _
                            TempBody, modIface.VleMethod(LstOutlet(I)), PresOut(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                            VelBodySonic(I - 1), DensityBodyOut(I - 1), TwoPhase, Incomp, IncompTran, _
                            Isothermal, PresOut(I - 1))
                    End If
                Else
                    PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                        DiamInTee, 3.141592654, VelOutUsed(I - 1), ParOut(I - 1), TempBody, modIface.VleMethod(LstOutlet(I)), _
                        PresOut(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                        VelBodySonic(I - 1), DensityBodyOut(I - 1), TwoPhase, Incomp, IncompTran, _
                        Isothermal, PresOut(I - 1))
                End If
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 2 : " & CStr(I)
                    RecordStr = RecordStr & " : Dbout   = " & CStr(DbodyTemp)
                    RecordStr = RecordStr & " : PbOut   = " & CStr(PresBodyCalc(I - 1))
                    RecordStr = RecordStr & " : Rbout   = " & CStr(DensityBodyOut(I - 1))
                    RecordStr = RecordStr & " : Vbout   = " & CStr(VelOut(I - 1))
                    RecordStr = RecordStr & " : Tbout   = " & CStr(TempBody)
                    Call TraceUpdate(RecordStr)
                End If

                ' Without PhaseTrans the K step runs with a K of 0, and BadGardel is raised.
                If Not PhaseTrans Then
                    Kas(I - 1) = 0
                    BadGardel = True
                Else
                    Kas(I - 1) = TeeGardelKasSplit(I, ConIdxIn, ConIdxOut, Angle, _
                            CondOutAv, CondComb)
                End If
                If I = Kasidx Then
                    DbodyK = DbodyTemp
                Else
                    DbodyK = Dbody
                End If
                PresBodyCalc(I - 1) = InletPressureMillerK(ViewName, ViewName, PipeOUTEE(I - 1).ViewName, 1, Dbody, DbodyK, _
                    Kas(I - 1), VelInUsed, ParIn, TempBody, modIface.VleMethod(LstOutlet(I)), _
                    PresBodyCalc(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                    VelBodySonic(I - 1), DensityBodyOut(I - 1), Isothermal, VelOutUsed(I - 1), DensityBodyOut(I - 1))
                If DebugLevel = 420 Then
                    RecordStr = "Item = " & ViewName & " : Method = 2 : " & CStr(I)
                    RecordStr = RecordStr & " : DbIn   = " & CStr(Dbody)
                    RecordStr = RecordStr & " : PbIn   = " & CStr(PresBodyCalc(I - 1))
                    RecordStr = RecordStr & " : RbIn   = " & CStr(DensityBodyOut(I - 1))
                    RecordStr = RecordStr & " : VbIn   = " & CStr(VelOut(I - 1))
                    RecordStr = RecordStr & " : TbIn   = " & CStr(TempBody)
                    RecordStr = RecordStr & " : K     = " & CStr(Kas(I - 1))
                    RecordStr = RecordStr & " : Ar    = " & CStr(CondOutAv)
                    RecordStr = RecordStr & " : Qr    = " & CStr(CondComb)
                    RecordStr = RecordStr & " : Dbout = " & CStr(DbodyTemp)
                    Call TraceUpdate(RecordStr)
                End If
                If I = 1 Then
                    PresBody = PresBodyCalc(I - 1)
                    DenBody = DensityBodyOut(I - 1)
                    VelBody = VelOut(I - 1)
                    SonicBody = VelBodySonic(I - 1)
                    MachBody = VelBody / SonicBody
                    PresBodySave = PresBodyCalc(I - 1)
                Else
                    PresBodyZero = PresBodyCalc(I - 1)
                End If
                ' As in the other K methods, only outlet 1 is carried through to the inlet
                ' diameter.
                If I = 1 Then
                    If Incomp = 4 Then
                        PresBodyCalc(I - 1) = InletPressureIdeal(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                            Dbody, VelInUsed, ParIn, TempBodyOut, _
                            modIface.VleMethod(LstInlet(1)), PresBodyCalc(I - 1), _
                            Solver.CheckChoke <> 0, VelOut(I - 1), VelBodySonic(I - 1), _
                            DensityBodyOut(I - 1), Isothermal)
                    Else
                        PresBodyCalc(I - 1) = InletPressureSizeChange(ViewName, PipeINTEE.ViewName, ViewName, DiamInTee, _
                            Dbody, 3.141592654, VelInUsed, ParIn, TempBodyOut, _
                            modIface.VleMethod(LstInlet(1)), PresBodyCalc(I - 1), Solver.CheckChoke <> 0, VelOut(I - 1), _
                            VelBodySonic(I - 1), DensityBodyOut(I - 1), TwoPhase, Incomp, IncompTran, _
                            Isothermal, PresBodyCalc(I - 1))
                    End If
                    If DebugLevel = 420 Then
                        RecordStr = "Item = " & ViewName & " : Method = 2 : " & CStr(I)
                        RecordStr = RecordStr & " : Din   = " & CStr(DiamInTee)
                        RecordStr = RecordStr & " : Pin   = " & CStr(PresBodyCalc(I - 1))
                        RecordStr = RecordStr & " : Rin   = " & CStr(DensityBodyOut(I - 1))
                        RecordStr = RecordStr & " : Vin   = " & CStr(VelOut(I - 1))
                        RecordStr = RecordStr & " : Tin   = " & CStr(TempBodyOut)
                        Call TraceUpdate(RecordStr)
                    End If
                End If
            Next I
        End If


        'Now set data to the SegRes associated to Inlet(1)
        With SecRes
            ' DiamBody holds Area of the inlet diameter and converts mass flow per hour into
            ' velocity. For example, 3600 at area 0.01 and density 1000 gives
            ' 3600/(0.01*3600*1000) = 0.1.
            DiamBody = Area(LstInlet(1).Internal)
            ' Every written value comes from index 0, the first outlet's chain after its inlet
            ' step. Velocity uses the pipe's own mass flow, while VelocityUsed uses VelInUsed,
            ' which may be the rated flow.
            .Phase(CShort(LstInletIdx(1))).density = DensityBodyOut(0)
            .Velocity(CShort(LstInletIdx(1))) = Abs(SecRes.MassFlow) / _
            (DiamBody * 3600 * DensityBodyOut(0))
            'Bug #58
            'Mass flow multiplier does not apply to tees whose velocities eg use kas values in Bretings.
            .VelocityUsed(CShort(LstInletIdx(1))) = Abs(VelInUsed) / _
            (DiamBody * 3600 * DensityBodyOut(0))
            'Bug #58
            .SpeedOfSound(CShort(LstInletIdx(1))) = VelBodySonic(0)
            ' Element 0 holds the inlet node pressure from the chain, or the value read at the
            ' start if no LossMethod branch ran.
            .Pres(CShort(LstInletIdx(1))) = PresBodyCalc(0)
        End With
        PresInterm = PresBodyCalc(1)
        PresBodyMin = PresBodySave
        If PresBodyZero < PresBodyMin Then PresBodyMin = PresBodyZero
        PressureCalcTee = (PresBodyZero - PresBodySave) / PresBodyZero
        ' The result is outlet 2's body pressure minus outlet 1's; for example, 10.3 and 10.1 give
        ' 0.2. A positive value means outlet 2's chain implies the higher pressure.
        PressureCalcTee = PresBodyZero - PresBodySave
        ' istee is set on every call that gets past the outlet error check.
        istee = True
    End Function

End Class
