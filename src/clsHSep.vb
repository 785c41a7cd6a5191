' Models a horizontal separator drum as a three-connection node of a pipe-network solver;
' lclConnections pairs each slot (0 primary inlet, 1 outlet, 2 secondary inlet) with the pipe end
' joined there. Sequencing calls (AddToAnalysis, TearStatus, TestBalanceLoop) place the node in
' the solver's order and fill in a missing trial flow. Balance and BalanceLoop decide which ends
' enter and leave and hand them to SeparateStreams, which mixes the inflow, flashes it at PresBody
' and sends the vapour on. Pressure then carries pressure across the vapour space through
' PressureCalcMixer or, on a tear node, PressureCalcTee, and the coefficient methods append
' flow-balance rows to a shared sparse system.
Partial Public Class clsHSep
    Implements IUnitOp


    'Version control flag
    Private Const Ver As Integer = 7

    Private lclVersion As Integer 'File version
    Private lclKey As String
    Public ChokeMethod As Integer
    ''' <summary>
    ''' Three slots indexed 0 to 2. Con is the connected object and Idx the end of that pipe joined
    ''' to the drum; the balance code treats a join at end 1 with non-negative flow as flowing in.
    ''' Idx = -32767 marks a free slot: ConFull, ConFirstFree and ConUsed test Idx, while the
    ''' balance and pressure methods check Con, so both must be set for a connection to count
    ''' everywhere.
    ''' </summary>
    Private lclConnections(2) As tObjConn
    ''' <summary>
    ''' Drum diameter, default 2000. It is multiplied by 0.001 before VapourSpace and the equivalent
    ''' diameter is multiplied back by 1000, so it shares units with the pipes' Internal diameters
    ''' passed alongside it.
    ''' </summary>
    Public Diameter As Double
    Public Ignored As Short
    Private lclItemName As String
    Private lclLocation As String
    ''' <summary>
    ''' Liquid height, scaled like Diameter; together the two fix the area VapourSpace returns.
    ''' </summary>
    Public LiquidLevel As Double
    ''' <summary>
    ''' 1 or 2 selects the full inlet-pressure calculations (ideal when Incomp = 4, size-change
    ''' otherwise); any other value uses the choke-only calculation. Only 1 sets the known-outlet
    ''' flag handed to InletPressureSizeChange.
    ''' </summary>
    Public LossMethod As Short
    Public PresBody As Double
    Public Separate As Short
    Public VelBody As Double
    Public DenBody As Double
    Public SonicBody As Double
    Public MachBody As Double
    Public TempBody As Double
    Public DesignLength As Double
    Public Ddrop As Double
    Public DrainVol As Double
    Public holduptime As Double
    Public Vsettling As Double
    Public TwoPhase As Short
    Public Incomp As Short
    Public IncompTran As Double
    Public Isothermal As Short
    ''' <summary>
    ''' Non-zero scales the vapour diameter seen by each inlet by the square root of its share of
    ''' the inflow.
    ''' </summary>
    Public PartialBody As Short
    Public NoVapourComposition As clsComposition
    Public CannotTear As Short
    ''' <summary>
    ''' BalEnd and TearEnd are slot numbers, -32767 until the solver sets them. Balance treats
    ''' BalEnd, and TearEnd on a tear node, as outlets, and PressureCalcMixer reads its known
    ''' pressure at BalEnd; PressureCalcTee instead takes BalEnd and TearEnd as the two ends whose
    ''' pressures are known and writes the third.
    ''' </summary>
    Public BalEnd As Integer
    Public TearEnd As Integer
    Public InEnd As Integer
    ''' <summary>
    ''' Seq is this node's row in SetEquationCoefficients, whose variables are the connected pipes'
    ''' Seq; the Mw and partial equation methods use the pipes' SeqNode as variables and take their
    ''' row number from the caller.
    ''' </summary>
    Public Seq As Integer
    Public SeqNode As Integer
    Public CanCalc As Boolean
    Public CanSize As Boolean

    '================================================================================

    Public BodyMatches As Integer

    ''' <summary>
    ''' Set once by AddToAnalysis when the node joins Solver.AllSeq; while True, AddToAnalysis does
    ''' nothing.
    ''' </summary>
    Public Analysed As Boolean
    Public TestDone As Boolean
    Public TearIndex As Integer
    ''' <summary>
    ''' Share of a tear node's inflow that Balance sends to the second outlet; the first takes 1 -
    ''' TearFactor.
    ''' </summary>
    Public TearFactor As Double
    Public TearError As Double
    Public IsTear As Boolean
    ''' <summary>
    ''' Last result of Pressure's calculation; -32767 makes Pressure return False.
    ''' </summary>
    Public Error_Renamed As Double
    Public AnalysisDir As Short
    Public HasPressure As Boolean
    Public SeqList As Short
    ''' <summary>
    ''' True once BalanceLoop has balanced the node; further BalanceLoop calls return False until it
    ''' is reset through BalanceLoopDone.
    ''' </summary>
    Private BlDone As Boolean
    ''' <summary>
    ''' Written by SeparateStreams: False only when the body flash succeeded and found no vapour.
    ''' </summary>
    Public VapourInOutlet As Boolean

    Public ImportedRun As Boolean

    ''' <summary>
    ''' Holds a back-reference HsepRef to this object; Dispose breaks both links.
    ''' </summary>
    Public Hsep As IHorizontalSeparator


#Region "Class Handlers"
    ''' <summary>
    ''' Sets the defaults for a new drum: every slot free, design and body values at -32767,
    ''' diameter 2000, loss method 1 and a no-vapour composition. When gblClassInitialiseNoData is
    ''' True only the objects are created and the fields keep their type defaults.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        ' A failing step is skipped and construction carries on to the flag reset.
        On Error Resume Next
        lclVersion = Ver
        Hsep = New IHorizontalSeparator
        Hsep.HsepRef = Me

        NoVapourComposition = New clsComposition

        ' gblClassInitialiseNoData lets a caller skip the defaults for one construction.
        If gblClassInitialiseNoData = False Then
            Dim i As Integer
            For i = 0 To ConCount - 1
                ' Idx = -32767 is what ConUsed, ConFull and ConFirstFree read as an empty slot.
                lclConnections(i).Idx = -32767
            Next i
            ' Set through the property so lclKey is cleared as well.
            itemName = ""
            lclLocation = vbNullString
            Ignored = 0
            Diameter = 2000
            LiquidLevel = 0
            ChokeMethod = 0
            LossMethod = 1
            DesignLength = -32767.0#
            Ddrop = -32767.0#
            DrainVol = -32767.0#
            holduptime = -32767.0#
            Vsettling = -32767.0#
            BalEnd = -32767
            InEnd = -32767
            TearEnd = -32767
            PresBody = -32767.0#
            TempBody = -32767.0#
            VelBody = -32767.0#
            DenBody = -32767.0#
            SonicBody = -32767.0#
            MachBody = -32767.0#
            TwoPhase = 1
            Incomp = 1
            IncompTran = 10.0#
            Isothermal = 0
            PartialBody = 0
            CannotTear = 0
            BodyMatches = 0

            ' Needs NoVapourComposition created above; puts the whole mole fraction on the first
            ' component.
            CreateNoFlowVapour()
        End If
        ' Cleared after each construction, so the flag skips defaults for one object only and must
        ' be set again before the next.
        gblClassInitialiseNoData = False
    End Sub

    ''' <summary>
    ''' The composition used when no vapour leaves the drum: molar, all of the first component.
    ''' </summary>
    Private Sub CreateNoFlowVapour()
        Dim i As Integer
        NoVapourComposition.Basis = 0
        For i = 1 To NoVapourComposition.ComponentCount
            ' Example: with three components the fractions become 1, 0, 0.
            NoVapourComposition(i) = IIf(i = 1, 1.0#, 0.0#)
        Next i
    End Sub

    ''' <summary>
    ''' Pressure step when the drum is not a tear. The body pressure is worked back through the
    ''' vapour space from the known pressure at the outlet end (BalEnd), then the pressure of each
    ''' calculable inlet end from PresBody, as clsVSep.Pressure does for its one inlet. With
    ''' PartialBody set, each inlet sees the vapour space scaled by its share of the inflow, as in
    ''' PressureCalcTee. Returns 0, or -32767 while the outlet pressure is unknown.
    ''' </summary>
    Private Function PressureCalcMixer() As Double
        ' With GoTo skip and Resume Next a failing statement is skipped and execution continues,
        ' so an error part-way does not stop the method and it can still return 0 with only some
        ' ends updated.
        On Error GoTo skip
        Dim OutPipe, InPipe As clsPipe
        Dim SrOut, SrIn As clsSegRes
        Dim eOut, eIn, idx As Integer
        Dim VapourDia, BodyDia, OutFlowUsed, InFlowUsed, TotalInFlow, Pout, Pin, Vel, Sonic, Dens, FlowArea As Double
        Dim FlowUsed(2) As Double
        Dim KnownOut As Boolean

        PressureCalcMixer = -32767
        ' The -32767 default, or any value outside 0 to 2, returns -32767 before anything is
        ' written.
        If BalEnd < 0 Or BalEnd > 2 Then Exit Function
        OutPipe = lclConnections(BalEnd).Con
        If OutPipe Is Nothing Then Exit Function
        eOut = lclConnections(BalEnd).Idx
        SrOut = OutPipe.SegRes
        Pout = SrOut.Pres(eOut)
        If Pout = -32767 Then Exit Function

        ' Vapour space area turned into the diameter of a circle of equal area, d = sqrt(4A/pi),
        ' in Diameter's units. Example: area 0.5 gives sqrt(0.6366) = 0.798, so VapourDia = 798.
        VapourDia = 1000 * System.Math.Sqrt(4 * VapourSpace(0.001 * Diameter, 0.001 * LiquidLevel) / 3.141592654)

        ' The rated flow replaces the mass flow of a pipe in rated-flow mode when the flow comes from
        ' its tail pipe.
        TotalInFlow = 0
        ' TotalInFlow sums the absolute flows of calculable ends other than BalEnd, the
        ' denominator of each inlet's PartialBody share; BalEnd's own flow is kept apart as
        ' OutFlowUsed.
        For idx = 0 To 2
            InPipe = lclConnections(idx).Con
            If InPipe IsNot Nothing Then
                If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, InPipe) Then
                    FlowUsed(idx) = InPipe.SegRes.RatedFlow
                Else
                    FlowUsed(idx) = InPipe.SegRes.MassFlow
                End If
                If idx <> BalEnd And InPipe.CanCalc Then TotalInFlow = TotalInFlow + System.Math.Abs(FlowUsed(idx))
            End If
        Next idx
        OutFlowUsed = FlowUsed(BalEnd)

        KnownOut = (LossMethod = 1)
        ' Body pressure from the outlet end: the flow from VapourDia into the outlet pipe's
        ' internal diameter is solved back from Pout at TempBody. VelBody, SonicBody and DenBody
        ' take the argument places where the inlet calls below get velocity, sound speed and
        ' density back, and the current PresBody is passed in too.
        If LossMethod = 1 Or LossMethod = 2 Then
            If Incomp = 4 Then
                PresBody = InletPressureIdeal(ViewName, ViewName, OutPipe.ViewName, VapourDia, OutPipe.Internal, OutFlowUsed, SrOut.Phase(eOut, 0), TempBody, modIface.VleMethod(OutPipe), Pout, Solver.CheckChoke <> 0, VelBody, SonicBody, DenBody, Isothermal, -32767)
            Else
                PresBody = InletPressureSizeChange(ViewName, ViewName, OutPipe.ViewName, VapourDia, OutPipe.Internal, 3.141592654, OutFlowUsed, SrOut.Phase(eOut, 0), TempBody, modIface.VleMethod(OutPipe), Pout, Solver.CheckChoke <> 0, VelBody, SonicBody, DenBody, TwoPhase, Incomp, IncompTran, Isothermal, PresBody, KnownOut, 0)
            End If
        Else
            PresBody = InletPressureChokeOnly(ViewName, ViewName, VapourDia, OutFlowUsed, SrOut.Phase(eOut, 0), TempBody, modIface.VleMethod(OutPipe), Pout, Solver.CheckChoke <> 0, VelBody, SonicBody, DenBody)
        End If

        ' Second pass: each calculable inlet other than BalEnd gets its end pressure with PresBody
        ' in the place Pout took above, and the inlet pipe's diameter and the body diameter in
        ' reverse order.
        For idx = 0 To 2
            InPipe = lclConnections(idx).Con
            If idx <> BalEnd And InPipe IsNot Nothing Then
                If InPipe.CanCalc Then
                    eIn = lclConnections(idx).Idx
                    SrIn = InPipe.SegRes
                    InFlowUsed = FlowUsed(idx)
                    BodyDia = VapourDia
                    ' Example: VapourDia 800 and an inlet carrying 30 of a total 120 give 800 ×
                    ' sqrt(0.25) = 400. The result is kept between 0.000001 and VapourDia, and a
                    ' zero total gives 0.000001.
                    If PartialBody <> 0 Then
                        If TotalInFlow > 0 Then
                            BodyDia = VapourDia * System.Math.Sqrt(System.Math.Abs(InFlowUsed / TotalInFlow))
                            If BodyDia > VapourDia Then BodyDia = VapourDia
                            If BodyDia < 0.000001 Then BodyDia = 0.000001
                        Else
                            BodyDia = 0.000001
                        End If
                    End If
                    ' The end's current pressure is read here and handed to
                    ' InletPressureSizeChange in the place where the body call passes PresBody.
                    Pin = SrIn.Pres(eIn)
                    If LossMethod = 1 Or LossMethod = 2 Then
                        If Incomp = 4 Then
                            Pin = InletPressureIdeal(ViewName, InPipe.ViewName, ViewName, InPipe.Internal, BodyDia, InFlowUsed, SrIn.Phase(eIn, 0), SrIn.Temp(eIn), modIface.VleMethod(InPipe), PresBody, Solver.CheckChoke <> 0, Vel, Sonic, Dens, Isothermal, -32767)
                        Else
                            Pin = InletPressureSizeChange(ViewName, InPipe.ViewName, ViewName, InPipe.Internal, BodyDia, 3.141592654, InFlowUsed, SrIn.Phase(eIn, 0), SrIn.Temp(eIn), modIface.VleMethod(InPipe), PresBody, Solver.CheckChoke <> 0, Vel, Sonic, Dens, TwoPhase, Incomp, IncompTran, Isothermal, Pin, KnownOut, 0)
                        End If
                    Else
                        Pin = InletPressureChokeOnly(ViewName, InPipe.ViewName, InPipe.Internal, InFlowUsed, SrIn.Phase(eIn, 0), SrIn.Temp(eIn), modIface.VleMethod(InPipe), PresBody, Solver.CheckChoke <> 0, Vel, Sonic, Dens)
                    End If

                    ' The 3600 turns an hourly flow into a per-second velocity; the area is the
                    ' inlet pipe's.
                    FlowArea = Area(InPipe.Internal)
                    With SrIn
                        .Phase(eIn, 0).density = Dens
                        ' Velocity uses the pipe's actual MassFlow, VelocityUsed the rated-or-mass
                        ' flow chosen above. Example: 3600 per hour through area 0.01 at density
                        ' 10 gives 3600 / (0.01 × 3600 × 10) = 10 per second.
                        .Velocity(eIn) = System.Math.Abs(.MassFlow) / (FlowArea * 3600 * Dens)
                        .VelocityUsed(eIn) = System.Math.Abs(InFlowUsed) / (FlowArea * 3600 * Dens)
                        .SpeedOfSound(eIn) = Sonic
                        .Pres(eIn) = Pin
                    End With
                End If
            End If
        Next idx

        ' 0 is the value Pressure accepts; only -32767 makes it report failure.
        PressureCalcMixer = 0
        Exit Function
skip:
        Resume Next
    End Function
    Sub New()
        Call Class_Initialize_Renamed()

    End Sub

    Private Sub Class_Terminate_Renamed()
        On Error Resume Next

        Call Dispose()
    End Sub

    ''' <summary>
    ''' Drops the references to the connected objects, the no-vapour composition and the separator
    ''' object, clearing that object's back-reference first. Idx values are left as they are, so the
    ''' slots still read as used.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        On Error Resume Next
        Dim idx As Short

        'object has been destroyed so
        For idx = 0 To 2
            If Not lclConnections(idx).Con Is Nothing Then lclConnections(idx).Con = Nothing
        Next idx
        NoVapourComposition = Nothing
        If Not Hsep Is Nothing Then
            Hsep.HsepRef = Nothing
            Hsep = Nothing

        End If


        If Nodes IsNot Nothing Then
            If Nodes.HorizontalSeparators IsNot Nothing Then
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' True unless a connected pipe has -32767 as PresProp at its joined end; empty slots are
    ''' passed over, so a drum with nothing connected also returns True.
    ''' </summary>
    Public Function AllPresKnown() As Boolean
        On Error Resume Next
        Dim idx As Integer
        Dim p As clsPipe

        AllPresKnown = True
        For idx = 0 To ConCount - 1
            p = lclConnections(idx).Con
            If p IsNot Nothing Then
                If p.SegRes.PresProp(lclConnections(idx).Idx) = -32767 Then
                    AllPresKnown = False
                    Exit For
                End If
            End If
        Next idx

    End Function
    Public Function TestBalanceConvergant() As Boolean
        On Error Resume Next
        ' Hands MultiTestBalance the drum with its outlet and tear slots.
        TestBalanceConvergant = MultiTestBalance(Me, BalEnd, TearEnd)
    End Function
    ''' <summary>
    ''' Copies one known pressure to the other ends: the first connected slot whose PresProp is set
    ''' is the source, and its value is written to the other two connected ends, each pipe looked up
    ''' again in Pipes by Key. When no end is known, PresKnown keeps its 0 default and slot 0's
    ''' value is spread.
    ''' </summary>
    Public Sub TestPressure()
        Dim idx As Integer
        Dim Count As Integer
        Dim t(1) As Integer
        Dim p As clsPipe
        Dim Ref As tObjConn
        Dim PresKnown As Integer
        Dim Pres As Double

        On Error Resume Next

        For idx = 0 To 2
            Ref = lclConnections(idx)
            If Ref.Con Is Nothing Then GoTo skip
            p = Pipes.OnKey(Ref.Con.Key)
            If Not p.SegRes.PresProp(Ref.Idx) = -32767 Then PresKnown = idx : Exit For
skip:
        Next idx
        ' t holds the two slots other than the source. Example: source slot 1 gives t = {0, 2}.
        If PresKnown = 0 Then
            t(0) = 1
            t(1) = 2
        ElseIf PresKnown = 1 Then
            t(0) = 0
            t(1) = 2
        Else
            t(0) = 0
            t(1) = 1
        End If


        Ref = lclConnections(PresKnown)
        p = Pipes.OnKey(Ref.Con.Key)
        Pres = p.SegRes.PresProp(Ref.Idx)
        For idx = 0 To 1
            If lclConnections(t(idx)).Con IsNot Nothing Then
                Pipes.OnKey(lclConnections(t(idx)).Con.Key).SegRes.PresProp(lclConnections(t(idx)).Idx) = Pres
            End If
        Next idx

    End Sub
    Public Sub ConClear(ByRef ObjectName As String)
        ' Connection clears done from Model Class when the unit operation
        '  has been destroyed.  Connections to other units use destroy
        '  object method.  This routine is thus called twice for every connection
        On Error Resume Next
        Dim idx As Integer

        For idx = 0 To ConCount - 1
            If lclConnections(idx).Idx <> -32767 Then
                ' The connection's name is upper-cased but ObjectName is not, so a match needs
                ' ObjectName in upper case; only the first matching slot is cleared.
                If UCase(lclConnections(idx).Con.itemName) = ObjectName Then
                    lclConnections(idx).Idx = -32767
                    lclConnections(idx).Con = Nothing
                    Exit For
                End If
            End If
        Next idx
    End Sub
    Public ReadOnly Property ConCount() As Integer
        Get
            On Error Resume Next
            ConCount = 3
        End Get
    End Property
    Public ReadOnly Property ConFull() As Boolean
        Get
            On Error Resume Next
            ConFull = True
            If lclConnections(0).Idx = -32767 Then
                ConFull = False
            ElseIf lclConnections(1).Idx = -32767 Then
                ConFull = False
            ElseIf lclConnections(2).Idx = -32767 Then
                ConFull = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default property, so drum(i) reads or sets the joined end of slot i.
    ''' </summary>
    Default Public Property ConIndex(ByVal Index As Integer) As Integer
        Get
            On Error Resume Next
            ConIndex = lclConnections(Index).Idx

        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            lclConnections(Index).Idx = Value
        End Set
    End Property
    Public ReadOnly Property ConName(ByVal Index As Integer) As String
        Get
            On Error Resume Next
            ' Fixed slot roles; any other index returns Nothing.
            Select Case Index
                Case 0
                    ConName = "Primary Inlet"
                Case 1
                    ConName = "Outlet"
                Case 2
                    ConName = "Secondary Inlet"
            End Select
        End Get
    End Property
    Public Property ConObject(ByVal Index As Integer) As IUnitOp
        Get
            On Error Resume Next
            ConObject = lclConnections(Index).Con
        End Get
        Set(ByVal Value As IUnitOp)
            On Error Resume Next
            lclConnections(Index).Con = Value
        End Set
    End Property
    Public ReadOnly Property ConFirstFree() As Short
        Get
            On Error Resume Next
            Dim idx As Integer

            ' Returns the lowest free slot, or -32767 when all three are in use.
            ConFirstFree = -32767

            For idx = 0 To ConCount - 1
                If (lclConnections(idx).Idx) = -32767 Then
                    ConFirstFree = CShort(idx)
                    Exit For
                End If
            Next idx
        End Get
    End Property
    Public ReadOnly Property ConUsed(ByVal Index As Integer) As Boolean
        Get
            On Error Resume Next
            If lclConnections(Index).Idx = -32767 Then
                ConUsed = False
            Else
                ConUsed = True
            End If
        End Get
    End Property
    Public ReadOnly Property ItemDescription() As String
        Get
            On Error Resume Next
            ItemDescription = "Horizontal Separator"

        End Get
    End Property
    Public Property itemName() As String
        Get
            On Error Resume Next
            itemName = lclItemName
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            ' Setting the name also sets lclKey to its upper-case form, which Key returns.
            lclItemName = Value
            lclKey = UCase(Value)

        End Set
    End Property
    Public Property Location() As String
        Get
            On Error Resume Next
            Location = lclLocation
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            lclLocation = Value
        End Set
    End Property
    Public ReadOnly Property ViewName() As String
        Get
            On Error Resume Next
            ' TrimKey of the item name; it labels status messages, the choke tracker and the
            ' inlet-pressure calls.
            ViewName = TrimKey(lclItemName)
        End Get
    End Property
    ''' <summary>
    ''' The private *_Interface members forward IUnitOp calls to the public fields and properties of
    ''' the same name, so both routes read and write the same state.
    ''' </summary>
    Private Property Analyzed() As Boolean Implements IUnitOp.Analysed
        Get
            Analyzed = Analysed
        End Get
        Set(ByVal Value As Boolean)
            Analysed = Value
        End Set
    End Property

    Private ReadOnly Property ConCount_Interface() As Integer Implements IUnitOp.ConCount
        Get
            ConCount_Interface = ConCount
        End Get
    End Property

    Private Property ConIndex_Interface(ByVal Index As Integer) As Integer Implements IUnitOp.ConIndex
        Get
            ConIndex_Interface = ConIndex(Index)
        End Get
        Set(ByVal Value As Integer)
            lclConnections(Index).Idx = Value
        End Set
    End Property

    Private ReadOnly Property ConFirstFree_Interface() As Short Implements IUnitOp.ConFirstFree
        Get
            ConFirstFree_Interface = ConFirstFree
        End Get
    End Property

    Private ReadOnly Property ConFull_Interface() As Boolean Implements IUnitOp.ConFull
        Get
            ConFull_Interface = ConFull
        End Get
    End Property

    Private ReadOnly Property ConName_Interface(ByVal Index As Integer) As String
        Get
            ConName_Interface = ConName(Index)
        End Get
    End Property
    Private Property ConObject_Interface(ByVal Index As Integer) As IUnitOp Implements IUnitOp.ConObject
        Get
            ConObject_Interface = ConObject(Index)
        End Get
        Set(ByVal Value As IUnitOp)
            lclConnections(Index).Con = Value
        End Set

    End Property
    Private ReadOnly Property ConUsed_Interface(ByVal Index As Integer) As Boolean
        Get
            ConUsed_Interface = ConUsed(Index)
        End Get
    End Property

    Private ReadOnly Property ItemDescription_Interface() As String Implements IUnitOp.ItemDescription
        Get
            ItemDescription_Interface = ItemDescription
        End Get
    End Property

    Private Property itemName_Interface() As String Implements IUnitOp.itemName
        Get
            itemName_Interface = itemName
        End Get
        Set(ByVal Value As String)
            lclItemName = Value
            lclKey = UCase(Value)
        End Set
    End Property

    Private Property Location_Interface() As String Implements IUnitOp.Location
        Get
            Location_Interface = Location
        End Get
        Set(ByVal Value As String)
            lclLocation = Value
        End Set
    End Property

    Private ReadOnly Property ViewName_Interface() As String Implements IUnitOp.ViewName
        Get
            ViewName_Interface = ViewName
        End Get
    End Property

    Private Property TestDone_Interface() As Boolean Implements IUnitOp.TestDone
        Get
            TestDone_Interface = TestDone
        End Get
        Set(ByVal Value As Boolean)
            TestDone = Value
        End Set
    End Property

    Private Property CanCalc_Interface() As Boolean Implements IUnitOp.CanCalc
        Get
            CanCalc_Interface = CanCalc
        End Get
        Set(ByVal Value As Boolean)
            CanCalc = Value
        End Set
    End Property

    Private Property IsTear_Interface() As Boolean Implements IUnitOp.IsTear
        Get
            IsTear_Interface = IsTear
        End Get
        Set(ByVal Value As Boolean)
            IsTear = Value
        End Set
    End Property
    Public Property DoneIter() As Boolean Implements IUnitOp.DoneIter
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property


    Private Property TearIndex_Interface() As Integer Implements IUnitOp.TearIndex
        Get
            TearIndex_Interface = TearIndex
        End Get
        Set(ByVal Value As Integer)
            TearIndex = Value
        End Set
    End Property

    Private Property BalEnd_Interface() As Integer Implements IUnitOp.BalEnd
        Get
            BalEnd_Interface = BalEnd
        End Get
        Set(ByVal Value As Integer)
            BalEnd = Value
        End Set
    End Property

    Private Property InEnd_Interface() As Integer Implements IUnitOp.InEnd
        Get
            InEnd_Interface = InEnd
        End Get
        Set(ByVal Value As Integer)
            InEnd = Value
        End Set
    End Property

    Private Property TearEnd_Interface() As Integer Implements IUnitOp.TearEnd
        Get
            TearEnd_Interface = TearEnd
        End Get
        Set(ByVal Value As Integer)
            TearEnd = Value
        End Set
    End Property

    Private Property Error_Renamed_Interface() As Double Implements IUnitOp.Error_Renamed
        Get
            Error_Renamed_Interface = Error_Renamed
        End Get
        Set(ByVal Value As Double)
            Error_Renamed = Value
        End Set
    End Property

    Private Property TearFactor_Interface() As Double Implements IUnitOp.TearFactor
        Get
            TearFactor_Interface = TearFactor
        End Get
        Set(ByVal Value As Double)
            TearFactor = Value
        End Set
    End Property


    Private Property PresBody_Interface() As Double Implements IUnitOp.PresBody
        Get
            PresBody_Interface = PresBody
        End Get
        Set(ByVal Value As Double)
            PresBody = Value
        End Set
    End Property

    Private Property DenBody_Interface() As Double Implements IUnitOp.DenBody
        Get
            DenBody_Interface = DenBody
        End Get
        Set(ByVal Value As Double)
            DenBody = Value
        End Set
    End Property

    Private Property VelBody_Interface() As Double Implements IUnitOp.VelBody
        Get
            VelBody_Interface = VelBody
        End Get
        Set(ByVal Value As Double)
            VelBody = Value
        End Set
    End Property
    Private Property SonicBody_Interface() As Double Implements IUnitOp.SonicBody
        Get
            SonicBody_Interface = SonicBody
        End Get
        Set(ByVal Value As Double)
            SonicBody = Value
        End Set
    End Property


    Private Property AnalysisDir_Interface() As Short Implements IUnitOp.AnalysisDir
        Get
            AnalysisDir_Interface = AnalysisDir
        End Get
        Set(ByVal Value As Short)
            AnalysisDir = Value
        End Set
    End Property

    Private Property CannotTear_Interface() As Short Implements IUnitOp.CannotTear
        Get
            CannotTear_Interface = CannotTear
        End Get
        Set(ByVal Value As Short)
            CannotTear = Value
        End Set
    End Property

    Public ReadOnly Property Key() As String
        Get
            Key = lclKey
        End Get
    End Property

    Private ReadOnly Property Key_Interface() As String Implements IUnitOp.Key
        Get
            On Error Resume Next
            Key_Interface = lclKey
        End Get
    End Property
    Private Property HasPressure_Interface() As Boolean Implements IUnitOp.HasPressure
        Get
            On Error Resume Next
            HasPressure_Interface = HasPressure
        End Get
        Set(ByVal Value As Boolean)

            On Error Resume Next
            HasPressure = Value
        End Set
    End Property
    Private Property Seq_Interface() As Integer Implements IUnitOp.Seq
        Get
            On Error Resume Next
            Seq_Interface = Seq
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            Seq = Value
        End Set
    End Property

    Public Property TempConName(ByVal Index As Integer) As String
        Get
            TempConName = lclConnections(Index).TempName
        End Get
        Set(ByVal Value As String)
            lclConnections(Index).TempName = Value
        End Set
    End Property

    Private Property TempConName_Interface(ByVal Index As Integer) As String Implements IUnitOp.TempConName
        Get
            TempConName_Interface = lclConnections(Index).TempName
        End Get
        Set(ByVal Value As String)
            lclConnections(Index).TempName = Value
        End Set
    End Property
    ''' <summary>
    ''' The drum has no segment results of its own: SegRes returns Nothing and ignores sets.
    ''' </summary>
    Public Property SegRes() As clsSegRes Implements IUnitOp.SegRes
        Get

            Return Nothing
        End Get
        Set(ByVal Value As clsSegRes)

        End Set
    End Property

    Private Property SeqNode_Interface() As Integer Implements IUnitOp.SeqNode
        Get
            On Error Resume Next
            SeqNode_Interface = SeqNode
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            SeqNode = Value
        End Set
    End Property

    ''' <summary>
    ''' The pipe-only IUnitOp members below return fixed values and discard sets: VleMethod gives
    ''' -1, and Return Nothing gives 0 for the numeric ones and Nothing for the strings.
    ''' </summary>
    Public Property VleMethod As Integer Implements IUnitOp.VleMethod
        Get
            Return -1
        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Property FlowPath As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath
        Get
            Return Nothing
        End Get
        Set(value As Dictionary(Of String, IUnitOp))

        End Set
    End Property

    Public Property SourceData As clsSourceData Implements IUnitOp.SourceData
        Get
            Return Nothing
        End Get
        Set(value As clsSourceData)

        End Set
    End Property
    Public Property UseClass As Short Implements IUnitOp.UseClass
        Get
            Return Nothing
        End Get
        Set(value As Short)

        End Set
    End Property

    Public Property Elevation As Double Implements IUnitOp.Elevation
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property Internal As Double Implements IUnitOp.Internal
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property Thickness As Double Implements IUnitOp.Thickness
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property Kmultiply As Double Implements IUnitOp.Kmultiply
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property Koffset As Double Implements IUnitOp.Koffset
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property Length As Double Implements IUnitOp.Length
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property Roughness As Double Implements IUnitOp.Roughness
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property Material As Short Implements IUnitOp.Material
        Get
            Return Nothing
        End Get
        Set(value As Short)

        End Set
    End Property

    Public Property Nominal As String Implements IUnitOp.Nominal
        Get
            Return Nothing
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property Schedule As String Implements IUnitOp.Schedule
        Get
            Return Nothing
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Unlike the pipe-only members, Diameter is the drum's own value, read and written through.
    ''' </summary>
    Private Property Diameter_Interface() As Double Implements IUnitOp.Diameter
        Get
            Diameter_Interface = Diameter

        End Get
        Set(ByVal Value As Double)
            Diameter = Value
        End Set
    End Property

    Public Property ValveArea As Double Implements IUnitOp.ValveArea
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property ValveCount As Short Implements IUnitOp.ValveCount
        Get
            Return Nothing
        End Get
        Set(value As Short)

        End Set
    End Property

    Public Property Orifice As String Implements IUnitOp.Orifice
        Get
            Return Nothing
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property MechPres As Double Implements IUnitOp.MechPres
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property MAWP As Double Implements IUnitOp.MAWP
        Get
            Return Nothing
        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property ValveType As Short Implements IUnitOp.ValveType
        Get
            Return Nothing
        End Get
        Set(value As Short)

        End Set
    End Property

    Private Property SeqList_Interface() As Short Implements IUnitOp.SeqList
        Get
            SeqList_Interface = SeqList

        End Get
        Set(ByVal Value As Short)
            SeqList = Value
        End Set
    End Property
    Private lclSPLDone As Boolean
    Public Property SPLDone As Boolean Implements IUnitOp.SPLDone
        Get
            SPLDone = lclSPLDone
        End Get
        Set(ByVal Value As Boolean)
            lclSPLDone = Value
        End Set
    End Property

    ''' <summary>
    ''' BlDone is Boolean, so reading gives -1 for True and 0 for False, the values BalanceLoop
    ''' looks for in its pipes' BalanceLoopDone; any non-zero value written sets it True.
    ''' </summary>
    Public Property BalanceLoopDone As Short Implements IUnitOp.BalanceLoopDone
        Get
            BalanceLoopDone = BlDone
        End Get
        Set(value As Short)
            BlDone = value
        End Set
    End Property
    Private Property CanSize_Interface() As Boolean Implements IUnitOp.CanSize
        Get
            CanSize_Interface = CanSize
        End Get
        Set(ByVal Value As Boolean)
            CanSize = Value
        End Set
    End Property

    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        ' Arrays pass a reference to their contents, so modIface.ConSet fills this drum's slot
        ' directly.
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    Public Sub ConKill(ByRef Name As String)
        ' dependent on re-establish connections rather than calling object destroy
        On Error Resume Next
        Call modIface.ConKill(Name, ConCount, lclConnections)
    End Sub
    ''' <summary>
    ''' Only Con changes; Idx is left alone, so a slot set this way still reads as free to ConUsed
    ''' until its index is set.
    ''' </summary>
    Public Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)
        On Error Resume Next

        If obj Is Nothing Then
            lclConnections(idx).Con = Nothing
        Else
            lclConnections(idx).Con = obj
        End If
    End Sub
    Public Function ItemType() As Integer
        On Error Resume Next
        ItemType = ObjectTypeConstants.objHsep
    End Function
    ''' <summary>
    ''' Reports "P : name" as status, clears the drum's choke flag, then runs PressureCalcMixer for
    ''' an ordinary drum or PressureCalcTee for a tear node. Returns False only when the result is
    ''' -32767.
    ''' </summary>
    Public Function Pressure() As Boolean
        On Error GoTo skip
        Dim iType As Short
        Dim Description As String

        iType = 0
        Description = "P : " & ViewName
        Call StatusUpdate(iType, Description)

        Solver.GetChokeStatusTracker.SetChoke(ViewName, False)
        If Not IsTear Then
            Error_Renamed = PressureCalcMixer()
        Else
            'TEE!!!
            Error_Renamed = PressureCalcTee()

            ' A tear drum is added to Solver.TearNodeList only when that list exists.
            If Solver.TearNodeList IsNot Nothing Then
                Solver.TearNodeList.Add(Me)
            End If
        End If

        Pressure = True
        If Error_Renamed = -32767 Then Pressure = False
        Exit Function
skip:
        Resume Next
    End Function

    ''' <summary>
    ''' Copies settings, connections and the last body state from From. The slots take From's
    ''' connected objects by reference, and NoVapourComposition is filled through its Copy method.
    ''' Not copied: SonicBody, MachBody, InEnd, TearFactor, Seq, SeqNode, CanCalc, CanSize,
    ''' CannotTear, BodyMatches and the analysis flags.
    ''' </summary>
    Public Sub Copy(ByRef From As clsHSep)
        On Error Resume Next
        Dim idx As Integer
        With From
            Diameter = .Diameter
            LiquidLevel = .LiquidLevel
            ChokeMethod = .ChokeMethod
            For idx = 0 To 2
                lclConnections(idx).Con = .ConObject(idx)
                lclConnections(idx).Idx = .ConIndex(idx)
            Next idx
            ' Through the property, so the key follows the name.
            itemName = .itemName
            Ignored = .Ignored
            LossMethod = .LossMethod
            lclLocation = .Location
            DesignLength = .DesignLength
            Ddrop = .Ddrop
            DrainVol = .DrainVol
            holduptime = .holduptime
            Vsettling = .Vsettling
            IsTear = .IsTear
            BalEnd = .BalEnd
            TearEnd = .TearEnd
            PresBody = .PresBody
            TempBody = .TempBody
            VelBody = .VelBody
            DenBody = .DenBody

            TwoPhase = .TwoPhase
            Incomp = .Incomp
            IncompTran = .IncompTran
            Isothermal = .Isothermal
            PartialBody = .PartialBody
            NoVapourComposition.Copy(.NoVapourComposition)

        End With
    End Sub

    ''' <summary>
    ''' Counts connected ends whose pipe, found again in Pipes by Key, has TestFlow(0) set, and
    ''' returns the first such slot in KnownPipe and the first unset one in UnknownPipe, each -32767
    ''' when there is none. It reads TestFlow(0) whichever end is joined.
    ''' </summary>
    Public Function FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer
        On Error Resume Next
        Dim idx As Integer
        Dim KnownCount As Integer

        KnownPipe = -32767
        UnknownPipe = -32767
        KnownCount = 0
        For idx = 0 To ConCount - 1
            If lclConnections(idx).Con IsNot Nothing Then
                If Pipes.OnKey(lclConnections(idx).Con.Key).SegRes.TestFlow(0) <> -32767 Then
                    If KnownPipe = -32767 Then KnownPipe = CInt(idx)
                    KnownCount = KnownCount + 1
                Else
                    If UnknownPipe = -32767 Then UnknownPipe = CInt(idx)
                End If
            End If
        Next idx
        FlowKnown = KnownCount

    End Function

    Public Sub Destroy()
        On Error Resume Next

        Call DestroyObject(Me)
    End Sub

    ''' <summary>
    ''' If exactly one connected end lacks a trial flow, sets it from the others and returns 1;
    ''' otherwise returns 0 and changes nothing. ILast is that end's slot.
    ''' </summary>
    Public Function TestBalanceLoop() As Short
        On Error Resume Next
        Dim Count As Integer
        Dim CountFlow As Integer
        Dim p As clsPipe
        Dim sr As clsSegRes
        Dim idx As Integer
        Dim flowsum As Double
        Dim Sign As Double
        Dim ILast As Integer

        For idx = 0 To 2
            p = lclConnections(idx).Con
            If p IsNot Nothing Then
                Count = Count + 1
                If p.SegRes.TestFlow(lclConnections(idx).Idx) <> -32767 Then
                    CountFlow = CountFlow + 1
                Else
                    ILast = idx 'Last Unknown Flow
                End If
            End If
        Next idx

        'One value needs to be unknown so should be 1 less than connection count
        If CountFlow <> Count - 1 Then Exit Function

        'Calculate the known flows through the node. Inwards is defined as positive
        TestBalanceLoop = 1
        flowsum = 0
        For idx = 0 To 2
            If idx <> ILast Then
                p = lclConnections(idx).Con
                If p.SegRes.TestFlow(lclConnections(idx).Idx) <> -32767 Then
                    Sign = 1
                    'If inlet then flow sign is incoming. Must be subtracted
                    If lclConnections(ILast).Idx = lclConnections(idx).Idx Then Sign = -1
                    ' Example: unknown joined at end 1, known 5 joined at end 1 and 8 at end 0
                    ' give -5 + 8 = 3 for the unknown.
                    flowsum = flowsum + Sign * p.SegRes.TestFlow(lclConnections(idx).Idx)
                End If
            End If
        Next idx
        p = lclConnections(ILast).Con

        ' The sum is stored at the unknown pipe's joined end, signed along that pipe.
        p.SegRes.TestFlow(lclConnections(ILast).Idx) = flowsum
    End Function

    ''' <summary>
    ''' Places the drum in the solver order. With AllowTee it needs all three slots connected and
    ''' exactly one neighbour both analysed and present in Solver.AllSeq; otherwise two or three
    ''' connections with exactly one analysed neighbour. On success it marks itself analysed,
    ''' appends itself to Solver.AllSeq and removes its name from Solver.posnodes; otherwise nothing
    ''' changes.
    ''' </summary>
    Public Sub AddToAnalysis(ByRef AllowTee As Boolean)
        Dim UsedCount As Integer
        Dim i As Integer, j As Integer
        Dim KnownFlag As Integer
        Dim UnknownFlag As Integer


        If Analysed Then Exit Sub
        UsedCount = 0
        For i = 0 To ConCount - 1
            If lclConnections(i).Con IsNot Nothing Then UsedCount = UsedCount + 1

        Next i
        KnownFlag = 0
        UnknownFlag = 0

        For i = 0 To ConCount - 1
            If lclConnections(i).Con IsNot Nothing Then
                If lclConnections(i).Con.Analysed Then
                    If AllowTee Then
                        ' AllSeq is searched from 1 to Count, so it is used as one-based.
                        Dim sc As Integer, scn As Integer = Solver.AllSeq.Count
                        For j = 1 To scn
                            If Solver.AllSeq(j) Is lclConnections(i).Con Then
                                KnownFlag = KnownFlag + 1
                                Exit For
                            End If
                        Next
                    Else
                        KnownFlag = KnownFlag + 1
                    End If

                End If
                If Not lclConnections(i).Con.Analysed Then UnknownFlag = UnknownFlag + 1
            End If
        Next i

        If AllowTee Then
            If UsedCount = 3 Then
                If KnownFlag = 1 Then
                    Analysed = True
                    Solver.AllSeq.Add(Me)
                    Solver.posnodes.Remove(itemName)

                    'might be better to call status update here but outstanding issue is
                    '   how to get total nodes.
                Else
                    'infeasible
                End If
            End If
        Else
            If UsedCount = 3 Or UsedCount = 2 Then
                If UnknownFlag = UsedCount - 1 Then
                    Analysed = True
                    Solver.AllSeq.Add(Me)
                    Solver.posnodes.Remove(itemName)
                    'might be better to call status update here but outstanding issue is
                    '   how to get total nodes.
                Else
                    'infeasible
                End If
            Else
                'infeasible
            End If
        End If
    End Sub


    ''' <summary>
    ''' Accepts the drum as a tear only when it is not ignored, all three slots are connected and
    ''' exactly one end has a trial flow, which must not be -32768. IdxK then holds that slot and
    ''' IdxU1, IdxU2 the first and last unknown ones. Example: known at slot 1 gives IdxK 1, IdxU1
    ''' 0, IdxU2 2.
    ''' </summary>
    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean
        ''Will not tear because of black oil pressure loss calcs
        ''Must have two connections unknown
        On Error Resume Next
        Dim count As Integer
        Dim Idx As Integer
        Dim p As clsPipe
        Dim sr As clsSegRes
        Dim idx2 As Integer

        TearStatus = False

        If Ignored = 1 Then Exit Function

        'this check is to see if the a pressure loss calculation can be made
        For idx = 0 To 2
            If lclConnections(idx).Con Is Nothing Then Exit Function
        Next idx

        count = 0
        For idx = 0 To 2
            p = lclConnections(idx).Con
            If p.SegRes.TestFlow(lclConnections(idx).Idx) <> -32767 Then
                count = count + 1
                idx2 = idx
            End If
        Next idx
        If count <> 1 Then Exit Function


        p = lclConnections(idx2).Con
        If p.SegRes.TestFlow(lclConnections(idx2).Idx) = -32768 Then Exit Function

        IdxU1 = -32767
        For Idx = 0 To 2
            p = lclConnections(Idx).Con
            sr = p.SegRes

            If (sr.TestFlow(lclConnections(Idx).Idx) <> -32767) Then IdxK = Idx

            If (IdxU1 = -32767 And (sr.TestFlow(lclConnections(Idx).Idx) = -32767)) Then IdxU1 = Idx

            ' On the slot that sets IdxU1 this also sets IdxU2 to the same slot; the later unknown
            ' slot overwrites it.
            If (IdxU1 <> -32767 And (sr.TestFlow(lclConnections(Idx).Idx) = -32767)) Then IdxU2 = Idx
        Next Idx
        TearStatus = True


    End Function


    ''' <summary>
    ''' The clsUnitOp_* members route IUnitOp calls to the public methods above.
    ''' </summary>
    Public Sub clsUnitOp_AddToAnalysis(ByRef AllowTee As Boolean) Implements IUnitOp.AddToAnalysis
        Call AddToAnalysis(AllowTee)
    End Sub

    Public Function clsUnitOp_AllPresKnown() As Boolean Implements IUnitOp.AllPresKnown
        Return AllPresKnown()
    End Function

    Public Sub clsUnitOp_ConClear(ByRef ObjectName As String) Implements IUnitOp.ConClear
        Call ConClear(ObjectName)
    End Sub

    Public Sub clsUnitOp_ConKill(ByRef Name As String) Implements IUnitOp.ConKill
        Call ConKill(Name)
    End Sub

    Public Sub clsUnitOp_ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer) Implements IUnitOp.ConSet
        Call ConSet(Index, Item, ItemIndex)
    End Sub

    Public Sub clsUnitOp_ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp) Implements IUnitOp.ConSetObject
        Call ConSetObject(idx, obj)
    End Sub

    Public Sub clsUnitOp_Destroy() Implements IUnitOp.Destroy
        Call Destroy()
    End Sub

    Private Function clsUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
        Return FlowKnown(UnknownPipe, KnownPipe)
    End Function

    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        Return ItemType()
    End Function

    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        Return Pressure()
    End Function

    Public Function clsUnitOp_TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
        Return TearStatus(IdxK, IdxU1, IdxU2)
    End Function

    Public Function clsUnitOp_TestBalanceConvergant() As Boolean Implements IUnitOp.TestBalanceConvergant
        Return TestBalanceConvergant()
    End Function

    Public Function clsUnitOp_TestBalanceLoop() As Short Implements IUnitOp.TestBalanceLoop
        Return TestBalanceLoop()
    End Function

    Public Sub clsUnitOp_TestPressure() Implements IUnitOp.TestPressure
        Call TestPressure()
    End Sub

    Public Function clsUnitOp_Ignored() As Short Implements IUnitOp.Ignored
        Return Ignored
    End Function

    ''' <summary>
    ''' Sequential balance. The drum mixes its inlets into one outlet or, as a tear node, splits one
    ''' inlet between BalEnd and TearEnd like a tee. Without LoopSys or LoopWithSeparators the
    ''' outlets are BalEnd (and TearEnd when IsTear) and the other calculable ends are inlets. With
    ''' either, the ends are told apart by the sign of their molar flow (into the drum at end 1 when
    ''' >= 0, at end 0 when <= 0), and an inflowing end whose composition is still unset holds the
    ''' balance back. Returns 1 once the outlets are written and 0 otherwise.
    ''' </summary>
    Public Function Balance(ByRef LoopSys As Boolean) As Short
        On Error GoTo L0
        Dim InSlots As New List(Of Integer)
        Dim OutSlots As New List(Of Integer)
        Dim OutFlows As New List(Of Double)
        Dim i, k, nKnown, iKnown As Integer
        Dim sr As clsSegRes
        Dim ByDirection, Inward As Boolean
        Dim Inflow, Frac As Double
        Dim Leaving(1) As Double

        Balance = 0
        ' Direction decides the roles in a loop solve or when the solver loops with separators;
        ' otherwise they come from BalEnd and TearEnd.
        ByDirection = LoopSys Or Solver.LoopWithSeparators
        For i = 0 To 2
            With lclConnections(i)
                If .Con IsNot Nothing Then
                    If ByDirection Then
                        If .Con.CanCalc Then
                            sr = .Con.SegRes
                            ' Example: a pipe joined at end 0 with molar flow -4 runs towards end
                            ' 0 and so into the drum; at end 1 the same flow would leave. Zero
                            ' flow counts as inward at either end.
                            Inward = (.Idx = 1 And sr.MolarFlow >= 0) Or (.Idx = 0 And sr.MolarFlow <= 0 And sr.MolarFlow <> -32767.0#)
                            If Not Inward Then
                                OutSlots.Add(i)
                            ElseIf sr.Phase(.Idx, 0).Composition(1) <> -32767.0# Or (LoopSys And Solver.HeatBalIter > 1) Then
                                InSlots.Add(i)
                            Else
                                Exit Function
                            End If
                        End If
                    ElseIf i = BalEnd Or (IsTear And i = TearEnd) Then
                        OutSlots.Add(i)
                    ElseIf .Con.CanCalc Then
                        InSlots.Add(i)
                    End If
                End If
            End With
        Next i
        ' A drum with no inlet or no outlet is left unbalanced.
        If InSlots.Count = 0 Or OutSlots.Count = 0 Then Exit Function

        ' Flows are counted positive into the drum (Inflow) and out of it (Leaving), whichever end
        ' of each pipe is joined here.
        Inflow = 0.0#
        For Each i In InSlots
            With lclConnections(i)
                sr = .Con.SegRes
                If sr.MolarFlow = -32767.0# Or sr.Phase(.Idx, 0).Composition(1) = -32767.0# Then Exit Function
                ' Inflow is positive into the drum. Example: 10 at an end-1 join and -3 at an
                ' end-0 join give 13.
                Inflow = Inflow + If(.Idx = 1, sr.MolarFlow, -sr.MolarFlow)
            End With
        Next i

        If OutSlots.Count = 1 Then
            ' A single outlet takes the whole inflow.
            Leaving(0) = Inflow
        ElseIf OutSlots.Count = 2 And InSlots.Count = 1 Then
            nKnown = 0
            iKnown = -1
            For k = 0 To 1
                With lclConnections(OutSlots(k))
                    sr = .Con.SegRes
                    If LoopSys Then
                        ' Each outlet's trial flow TestFlow(0), turned positive-out by flipping
                        ' its sign at an end-1 join.
                        Leaving(k) = If(.Idx = 0, sr.TestFlow(0), -sr.TestFlow(0))
                    ElseIf sr.MolarFlow <> -32767.0# Then
                        nKnown = nKnown + 1
                        iKnown = k
                        Leaving(k) = If(.Idx = 0, sr.MolarFlow, -sr.MolarFlow)
                    End If
                End With
            Next k
            ' As for the tee: with LoopSys each outlet keeps its trial flow. Under
            ' LoopWithSeparators the branch flows set by the loop solver stay; with one of them set
            ' the other takes the remainder, and a branch that already takes more than comes in is a
            ' recycle. Otherwise the first outlet takes 1 - TearFactor of the inflow and the second
            ' TearFactor, the split that the convergent solver sets on the tear node.
            If Not LoopSys And Solver.LoopWithSeparators Then
                If nKnown = 0 Then Exit Function
                If nKnown = 1 Then
                    If Math.Abs(Leaving(iKnown)) > Math.Abs(Inflow) Then
                        Solver.DidRecycle = True
                        Solver.PenaltyCurrent = Math.Abs(Math.Abs(Leaving(iKnown)) - Math.Abs(Inflow))
                        Exit Function
                    End If
                    ' Example: Inflow 10 with one known outlet at 4 leaves 6 for the other.
                    Leaving(1 - iKnown) = Inflow - Leaving(iKnown)
                End If
            ElseIf Not LoopSys Then
                For k = 0 To 1
                    ' Example: TearFactor 0.3 and Inflow 10 give 7 and 3. A zero share becomes
                    ' 0.0001, so neither outlet gets exactly zero.
                    Frac = If(k = 0, 1 - TearFactor, TearFactor)
                    If Frac = 0 Then Frac = 0.0001
                    Leaving(k) = Frac * Inflow
                Next k
            End If
        Else
            Exit Function
        End If
        ' Each leaving flow is turned back into the sign along its pipe: positive at an end-0
        ' join, negative at end 1.
        For k = 0 To OutSlots.Count - 1
            OutFlows.Add(If(lclConnections(OutSlots(k)).Idx = 0, Leaving(k), -Leaving(k)))
        Next k

        StatusUpdate(0, "B : " & ViewName)
        ' The "B : name" status is shown only while the streams are separated.
        If SeparateStreams(InSlots, OutSlots, OutFlows) Then Balance = 1
        StatusUpdate(0, "")
        Exit Function
' Any error returns 0.
L0:
        Balance = 0
    End Function

    ''' <summary>
    ''' Loop-mode balance for NewLoopBalance, as for the tee: ready when the inlet pipes (flow into
    ''' the drum) have balanced and the outlet pipes (trial flow out of it) have not. A pass-through
    ''' or a mix of two inlets is balanced in any Mode; a split of one inlet only with Mode 1, where
    ''' the first outlet keeps its trial flow and the second takes the remainder. The outlets'
    ''' TestFlow takes their new molar flow. Returns True once per reset of BalanceLoopDone.
    ''' </summary>
    Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop
        On Error GoTo L0
        Dim InSlots As New List(Of Integer)
        Dim OutSlots As New List(Of Integer)
        Dim OutFlows As New List(Of Double)
        Dim i, Cnt As Integer
        Dim Pipe As clsPipe
        Dim Inflow, Rest As Double

        BalanceLoop = False
        ' The drum stays balanced until BalanceLoopDone is reset.
        If BlDone Then Exit Function

        Cnt = 0
        For i = 0 To 2
            With lclConnections(i)
                If .Con IsNot Nothing Then
                    Pipe = .Con
                    If Pipe.CanCalc Then
                        Cnt = Cnt + 1
                        ' An inlet is a pipe already balanced (BalanceLoopDone -1) whose molar
                        ' flow points into the drum; an outlet is one not yet balanced (0) whose
                        ' trial flow points away. Calculable pipes matching neither still count in
                        ' Cnt, which then fails the patterns below.
                        If Pipe.BalanceLoopDone = -1 AndAlso ((.Idx = 1 And Pipe.SegRes.MolarFlow >= 0) Or (.Idx = 0 And Pipe.SegRes.MolarFlow < 0 And Pipe.SegRes.MolarFlow <> -32767.0#)) Then
                            InSlots.Add(i)
                        ElseIf Pipe.BalanceLoopDone = 0 AndAlso ((.Idx = 0 And Pipe.SegRes.TestFlow(0) >= 0) Or (.Idx = 1 And Pipe.SegRes.TestFlow(0) < 0 And Pipe.SegRes.TestFlow(0) <> -32767.0#)) Then
                            OutSlots.Add(i)
                        End If
                    End If
                End If
            End With
        Next i

        ' Example: with all three calculable, two balanced inflows and one unbalanced outflow
        ' pass; one inflow with two outflows passes only with Mode 1.
        If Not ((Cnt = 2 And InSlots.Count = 1 And OutSlots.Count = 1) Or (Cnt = 3 And InSlots.Count = 2 And OutSlots.Count = 1) Or _
                (Cnt = 3 And InSlots.Count = 1 And OutSlots.Count = 2 And Mode = 1)) Then Exit Function

        Inflow = 0.0#
        For Each i In InSlots
            With lclConnections(i)
                Inflow = Inflow + If(.Idx = 1, .Con.SegRes.MolarFlow, -.Con.SegRes.MolarFlow)
            End With
        Next i
        If OutSlots.Count = 1 Then
            ' Signed along the outlet pipe.
            OutFlows.Add(If(lclConnections(OutSlots(0)).Idx = 0, Inflow, -Inflow))
        Else
            ' The first outlet keeps its TestFlow(0) as stored; the second takes the rest of the
            ' magnitude, signed for its end. Example: Inflow 10 and a first trial flow of -4 leave
            ' 6.
            OutFlows.Add(lclConnections(OutSlots(0)).Con.SegRes.TestFlow(0))
            Rest = Math.Abs(Inflow) - Math.Abs(OutFlows(0))
            OutFlows.Add(If(lclConnections(OutSlots(1)).Idx = 0, Rest, -Rest))
        End If

        StatusUpdate(0, "B : " & ViewName)
        If Not SeparateStreams(InSlots, OutSlots, OutFlows) Then Exit Function
        ' Both trial-flow entries take the new molar flow, so the next direction tests read it.
        For Each i In OutSlots
            With lclConnections(i).Con.SegRes
                .TestFlow(0) = .MolarFlow
                .TestFlow(1) = .MolarFlow
            End With
        Next i

        BlDone = True
        BalanceLoop = True
        Exit Function
L0:
        BalanceLoop = False
    End Function

    ''' <summary>
    ''' Mixes the streams entering at InSlots, flashes the mixture at PresBody for TempBody and
    ''' writes its vapour onto the pipe ends at OutSlots with the vapour share of the molar flows
    ''' OutFlows (signed along each pipe). The mass and rated flows follow the vapour molar weight. Without vapour the
    ''' outlets take NoVapourComposition at TempBody, and VapourInOutlet is False. If the body flash
    ''' fails, the whole mixture passes on. Returns False, writing nothing, while an inlet is unknown.
    ''' </summary>
    Private Function SeparateStreams(ByVal InSlots As List(Of Integer), ByVal OutSlots As List(Of Integer), ByVal OutFlows As List(Of Double)) As Boolean
        On Error GoTo L0
        Dim i, k, e As Integer
        Dim sr As clsSegRes
        Dim PipeIn, Pipe As clsPipe
        Dim Comp() As Double
        Dim Inward, TotIn, AbsIn, MassIn, RatedIn, HMix, MolWt, Vel, VelB, KinIn, KinBody, HStag, Pbody, TGuess As Double
        Dim RatedKnown, FlashOk, NoVapour As Boolean
        Dim Ph(4) As clsPhase

        SeparateStreams = False
        ' Comp is zero-based while component indices run from 1.
        ReDim Comp(Components.Count - 1)
        TotIn = 0.0#
        AbsIn = 0.0#
        MassIn = 0.0#
        RatedIn = 0.0#
        HMix = 0.0#
        RatedKnown = True
        For Each i In InSlots
            With lclConnections(i)
                sr = .Con.SegRes
                ' An inlet with unset flow or composition returns False before any outlet is
                ' touched.
                If sr.MolarFlow = -32767.0# OrElse sr.Phase(.Idx, 0).Composition(1) = -32767.0# Then Exit Function
                Inward = If(.Idx = 1, sr.MolarFlow, -sr.MolarFlow)
                MolWt = sr.Phase(.Idx, 0).Composition.MolWt
                TotIn = TotIn + Inward
                AbsIn = AbsIn + Math.Abs(sr.MolarFlow)
                ' Signed flow times molar weight; with RatedIn it sets the rated-to-mass ratio
                ' below.
                MassIn = MassIn + Inward * MolWt
                ' One inlet without a rated flow leaves every outlet's rated flow unset.
                If sr.RatedFlow = -32767.0# Then
                    RatedKnown = False
                Else
                    RatedIn = RatedIn + If(.Idx = 1, sr.RatedFlow, -sr.RatedFlow)
                End If
                For k = 1 To Components.Count
                    ' Component flows accumulate. Example: 10 of (1, 0) and 30 of (0.5, 0.5) give
                    ' (25, 15), later divided by TotIn 40 into (0.625, 0.375).
                    Comp(k - 1) = Comp(k - 1) + sr.Phase(.Idx, 0).Composition.Fraction(k) * Inward
                Next k
                ' Kinetic energy per kmol is 0.5·v²·MolWt/1000; an unset velocity counts as rest.
                KinIn = 0.0#
                If Solver.UseKineticEnergy = 1 Then
                    Vel = sr.Velocity(.Idx)
                    If Vel = -32767.0# Then Vel = 0.0#
                    KinIn = 0.5 * Vel ^ 2 * MolWt / 1000
                End If
                ' Weighted by absolute molar flow. Example: flows 2 and 3 at enthalpies 100 and
                ' 200 give HMix 800 and HStag 160.
                HMix = HMix + (sr.Phase(.Idx, PhaseConstants.phsFluid).Enthalpy + KinIn) * Math.Abs(sr.MolarFlow)
            End With
        Next i

        PipeIn = lclConnections(InSlots(0)).Con
        ' Ph(0) starts as a copy of the first inlet's phase, so its other properties carry over;
        ' only composition and enthalpy are replaced. With TotIn zero the first inlet's
        ' composition stands.
        InitPhases(Ph)
        Ph(0).Copy(PipeIn.SegRes.Phase(lclConnections(InSlots(0)).Idx, 0))
        If TotIn <> 0 Then
            For k = 1 To Components.Count
                Ph(0).Composition.Fraction(k) = Comp(k - 1) / TotIn
            Next k
        End If
        ' With no flow at all the first inlet's own enthalpy stands.
        If AbsIn > 0 Then HStag = HMix / AbsIn Else HStag = Ph(0).Enthalpy

        VelB = VelBody
        If VelB = -32767.0# Then VelB = 0.0#
        KinBody = 0.0#
        If Solver.UseKineticEnergy = 1 Then KinBody = 0.5 * VelB ^ 2 * Ph(0).Composition.MolWt / 1000
        ' Enthalpy at body velocity: the kinetic share at VelBody, 0 when unset, is taken off the
        ' stagnation value.
        Ph(0).Enthalpy = HStag - KinBody
        Pbody = PresBody
        ' With no body pressure yet, the flash uses the first outlet's pressure at its joined end.
        If Pbody = -32767.0# Then Pbody = lclConnections(OutSlots(0)).Con.SegRes.PresProp(lclConnections(OutSlots(0)).Idx)
        TGuess = PipeIn.SegRes.Temp(lclConnections(InSlots(0)).Idx)
        ' Ph(1) is then read as the vapour, its Fraction as the vapour share of the molar flow;
        ' the first inlet's temperature is the guess.
        FlashOk = PHFlash(ViewName, modIface.VleMethod(PipeIn), Solver.Enthalpy, Pbody, TempBody, Ph(0), Ph(1), Ph(2), Ph(3), Ph(4), TGuess)

        ' No vapour is declared only when the flash succeeded and Ph(1).Fraction is not positive.
        NoVapour = FlashOk And Not Ph(1).Fraction > 0
        VapourInOutlet = Not NoVapour
        If FlashOk And Not NoVapour Then
            ' The vapour keeps its body stagnation enthalpy.
            HStag = Ph(1).Enthalpy
            If Solver.UseKineticEnergy = 1 Then HStag = HStag + 0.5 * VelB ^ 2 * Ph(1).Composition.MolWt / 1000
        End If

        For k = 0 To OutSlots.Count - 1
            Pipe = lclConnections(OutSlots(k)).Con
            e = lclConnections(OutSlots(k)).Idx
            With Pipe.SegRes
                If NoVapour Then
                    .Phase(e, 0).Composition.Copy(NoVapourComposition)
                ElseIf FlashOk Then
                    .Phase(e, 0).Composition.Copy(Ph(1).Composition)
                Else
                    .Phase(e, 0).Composition.Copy(Ph(0).Composition)
                End If
                MolWt = .Phase(e, 0).Composition.MolWt
                .MolWt = MolWt
                ' Only the vapour leaves the drum.
                .MolarFlow = OutFlows(k) * IIf(FlashOk, Ph(1).Fraction, 1.0#)
                .MassFlow = .MolarFlow * MolWt
                If Not RatedKnown Then
                    .RatedFlow = -32767.0#
                ElseIf MassIn = 0 Then
                    .RatedFlow = If(e = 0, RatedIn, -RatedIn) / OutSlots.Count
                Else
                    .RatedFlow = RatedIn / MassIn * .MassFlow
                End If

                ' Each outlet end gets the stagnation enthalpy and the no-vapour flag.
                WriteDrumOutlet(Pipe, e, MolWt, HStag, NoVapour, TempBody, ViewName)
            End With
        Next k

        SeparateStreams = True
        Exit Function
L0:
        ' An error skips its statement and the function carries on, so it can still return True.
        Resume Next
    End Function
    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        Return Balance(LoopFlag)
    End Function

    ''' <summary>
    ''' Sorts ends by mass-flow sign, zero counting as inflow at either end. Returns False while any
    ''' connected pipe's mass flow is -32767 or any inflow end lacks an SPL; otherwise writes -255
    ''' to SPL at every outflow end and returns True.
    ''' </summary>
    Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL

        Dim p As clsPipe
        Dim InP As New List(Of clsPipe)
        Dim InIdx As New List(Of Integer)
        Dim OutP As New List(Of clsPipe)
        Dim OutIdx As New List(Of Integer)
        Dim idx As Integer
        Dim UsedCount As Integer

        For idx = 0 To 2
            If Me.ConObject(idx) IsNot Nothing Then
                If Me.ConObject(idx).SegRes.MassFlow = -32767 Then
                    CalculateSPL = False
                    Exit Function
                End If
            End If
        Next idx

        UsedCount = 0
        For idx = 0 To 2
            If lclConnections(idx).Con IsNot Nothing Then
                UsedCount = UsedCount + 1
                p = lclConnections(idx).Con
                If lclConnections(idx).Idx = 1 And p.SegRes.MassFlow >= 0 Then
                    InP.Add(p)
                    InIdx.Add(lclConnections(idx).Idx)
                ElseIf lclConnections(idx).Idx = 0 And p.SegRes.MassFlow <= 0 Then
                    InP.Add(p)
                    InIdx.Add(lclConnections(idx).Idx)
                ElseIf lclConnections(idx).Idx = 0 And p.SegRes.MassFlow > 0 Then
                    OutP.Add(p)
                    OutIdx.Add(lclConnections(idx).Idx)
                ElseIf lclConnections(idx).Idx = 1 And p.SegRes.MassFlow < 0 Then
                    OutP.Add(p)
                    OutIdx.Add(lclConnections(idx).Idx)
                End If
            End If
        Next idx

        For idx = 0 To InP.Count - 1
            If InP.Item(idx).SegRes.SPL(InIdx.Item(idx)) = -32767 Then
                CalculateSPL = False
                Exit Function
            End If
        Next

        For idx = 0 To OutP.Count - 1
            OutP.Item(idx).SegRes.SPL(OutIdx.Item(idx)) = -255
        Next idx

        CalculateSPL = True


    End Function
    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetEquationCoefficients
        ' Errors inside SetEquationCoefficients are swallowed here as well.
        On Error Resume Next
        Call SetEquationCoefficients(NZ, a, b)
    End Sub
    ''' <summary>
    ''' Adds one mass-balance row numbered Seq: each calculable connected pipe's Seq variable gets
    ''' -1 when joined at end 0 and +1 at end 1, right side 0. Example: an inlet joined at end 1 and
    ''' an outlet at end 0 give x_in - x_out = 0. NZ advances once per entry, so a() must have room.
    ''' </summary>
    Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
        On Error GoTo skip
        Dim c As Double
        Dim idx As Integer
        For idx = 0 To 2
            If lclConnections(idx).Con IsNot Nothing Then
                If lclConnections(idx).Con.CanCalc Then
                    If lclConnections(idx).Idx = 0 Then
                        c = -1
                    Else
                        c = 1
                    End If
                    With a(NZ)
                        .equation = Seq
                        .Variable = lclConnections(idx).Con.Seq
                        .value = c
                    End With
                    NZ = NZ + 1
                End If
            End If
        Next idx

        b(Seq) = 0

        Exit Sub
skip:
        Resume Next
    End Sub
    ''' <summary>
    ''' Pressure step for a tear node. The BalEnd and TearEnd slots are the ends with known pressure
    ''' and the third slot is written. From each known end the pressure is carried into the vapour
    ''' space and on to the third pipe; only the BalEnd pass sets PresBody and writes the third
    ''' pipe's pressure, density, velocity and sound speed. Returns (InP2 - InP) / InP2 for the body
    ''' pressures reached from TearEnd and BalEnd: 100 and 95 give 0.05. Returns 0 while either
    ''' known pressure is unset.
    ''' </summary>
    Private Function PressureCalcTee() As Double
        'Will not tear because of black oil pressure loss calcs
        Dim InP As Double
        Dim InP2 As Double
        Dim VapourDia As Double
        Dim outDia(1) As Double
        Dim inDia(1) As Double
        Dim inIdx As Integer
        Dim P(1) As clsPipe
        Dim Pin(1) As clsPipe
        Dim idxIn(1) As Integer
        Dim idxOut(1) As Integer
        Dim SegIn(1) As clsSegRes
        Dim SegOut(1) As clsSegRes
        Dim Phase(4) As clsPhase
        Dim TotalInFlow As Double
        Dim PseudoDiameter As Double
        Dim DenOut(1) As Double
        Dim SoundOut(1) As Double
        Dim VelOut(1) As Double
        Dim FlowArea As Double

        Dim PresOut(1) As Double
        Dim PresIn(1) As Double

        On Error GoTo skip
        InitPhases(Phase)
        'new code - Assume that balend and tearend are not in same inlet condition


        For inIdx = 0 To 2
            ' Example: BalEnd 0 and TearEnd 2 make slot 1 the third pipe P(0).
            If BalEnd = inIdx Then
                Pin(0) = lclConnections(inIdx).Con
                idxIn(0) = lclConnections(inIdx).Idx
            ElseIf TearEnd = inIdx Then
                Pin(1) = lclConnections(inIdx).Con
                idxIn(1) = lclConnections(inIdx).Idx
            Else
                P(0) = lclConnections(inIdx).Con
                idxOut(0) = lclConnections(inIdx).Idx
            End If
        Next inIdx
        SegOut(0) = P(0).SegRes
        SegIn(0) = Pin(0).SegRes
        SegIn(1) = Pin(1).SegRes ' is there actually a problem here?

        Dim AreaIdeal As Double 'vapour space area

        ' Converted to VapourDia below as in PressureCalcMixer.
        AreaIdeal = VapourSpace(0.001 * Diameter, 0.001 * LiquidLevel)

        outDia(0) = P(0).Internal
        inDia(0) = Pin(0).Internal
        inDia(1) = Pin(1).Internal

        VapourDia = 1000 * System.Math.Sqrt(4 * AreaIdeal / 3.141592654)
        Dim FlowOutUsed(1) As Double
        Dim FLOWUSED(1) As Double
        If P(0) IsNot Nothing Then
            If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, P(0)) Then
                FlowOutUsed(0) = SegOut(0).RatedFlow
            Else
                FlowOutUsed(0) = SegOut(0).MassFlow
            End If
        End If

        For inIdx = 0 To 1
            If Pin(inIdx) IsNot Nothing Then
                If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, Pin(inIdx)) Then
                    FLOWUSED(inIdx) = SegIn(inIdx).RatedFlow
                Else
                    FLOWUSED(inIdx) = SegIn(inIdx).MassFlow
                End If
            End If
        Next inIdx

        ' Denominator for each known end's PartialBody share.
        TotalInFlow = System.Math.Abs(FLOWUSED(0)) + System.Math.Abs(FLOWUSED(1))
        ' PresIn holds the pressures at the two inlet ends. If either is still -32767, the method
        ' returns 0 before touching PresBody or the outlet.
        PresIn(0) = SegIn(0).Pres(idxIn(0))
        PresIn(1) = SegIn(1).Pres(idxIn(1))
        If PresIn(0) = -32767 Or PresIn(1) = -32767 Then
            PressureCalcTee = 0.0#
            Exit Function
        End If

        If LossMethod = 1 Or LossMethod = 2 Then
            Dim iKnownOutForTee As Boolean
            ' Only LossMethod 1 passes True as the known-outlet flag.
            If LossMethod = 1 Then
                iKnownOutForTee = True
            Else
                iKnownOutForTee = False
            End If
            For inIdx = 0 To 1
                If PartialBody = 0 Then
                    If Incomp = 4 Then
                        PresOut(inIdx) = InletPressureIdeal(ViewName, ViewName, Pin(inIdx).ViewName, VapourDia, inDia(inIdx), FLOWUSED(inIdx), SegIn(inIdx).Phase(idxIn(inIdx), 0), TempBody, modIface.VleMethod(Pin(inIdx)), PresIn(inIdx), Solver.CheckChoke <> 0, VelOut(inIdx), SoundOut(inIdx), DenOut(inIdx), Isothermal, -32767)
                    Else
                        PresOut(inIdx) = InletPressureSizeChange(ViewName, ViewName, Pin(inIdx).ViewName, VapourDia, inDia(inIdx), 3.141592654, FLOWUSED(inIdx), SegIn(inIdx).Phase(idxIn(inIdx), 0), TempBody, modIface.VleMethod(Pin(inIdx)), PresIn(inIdx), Solver.CheckChoke <> 0, VelOut(inIdx), SoundOut(inIdx), DenOut(inIdx), TwoPhase, Incomp, IncompTran, Isothermal, PresBody, iKnownOutForTee, 0)
                    End If
                Else
                    ' Same scaling and limits as PressureCalcMixer's BodyDia.
                    If TotalInFlow > 0 Then
                        PseudoDiameter = VapourDia * Math.Sqrt(System.Math.Abs(FLOWUSED(inIdx) / TotalInFlow))
                        If PseudoDiameter > VapourDia Then PseudoDiameter = VapourDia
                        If PseudoDiameter < 0.000001 Then PseudoDiameter = 0.000001
                    Else
                        PseudoDiameter = 0.000001
                    End If
                    If Incomp = 4 Then
                        PresOut(inIdx) = InletPressureIdeal(ViewName, ViewName, Pin(inIdx).ViewName, PseudoDiameter, inDia(inIdx), FLOWUSED(inIdx), SegIn(inIdx).Phase(idxIn(inIdx), 0), TempBody, modIface.VleMethod(Pin(inIdx)), PresIn(inIdx), Solver.CheckChoke <> 0, VelOut(inIdx), SoundOut(inIdx), DenOut(inIdx), Isothermal, -32767)
                    Else
                        PresOut(inIdx) = InletPressureSizeChange(ViewName, ViewName, Pin(inIdx).ViewName, PseudoDiameter, inDia(inIdx), 3.141592654, FLOWUSED(inIdx), SegIn(inIdx).Phase(idxIn(inIdx), 0), TempBody, modIface.VleMethod(Pin(inIdx)), PresIn(inIdx), Solver.CheckChoke <> 0, VelOut(inIdx), SoundOut(inIdx), DenOut(inIdx), TwoPhase, Incomp, IncompTran, Isothermal, PresBody, iKnownOutForTee, 0)
                    End If
                End If
                ' The BalEnd pass fixes PresBody; the TearEnd pass keeps its body pressure only in
                ' InP2.
                If inIdx = 0 Then
                    PresBody = PresOut(inIdx)
                    InP = PresBody
                Else
                    InP2 = PresOut(inIdx)
                End If

                ' From the body into the third pipe, solved from this pass's body pressure.
                If Incomp = 4 Then
                    PresOut(inIdx) = InletPressureIdeal(ViewName, P(0).ViewName, ViewName, outDia(0), VapourDia, FlowOutUsed(0), SegOut(0).Phase(idxOut(0), 0), SegOut(0).Temp(idxOut(0)), modIface.VleMethod(Pin(inIdx)), PresOut(inIdx), Solver.CheckChoke <> 0, VelOut(inIdx), SoundOut(inIdx), DenOut(inIdx), Isothermal, -32767)
                Else
                    PresOut(inIdx) = InletPressureSizeChange(ViewName, P(0).ViewName, ViewName, outDia(0), VapourDia, 3.141592654, FlowOutUsed(0), SegOut(0).Phase(idxOut(0), 0), SegOut(0).Temp(idxOut(0)), modIface.VleMethod(Pin(inIdx)), PresOut(inIdx), Solver.CheckChoke <> 0, VelOut(inIdx), SoundOut(inIdx), DenOut(inIdx), TwoPhase, Incomp, IncompTran, Isothermal, PresBody, iKnownOutForTee, 0)
                End If
                If inIdx = 0 Then
                    AreaIdeal = P(0).Internal
                    ' Area from the third pipe's internal diameter; velocities follow flow / (area
                    ' × 3600 × density) as in PressureCalcMixer.
                    FlowArea = Area(AreaIdeal)
                    SegOut(0).Phase(idxOut(0), 0).density = DenOut(inIdx)
                    SegOut(0).Velocity(idxOut(0)) = Math.Abs(SegOut(0).MassFlow) / (FlowArea * 3600 * DenOut(0))
                    SegOut(0).VelocityUsed(idxOut(0)) = Math.Abs(FlowOutUsed(0)) / (FlowArea * 3600 * DenOut(0))
                    SegOut(0).SpeedOfSound(idxOut(0)) = SoundOut(inIdx)

                    SegOut(0).Pres(idxOut(0)) = PresOut(inIdx)
                End If
            Next inIdx

        Else
            'loss equation just for kf
            For inIdx = 0 To 2 - 1
                ' Choke-only path: the body takes the BalEnd pressure unchanged and only the third
                ' pipe's end is solved from it; InP2 is the TearEnd pressure as read.
                If inIdx = 0 Then
                    PresOut(inIdx) = InletPressureChokeOnly(ViewName, P(0).ViewName, outDia(0), FlowOutUsed(0), SegOut(0).Phase(idxOut(0), 0), SegOut(0).Temp(idxOut(0)), modIface.VleMethod(P(0)), PresIn(inIdx), Solver.CheckChoke <> 0, VelOut(0), SoundOut(0), DenOut(0))

                    AreaIdeal = P(0).Internal
                    FlowArea = Area(AreaIdeal)
                    PresBody = PresIn(0)
                    InP = PresBody
                    SegOut(0).Phase(idxOut(0), 0).density = DenOut(0)
                    SegOut(0).Velocity(idxOut(0)) = Math.Abs(SegOut(0).MassFlow) / (FlowArea * 3600 * DenOut(0))
                    SegOut(0).VelocityUsed(idxOut(0)) = Math.Abs(FlowOutUsed(0)) / (FlowArea * 3600 * DenOut(0))
                    SegOut(0).SpeedOfSound(idxOut(0)) = SoundOut(0)

                    SegOut(0).Pres(idxOut(0)) = PresOut(0)
                Else
                    'have combined condition not ut middle = p2_starm * area2/area1
                    InP2 = PresIn(1)
                End If
            Next inIdx
        End If
        'calcs of min delta p
        PressureCalcTee = (InP2 - InP) / InP2
        Exit Function
skip:
        Resume Next
    End Function

    ''' <summary>
    ''' Molar-balance rows from trial flows. Sign × TestFlow(0) &lt; 0 marks a pipe whose trial flow
    ''' leaves the drum: end 0 with positive flow or end 1 with negative. Two leaving pipes give two
    ''' rows, each equating the entering pipe's SeqNode variable with one leaving pipe's; otherwise
    ''' one row weights each calculable pipe by its signed trial flow. ne advances per row and NZ
    ''' per entry.
    ''' </summary>
    Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)

        Dim p As clsPipe
        Dim Entered As Short
        Dim Sign As Double
        Dim idx As Integer
        Dim HasPositiveOrZeroFlow As Integer
        Dim NegativeFlowedPipes(1) As Integer


        On Error GoTo skip

        'the model would be formed as the sum incoming flows = sum out going flows
        'then test balance would replace the smallest flow to have as the unknown value

        'then if one out going flow is zero then the test balance value (m star ) equals the inflows
        'this is because a one to one relationship

        Entered = 0
        For idx = 0 To 2
            p = lclConnections(idx).Con
            If p IsNot Nothing Then
                If p.CanCalc Then
                    If lclConnections(idx).Idx = 0 Then
                        Sign = -1
                    Else
                        Sign = +1

                    End If

                    ' Example: end 0 with trial flow 6 gives -6 and counts as leaving; end 1 with
                    ' 6 gives +6 and becomes HasPositiveOrZeroFlow, which keeps the last such
                    ' slot, 0 when there is none.
                    If Sign * p.SegRes.TestFlow(0) < 0 Then
                        Entered += 1
                        NegativeFlowedPipes(Entered - 1) = idx
                    Else
                        'this is a known flow there shlould only be one
                        HasPositiveOrZeroFlow = idx
                    End If
                End If
            End If
        Next
        ' Example: rows x_in - x_a = 0 and x_in - x_b = 0.
        If Entered = 2 Then
            With a(NZ)
                .equation = ne
                .Variable = lclConnections(HasPositiveOrZeroFlow).Con.SeqNode
                .value = 1
            End With

            NZ = NZ + 1
            With a(NZ)
                .equation = ne
                .Variable = lclConnections(NegativeFlowedPipes(0)).Con.SeqNode
                .value = -1
            End With

            NZ = NZ + 1
            b(ne) = 0
            ne = ne + 1


            With a(NZ)
                .equation = ne
                .Variable = lclConnections(HasPositiveOrZeroFlow).Con.SeqNode
                .value = 1
            End With

            NZ = NZ + 1
            With a(NZ)
                .equation = ne
                .Variable = lclConnections(NegativeFlowedPipes(1)).Con.SeqNode
                .value = -1
            End With

            NZ = NZ + 1
            b(ne) = 0
            ne = ne + 1

        Else

            For idx = 0 To 2
                p = lclConnections(idx).Con
                If p IsNot Nothing Then
                    If p.CanCalc Then
                        If lclConnections(idx).Idx = 0 Then
                            Sign = -1
                        Else
                            Sign = +1

                        End If

                        With a(NZ)
                            .equation = ne
                            .Variable = p.SeqNode
                            ' Example: an inflow of 6 at end 1 and an outflow of 6 at end 0 give
                            ' 6·x_in - 6·x_out = 0.
                            .value = Sign * p.SegRes.TestFlow(0)
                        End With
                        NZ = NZ + 1
                    End If
                End If

            Next idx

            b(ne) = 0

            ne = ne + 1
        End If
        Exit Sub
skip:
        Resume Next
    End Sub

    Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next
        Call SetMwEquationCoefficients(ne, NZ, a, b)
    End Sub
    ''' <summary>
    ''' Adds one ±1 row on the pipes' SeqNode variables, like SetEquationCoefficients but numbered
    ''' ne, only while some calculable pipe still has an unset molar flow; when all are known, or
    ''' none is calculable, no row is added and ne stays. The local ConCount hides the property
    ''' here.
    ''' </summary>
    Public Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetPartialEquationCoefficients
        On Error GoTo skip
        Dim c As Double
        Dim idx As Integer
        Dim ConCount As Short
        Dim ConMCount As Short

        ConCount = 0
        ConMCount = 0
        For idx = 0 To 2
            If lclConnections(idx).Con IsNot Nothing Then
                If lclConnections(idx).Con.CanCalc Then
                    ConCount = ConCount + 1
                    If lclConnections(idx).Con.SegRes.MolarFlow <> -32767 Then
                        ConMCount = ConMCount + 1
                    End If
                End If
            End If
        Next idx
        If ConCount = ConMCount Then Exit Sub
        For idx = 0 To 2
            If lclConnections(idx).Con IsNot Nothing Then
                If lclConnections(idx).Con.CanCalc Then
                    If lclConnections(idx).Idx = 0 Then
                        c = -1
                    Else
                        c = 1
                    End If
                    With a(NZ)
                        .equation = ne
                        .Variable = lclConnections(idx).Con.SeqNode
                        .value = c
                    End With
                    NZ = NZ + 1
                End If
            End If
        Next idx

        b(ne) = 0

        ne = ne + 1


        Exit Sub
skip:
        Resume Next
    End Sub
    Public Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        Call modIface.PropagatePressureFlag(Me)

    End Sub


End Class
