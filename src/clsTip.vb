' Models a flare tip: a unit with a single inlet connection that takes flow from one pipe and
' releases it at atmospheric pressure, or at the active scenario's pressure when one is set.
' Pressure works out the tip body pressure, either from a fixed loss coefficient or from
' pressure-drop curves indexed by molecular weight and mass flow. It then writes the inlet
' pressure, density and velocity back onto the connected end of the pipe. Balance and BalanceLoop
' flash the inlet enthalpy at that body pressure to get TempBody, so Pressure must run first.
' SetEquationCoefficients fixes this node's pressure variable to atmospheric in the network's
' linear system. The remaining members expose connection, sequencing and solver flags through
' IUnitOp.
Imports System.Math

Partial Public Class clsTip
    Implements IUnitOp

    Private Const Ver = 6
    'Primary Data
    Private lclKey As String
    Private lclVersion As Integer
    Private lclChokeMethod As Integer
    ''' <summary>
    ''' The single connection slot: Con holds the pipe that feeds the tip and Idx holds which end of
    ''' that pipe is joined here. The array has one element, so index 0 is the only valid index for
    ''' every indexed connection member.
    ''' </summary>
    Private lclConnections(0) As tObjConn
    ''' <summary>
    ''' When this equals cNOVALUE, Pressure sizes from the source pipe's internal diameter instead;
    ''' the value is only used on the fixed-K path.
    ''' </summary>
    Public Diameter As Double
    Private lclIgnored As Short
    Private lclItemName As String
    ''' <summary>
    ''' Loss coefficient passed, together with Kbasis, to InletPressureFixedK when the curve method
    ''' is not selected; the constructor sets it to 1.
    ''' </summary>
    Public k1 As Double
    Private lclLocation As String
    ''' <summary>
    ''' Pressure uses the curves when this is 1; any other value selects the fixed-K calculation.
    ''' </summary>
    Private lclUseCurve As Short
    Public Kbasis As Short
    Public TwoPhase As Short
    Public Incomp As Short
    Public IncompTran As Double
    Public Isothermal As Short
    ''' <summary>
    ''' A 1-based Collection of clsDpCurve. Pressure assumes the curves are in ascending MolWt order
    ''' and each curve's Points are in ascending MassFlow order, as SortCurvesOnMolWt and
    ''' SortCurveOnFlow leave them. It also needs at least one curve.
    ''' </summary>
    Public DpCurves As Collection
    ''' <summary>
    ''' Reference temperature of the curves in degrees C (273.16 is added to get kelvin). When it is
    ''' set and differs from the inlet temperature, Pressure rescales the curve drop for density.
    ''' </summary>
    Public DpRefTemp As Double
    ''' <summary>
    ''' When this is 1, a curve is extended past its flow range by the square law; otherwise the
    ''' drop at the nearest end point is held.
    ''' </summary>
    Public ExtrapolateFlow As Short
    ''' <summary>
    ''' When this is 1 and the gas molecular weight lies outside the curves' range, the end curve's
    ''' drop is scaled by the ratio of molecular weights; otherwise the end curve is used unchanged.
    ''' </summary>
    Public ExtrapolateMolWt As Short
    ''' <summary>
    ''' When this is 1, the density correction in Pressure uses the iterated tip pressure LooseP;
    ''' otherwise it uses the first-pass pressure ControlledPressure.
    ''' </summary>
    Public ExtrapolatePressureCorrect As Short

    ''' <summary>
    ''' Body results. Pressure writes PresBody, and on the fixed-K path also VelBody, SonicBody and
    ''' DenBody. Balance and BalanceLoop write TempBody, and they read VelBody when Solver.PropIter
    ''' is not 1.
    ''' </summary>
    Public DenBody As Double
    Public PresBody As Double
    Public VelBody As Double
    Public SonicBody As Double
    Public TempBody As Double
    ''' <summary>
    ''' TestBalanceConvergant sets this the first time the inlet test flow is known, so that method
    ''' reports True only once.
    ''' </summary>
    Public DoneIter As Boolean
    Public BalEnd As Integer
    Public Seq As Integer
    Public SeqNode As Integer
    Public CanCalc As Boolean
    Public CanSize As Boolean
    Public Analysed As Boolean
    Public TestDone As Boolean
    Public AnalysisDir As Short
    Public HasPressure As Boolean
    Public SeqList As Short

    ''' <summary>
    ''' Makes BalanceLoop run only once; other units read it through BalanceLoopDone.
    ''' </summary>
    Private BlDone As Boolean
    Private lclSPLDone As Boolean

    'Objects
    Public Tip As ITip

    ''' <summary>
    ''' Sets defaults. The connection starts empty with Idx -32767, which is the value ConFirstFree
    ''' treats as a free slot. Fixed-K mode is the default, with k1 1 and an unset diameter and
    ''' reference temperature.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next

        lclVersion = 6
        ' Tip and its TipRef refer to each other; Dispose breaks this link.
        Tip = New ITip
        Tip.TipRef = Me

        With lclConnections(0)
            .Con = Nothing
            .Idx = -32767
        End With


        ' Assigning through the itemName property also resets lclKey to the upper-cased name.
        itemName = ""
        lclLocation = Nothing

        lclChokeMethod = -1
        Diameter = -32767
        lclIgnored = 0
        k1 = 1
        Kbasis = 0
        TwoPhase = 1
        Incomp = 1
        IncompTran = 10
        Isothermal = 0
        DpRefTemp = -32767

        ' Default curve set: one curve at MolWt 16 holding a single point at zero flow and zero
        ' drop. Until real points are entered, the curve method therefore gives a zero drop,
        ' because PresDropFromCurve keeps the stored drop when that point's flow is 0.
        DpCurves = New Collection
        Dim Curve As New clsDpCurve
        Curve.MolWt = 16
        Dim P As New clsDpCurvePoint
        P.MassFlow = 0
        P.PresDrop = 0
        Curve.Points.Add(P)
        DpCurves.Add(Curve)

        ExtrapolateFlow = 0
        ExtrapolateMolWt = 0
        ExtrapolatePressureCorrect = 1

    End Sub

    Public Sub New()
        MyBase.New()

        ' Moves the default setup into the constructor.
        Call Class_Initialize_Renamed()

    End Sub

    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        Dispose()
    End Sub

    ''' <summary>
    ''' Releases the pipe reference, then clears Tip.TipRef before dropping Tip so the helper no
    ''' longer refers back to this tip, and finally releases the curve collection.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next

        Dim I As Short
        For I = 0 To 0
            If Not lclConnections(I).Con Is Nothing Then
                lclConnections(I).Con = Nothing
            End If
        Next I
        If Not Tip Is Nothing Then
            Tip.TipRef = Nothing
            Tip = Nothing
        End If

        If Not Nodes Is Nothing Then
            If Not Nodes.Tips Is Nothing Then
            End If
        End If

        DpCurves = Nothing


    End Sub

    ''' <summary>
    ''' Gives the pressure drop for a mass flow on one curve. Points must be in ascending MassFlow
    ''' order, because the range test compares only against the first and last points. Inside the
    ''' range the drop is interpolated linearly between the bracketing pair. Outside it, the drop
    ''' either follows the square law from the nearest end point or stays at that end's value,
    ''' depending on ExtrapolateFlow.
    ''' </summary>
    Private Function PresDropFromCurve(ByVal MassFlow As Double, ByRef Curve As clsDpCurve) As Double
        On Error Resume Next
        Dim PresDrop As Double
        Dim I, Lo, Hi, Nxt As Short
        Dim M, C As Double
        Dim nP As Short

        'Set up short-hand variables
        With Curve
            nP = .Points.Count

            With .Points
                'Special case only one point
                If .Count = 1 Then
                    ' A lone point with flow 1000 and drop 0.1 gives 0.1 × (2000/1000)^2 = 0.4 at
                    ' flow 2000. A lone point at zero flow, or with ExtrapolateFlow not 1, returns
                    ' its drop for any flow.
                    If (.Item(1).MassFlow <> 0) And (ExtrapolateFlow = 1) Then
                        'Use square law approx with user-set flow rate and pres drop
                        PresDrop = .Item(1).PresDrop * (MassFlow / .Item(1).MassFlow) ^ 2
                    Else
                        PresDrop = .Item(1).PresDrop
                    End If
                Else

                    ' A flow equal to either end point counts as inside the range and is
                    ' interpolated.
                    If (MassFlow >= .Item(1).MassFlow) And (MassFlow <= .Item(nP).MassFlow) Then

                        'Find where it lies
                        Lo = -1
                        Hi = -1
                        ' Takes the first adjacent pair that contains the flow, so a flow sitting
                        ' exactly on an interior point uses the pair below it.
                        For I = 1 To nP - 1
                            Nxt = I + 1
                            If (MassFlow >= .Item(I).MassFlow) And (MassFlow <= .Item(Nxt).MassFlow) Then
                                Lo = I
                                Hi = Nxt
                                Exit For
                            End If
                        Next I

                        'Solve it
                        If Lo <> -1 Then
                            ' Straight line through the bracketing pair. For example, points (0,
                            ' 0) and (1000, 0.1) give M = 0.0001 and C = 0, so a flow of 500 gives
                            ' 0.05.
                            M = (.Item(Hi).PresDrop - .Item(Lo).PresDrop) / (.Item(Hi).MassFlow - .Item(Lo).MassFlow)
                            C = .Item(Hi).PresDrop - (M * .Item(Hi).MassFlow)
                            PresDrop = (M * MassFlow) + C
                        Else
                            ' Falls back to a zero drop and reports a failure when no bracketing
                            ' pair is found.
                            PresDrop = 0
                            Call MessageUpdate(2, "Solver", "Pressure Drop Failure For " & ViewName)
                        End If

                    Else
                        'Need to extrapolate
                        If ExtrapolateFlow = 1 Then

                            ' The square law from the end point. For example, with a first point
                            ' of (500, 0.02), a flow of 250 gives 0.02 × 0.25 = 0.005.
                            If MassFlow < .Item(1).MassFlow Then

                                'Below curve
                                PresDrop = .Item(1).PresDrop * ((MassFlow / .Item(1).MassFlow) ^ 2)

                            Else
                                'Above curve
                                PresDrop = .Item(nP).PresDrop * ((MassFlow / .Item(nP).MassFlow) ^ 2)

                            End If
                        Else
                            'Just use the point at the closest bound
                            If MassFlow < .Item(1).MassFlow Then

                                'Below curve
                                PresDrop = Curve.Points.Item(1).PresDrop

                            Else
                                'Above curve
                                PresDrop = Curve.Points.Item(Curve.Points.Count).PresDrop

                            End If
                        End If
                    End If
                End If
            End With
        End With

        PresDropFromCurve = PresDrop
    End Function

    ''' <summary>
    ''' Sets each listed setting to -32768, and Location to "*", a value different from the -32767
    ''' the constructor uses. DpCurves, UseCurve, DpRefTemp and Ignored keep their current values.
    ''' </summary>
    Public Sub SetNoTouch()
        lclChokeMethod = -32768
        Diameter = -32768
        k1 = -32768
        Kbasis = -32768
        lclLocation = "*"
        TwoPhase = -32768
        Incomp = -32768
        IncompTran = -32768
        Isothermal = -32768
        ExtrapolateFlow = -32768
        ExtrapolateMolWt = -32768
        ExtrapolatePressureCorrect = -32768
    End Sub

    ''' <summary>
    ''' True unless a pipe is connected and its end's pressure property still reads -32767. With no
    ''' pipe connected, the result stays True.
    ''' </summary>
    Public Function AllPresKnown() As Boolean
        On Error Resume Next
        Dim Pipe As clsPipe

        AllPresKnown = True
        Pipe = lclConnections(0).Con
        If Not Pipe Is Nothing Then
            If Pipe.SegRes.PresProp(lclConnections(0).Idx) = -32767 Then AllPresKnown = False
        End If
    End Function

    ''' <summary>
    ''' The tip reports 0 for this test in every case.
    ''' </summary>
    Public Function TestBalanceLoop() As Short
        TestBalanceLoop = 0
    End Function

    ''' <summary>
    ''' Finds the body temperature by flashing the inlet enthalpy at PresBody. It then finds the
    ''' temperature at atmospheric pressure and stores it on the pipe as TipTemp. It returns 1 only
    ''' when looping with separators and the flow direction and composition at the connected end
    ''' qualify. Any failing statement ends the balance with a result of 0.
    ''' </summary>
    Public Function Balance(ByRef LoopSys As Boolean) As Short
        On Error GoTo Err_Renamed

        Dim Pipe As clsPipe
        Dim ConnectedEnd As Short
        Dim SegRes As clsSegRes
        Dim Temp As Double

        Pipe = lclConnections(0).Con
        ConnectedEnd = lclConnections(0).Idx
        SegRes = Pipe.SegRes

        Balance = 0

        ' Without a known inlet molecular weight there is nothing to flash, so the balance stops
        ' with 0.
        If SegRes.Phase(ConnectedEnd, 0).Composition.MolWt = -32767 Then Exit Function

        Dim sglBalTemp As Double
        Dim sglExisting As Double
        Dim sglKeBody As Double
        Dim sglKeAmbient As Double

        'Status bar update
        Call StatusUpdate(0, "B : " & ViewName)

        Dim AtmosphericPressure As Double
        ' The active scenario's pressure, when it is set, replaces the solver's atmospheric
        ' pressure; Pressure and SetEquationCoefficients make the same choice.
        AtmosphericPressure = Solver.AtmosphericPressure
        With Scenarios.Active
            If .Pressure <> cNOVALUE Then AtmosphericPressure = .Pressure
        End With

        Dim Velocity As Double
        ' On the first property iteration the pipe-end velocity is used, because VelBody is only
        ' known after Pressure has run.
        If Solver.PropIter = 1 Then
            Velocity = SegRes.Velocity(ConnectedEnd)
        Else
            Velocity = VelBody
        End If

        Dim Phases(4) As clsPhase
        Call InitPhases(Phases)

        Phases(0).Copy(SegRes.Phase(ConnectedEnd, 0))

        With SegRes

            If Solver.UseKineticEnergy = 1 Then
                ' Kinetic energy per kmol is 0.5·v²·MolWt/1000. For example, 100 m/s at MolWt 20
                ' gives 0.5 × 10000 × 20 / 1000 = 100 on the enthalpy scale.
                sglExisting = 0.5 * .Velocity(ConnectedEnd) ^ 2 * .MolWt / 1000
            Else
                sglExisting = 0
            End If

            sglBalTemp = .Phase(ConnectedEnd, 0).Enthalpy + sglExisting
        End With

        If Solver.UseKineticEnergy = 1 Then
            sglKeBody = 0.5 * Velocity ^ 2 * SegRes.MolWt / 1000
        Else
            sglKeBody = 0
        End If
        ' Total energy is conserved. The kinetic energy at the body velocity is taken out of the
        ' inlet enthalpy plus the inlet kinetic energy, so a faster body flow leaves less enthalpy
        ' and gives a lower temperature.
        Phases(0).Enthalpy = sglBalTemp - sglKeBody

        ' The pressure-enthalpy flash returns the temperature in Temp; Phases(1) to (4) receive
        ' the split phases.
        Call PHFlash(ViewName, modIface.VleMethod(Pipe), Solver.Enthalpy, _
                                          PresBody, Temp, Phases(0), Phases(1), Phases(2), Phases(3), Phases(4), cNOVALUE)
        TempBody = Temp


        'solve for ambient pressure
        sglKeAmbient = 0
        ' At atmospheric discharge the velocity is taken as zero, so the whole inlet energy
        ' remains as enthalpy.
        Phases(0).Enthalpy = sglBalTemp - sglKeAmbient
        Call PHFlash(ViewName, modIface.VleMethod(Pipe), Solver.Enthalpy, AtmosphericPressure, Temp, _
                                            Phases(0), Phases(1), Phases(2), Phases(3), Phases(4), cNOVALUE)
        Pipe.SegRes.TipTemp = Temp


        'Loop with separators
        If Solver.LoopWithSeparators = True Then
            ' The flow must run toward the tip. On pipe end 1 this means molar flow of zero or
            ' more; on the other end it means negative flow that is not -32767. The first
            ' composition entry must also be known.
            If Me.ConIndex(0) = 1 Then
                If ConObject(0).SegRes.MolarFlow >= 0 And ConObject(0).SegRes.Phase(Me.ConIndex(0), 0).Composition(1) <> -32767 Then
                    Balance = 1
                End If
            Else
                If ConObject(0).SegRes.MolarFlow < 0 And ConObject(0).SegRes.MolarFlow <> -32767 And ConObject(0).SegRes.Phase(Me.ConIndex(0), 0).Composition(1) <> -32767 Then
                    Balance = 1
                End If
            End If
        End If


        ' Clears the status text set at the start; an error jumps past this line to the handler.
        Call StatusUpdate(0, "")


        Exit Function

' Any failing statement ends the balance with Balance 0.
Err_Renamed:
        Balance = 0
    End Function

    Public Property ChokeMethod() As Integer
        Get
            ChokeMethod = lclChokeMethod
        End Get
        Set(ByVal Value As Integer)
            lclChokeMethod = Value
        End Set
    End Property

    Public ReadOnly Property ConCount() As Integer
        Get
            On Error Resume Next
            ' The tip always has exactly one connection.
            ConCount = 1
        End Get
    End Property

    ''' <summary>
    ''' Only slot 0 exists, so the slot is free exactly when its Idx is still cNOVALUE.
    ''' </summary>
    Public ReadOnly Property ConFirstFree() As Short
        Get
            'Returns the first unused connection or -32767 if a connection cannot be found
            On Error Resume Next
            ConFirstFree = cNOVALUE
            If lclConnections(0).Idx = cNOVALUE Then ConFirstFree = 0
        End Get
    End Property

    Public ReadOnly Property ConFull() As Boolean
        Get
            On Error Resume Next
            ConFull = modIface.ConFull(ConCount, lclConnections)
        End Get
    End Property

    ''' <summary>
    ''' As the default property, tip(0) reads the connected pipe end. An index outside 0 is
    ''' swallowed by On Error Resume Next and returns 0.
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
            If Index <> 0 Then Exit Property
            ' Only index 0 has a name; any other index returns Nothing.
            ConName = "Inlet"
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

    Public ReadOnly Property ConUsed(ByVal Index As Integer) As Boolean
        Get
            On Error Resume Next
            ConUsed = modIface.ConUsed(Index, lclConnections)
        End Get
    End Property

    Private Function clsUnitOp_Ignored() As Short Implements IUnitOp.Ignored
        Return Ignored
    End Function
    Public Property Ignored() As Short
        Get
            On Error Resume Next
            Ignored = lclIgnored
        End Get
        Set(ByVal Value As Short)
            On Error Resume Next
            lclIgnored = Value
        End Set
    End Property

    Public ReadOnly Property ItemDescription() As String
        Get
            On Error Resume Next
            ItemDescription = "Flare Tip"
        End Get
    End Property

    ''' <summary>
    ''' The setter keeps lclKey as the upper-cased name, and Key returns that value for lookups.
    ''' </summary>
    Public Property itemName() As String
        Get
            On Error Resume Next
            itemName = lclItemName
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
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

    Public Property UseCurve() As Short
        Get
            On Error Resume Next
            UseCurve = lclUseCurve
        End Get
        Set(ByVal Value As Short)
            On Error Resume Next
            lclUseCurve = Value
        End Set
    End Property

    Public ReadOnly Property ViewName() As String
        Get
            On Error Resume Next
            ' The display name is lclItemName passed through TrimKey; messages and status text use
            ' this name.
            ViewName = TrimKey(lclItemName)
        End Get
    End Property

    ''' <summary>
    ''' The private members from here on implement IUnitOp by forwarding to the public fields and
    ''' properties, so values read through the interface and values read directly are the same.
    ''' </summary>
    Private Property Analysed1() As Boolean Implements ZenviDex.IUnitOp.Analysed
        Get
            Analysed1 = Analysed
        End Get
        Set(ByVal value As Boolean)
            Analysed = value
        End Set
    End Property

    Private ReadOnly Property ConCount1() As Integer Implements ZenviDex.IUnitOp.ConCount
        Get
            ConCount1 = ConCount()
        End Get
    End Property

    Private Property ConIndex1(ByVal Index As Integer) As Integer Implements ZenviDex.IUnitOp.ConIndex
        Get
            ConIndex1 = ConIndex(Index)
        End Get
        Set(ByVal value As Integer)
            ' Writes the slot directly, without going through ConIndex.
            lclConnections(Index).Idx = value
        End Set
    End Property

    Private ReadOnly Property ConFirstFree1() As Short Implements ZenviDex.IUnitOp.ConFirstFree
        Get
            ConFirstFree1 = ConFirstFree()
        End Get
    End Property

    Private ReadOnly Property ConFull1() As Boolean Implements ZenviDex.IUnitOp.ConFull
        Get
            ConFull1 = ConFull()
        End Get
    End Property

    Private Property ConObject1(ByVal Index As Integer) As ZenviDex.IUnitOp Implements ZenviDex.IUnitOp.ConObject
        Get
            ConObject1 = ConObject(Index)
        End Get
        Set(ByVal value As ZenviDex.IUnitOp)
            lclConnections(Index).Con = value
        End Set
    End Property

    Private ReadOnly Property ItemDescription1() As String Implements ZenviDex.IUnitOp.ItemDescription
        Get
            ItemDescription1 = ItemDescription()
        End Get
    End Property

    Private Property itemName1() As String Implements ZenviDex.IUnitOp.itemName
        Get
            itemName1 = itemName()
        End Get
        Set(ByVal value As String)
            ' Repeats the itemName setter so that the name and key stay in step when set through
            ' the interface.
            lclItemName = value
            lclKey = UCase(value)
        End Set
    End Property

    Private Property Location1() As String Implements ZenviDex.IUnitOp.Location
        Get
            Location1 = Location()
        End Get
        Set(ByVal value As String)
            lclLocation = value
        End Set
    End Property

    Private ReadOnly Property ViewName1() As String Implements ZenviDex.IUnitOp.ViewName
        Get
            ViewName1 = ViewName()
        End Get
    End Property

    Private Property TestDone1() As Boolean Implements ZenviDex.IUnitOp.TestDone
        Get
            TestDone1 = TestDone
        End Get
        Set(ByVal value As Boolean)
            TestDone = value
        End Set
    End Property

    Private Property CanCalc1() As Boolean Implements ZenviDex.IUnitOp.CanCalc
        Get
            CanCalc1 = CanCalc
        End Get
        Set(ByVal value As Boolean)
            CanCalc = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns False and the setter discards its value; every member here with empty
    ''' accessors behaves the same way, returning its type's default.
    ''' </summary>
    Public Property IsTear() As Boolean Implements ZenviDex.IUnitOp.IsTear
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private Property DoneIter1() As Boolean Implements ZenviDex.IUnitOp.DoneIter
        Get
            DoneIter1 = DoneIter
        End Get
        Set(ByVal value As Boolean)
            DoneIter = value
        End Set
    End Property

    Public Property TearIndex() As Integer Implements ZenviDex.IUnitOp.TearIndex
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Private Property BalEnd1() As Integer Implements ZenviDex.IUnitOp.BalEnd
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Public Property InEnd() As Integer Implements ZenviDex.IUnitOp.InEnd
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Public Property TearEnd() As Integer Implements ZenviDex.IUnitOp.TearEnd
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Public Property Error_Renamed() As Double Implements ZenviDex.IUnitOp.Error_Renamed
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property TearFactor() As Double Implements ZenviDex.IUnitOp.TearFactor
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Private Property PresBody1() As Double Implements ZenviDex.IUnitOp.PresBody
        Get
            PresBody1 = PresBody
        End Get
        Set(ByVal value As Double)
            PresBody = value
        End Set
    End Property

    Private Property DenBody1() As Double Implements ZenviDex.IUnitOp.DenBody
        Get
            DenBody1 = DenBody
        End Get
        Set(ByVal value As Double)
            DenBody = value
        End Set
    End Property

    Private Property VelBody1() As Double Implements ZenviDex.IUnitOp.VelBody
        Get
            VelBody1 = VelBody
        End Get
        Set(ByVal value As Double)
            VelBody = value
        End Set
    End Property

    Private Property SonicBody1() As Double Implements ZenviDex.IUnitOp.SonicBody
        Get
            SonicBody1 = SonicBody
        End Get
        Set(ByVal value As Double)
            SonicBody = value
        End Set
    End Property

    Private Property AnalysisDir1() As Short Implements ZenviDex.IUnitOp.AnalysisDir
        Get
            AnalysisDir1 = AnalysisDir
        End Get
        Set(ByVal value As Short)
            AnalysisDir = value
        End Set
    End Property

    Public Property CannotTear() As Short Implements ZenviDex.IUnitOp.CannotTear
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    ''' <summary>
    ''' The upper-cased name set through itemName.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Key = lclKey
        End Get
    End Property

    Private ReadOnly Property Key1() As String Implements ZenviDex.IUnitOp.Key
        Get
            On Error Resume Next
            Key1 = lclKey
        End Get
    End Property

    Private Property HasPressure1() As Boolean Implements ZenviDex.IUnitOp.HasPressure
        Get
            On Error Resume Next
            HasPressure1 = HasPressure
        End Get
        Set(ByVal value As Boolean)
            On Error Resume Next
            HasPressure = value
        End Set
    End Property


    Private Property Seq1() As Integer Implements ZenviDex.IUnitOp.Seq
        Get
            On Error Resume Next
            Seq1 = Seq
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            Seq = value
        End Set
    End Property

    Public Property TempConName(ByVal Index As Integer) As String
        Get
            ' Spare per-connection name text held alongside Con and Idx.
            TempConName = lclConnections(Index).TempName
        End Get
        Set(ByVal value As String)
            lclConnections(Index).TempName = value
        End Set
    End Property


    Private Property TempConName1(ByVal Index As Integer) As String Implements ZenviDex.IUnitOp.TempConName
        Get
            TempConName1 = lclConnections(Index).TempName
        End Get
        Set(ByVal value As String)
            lclConnections(Index).TempName = value
        End Set
    End Property


    Public Property SegRes() As clsSegRes Implements ZenviDex.IUnitOp.SegRes
        Get

        End Get
        Set(ByVal value As clsSegRes)

        End Set
    End Property

    Private Property SeqNode1() As Integer Implements ZenviDex.IUnitOp.SeqNode
        Get
            On Error Resume Next
            SeqNode1 = SeqNode
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            SeqNode = value
        End Set
    End Property

    Public Property VleMethod() As Integer Implements ZenviDex.IUnitOp.VleMethod
        Get
            ' Always -1; Pressure and Balance take the VLE method from the connected pipe through
            ' modIface.VleMethod instead.
            VleMethod = -1
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Public Property FlowPath() As Dictionary(Of String, IUnitOp) Implements ZenviDex.IUnitOp.FlowPath
        Get

        End Get
        Set(ByVal value As Dictionary(Of String, IUnitOp))

        End Set
    End Property

    Public Property SourceData() As clsSourceData Implements ZenviDex.IUnitOp.SourceData
        Get

        End Get
        Set(ByVal value As clsSourceData)

        End Set
    End Property

    Public Property UseClass() As Short Implements ZenviDex.IUnitOp.UseClass
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    Public Property Elevation() As Double Implements ZenviDex.IUnitOp.Elevation
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property Internal() As Double Implements ZenviDex.IUnitOp.Internal
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property Thickness() As Double Implements ZenviDex.IUnitOp.Thickness
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property Kmultiply() As Double Implements ZenviDex.IUnitOp.Kmultiply
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property Koffset() As Double Implements ZenviDex.IUnitOp.Koffset
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property Length() As Double Implements ZenviDex.IUnitOp.Length
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property Roughness() As Double Implements ZenviDex.IUnitOp.Roughness
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property Material() As Short Implements ZenviDex.IUnitOp.Material
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    Public Property Nominal() As String Implements ZenviDex.IUnitOp.Nominal
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property Schedule() As String Implements ZenviDex.IUnitOp.Schedule
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Private Property Diameter1() As Double Implements ZenviDex.IUnitOp.Diameter
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property ValveArea() As Double Implements ZenviDex.IUnitOp.ValveArea
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property ValveCount() As Short Implements ZenviDex.IUnitOp.ValveCount
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    Public Property Orifice() As String Implements ZenviDex.IUnitOp.Orifice
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property MechPres() As Double Implements ZenviDex.IUnitOp.MechPres
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property MAWP() As Double Implements ZenviDex.IUnitOp.MAWP
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property ValveType() As Short Implements ZenviDex.IUnitOp.ValveType
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    Private Property SeqList1() As Short Implements IUnitOp.SeqList
        Get
            SeqList1 = SeqList
        End Get
        Set(ByVal value As Short)
            SeqList = value
        End Set
    End Property

    Public Property SPLDone() As Boolean Implements IUnitOp.SPLDone
        Get
            SPLDone = lclSPLDone
        End Get
        Set(ByVal value As Boolean)
            lclSPLDone = value
        End Set
    End Property

    Public Property BalanceLoopDone() As Short Implements IUnitOp.BalanceLoopDone
        Get
            ' CShort(True) is -1 and CBool of any non-zero value is True, so reading returns 0 or
            ' -1.
            BalanceLoopDone = CShort(BlDone)
        End Get
        Set(ByVal value As Short)
            BlDone = CBool(value)
        End Set
    End Property

    Private Property CanSize1() As Boolean Implements IUnitOp.CanSize
        Get
            CanSize1 = CanSize
        End Get
        Set(ByVal value As Boolean)
            CanSize = value
        End Set
    End Property

    Public Sub ConClear(ByRef ObjectName As String)
        On Error Resume Next
        ' Delegates to modIface with a connection count of 1.
        Call modIface.ConClear(ObjectName, ConCount, lclConnections)
    End Sub

    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    Public Sub ConKill(ByRef Name As String)
        On Error Resume Next
        Call modIface.ConKill(Name, ConCount, lclConnections)
    End Sub

    Public Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)
        On Error Resume Next
        ' Both branches store obj into slot 0, so passing Nothing clears the connection.
        If obj Is Nothing Then
            lclConnections(idx).Con = Nothing
        Else
            lclConnections(idx).Con = obj
        End If
    End Sub

    ''' <summary>
    ''' Copies the settings of another tip. The connection object is shared by reference, while the
    ''' curves and points are rebuilt as new objects, so editing the copy's curves leaves the source
    ''' unchanged. Solver result fields such as PresBody, TempBody and the Done flags keep this
    ''' tip's values.
    ''' </summary>
    Public Sub Copy(ByRef From As clsTip)
        On Error Resume Next
        Dim I, J As Short

        With From
            lclChokeMethod = .ChokeMethod
            lclConnections(0).Con = .ConObject(0)
            lclConnections(0).Idx = .ConIndex(0)
            Diameter = .Diameter
            itemName = .itemName
            lclIgnored = .Ignored
            k1 = .k1
            Kbasis = .Kbasis
            Isothermal = .Isothermal
            lclLocation = .Location
            lclUseCurve = .UseCurve
            TwoPhase = .TwoPhase
            Incomp = .Incomp
            IncompTran = .IncompTran
            Isothermal = .Isothermal
            DpRefTemp = .DpRefTemp

            ' Replaces the whole curve collection, discarding this tip's earlier curves.
            DpCurves = New Collection
            For I = 1 To .DpCurves.Count
                Dim Curve As New clsDpCurve
                Curve.MolWt = .DpCurves.Item(I).MolWt
                For J = 1 To .DpCurves.Item(I).Points.Count
                    Dim P As New clsDpCurvePoint
                    P.MassFlow = .DpCurves.Item(I).Points.Item(J).MassFlow
                    P.PresDrop = .DpCurves.Item(I).Points.Item(J).PresDrop
                    Curve.Points.Add(P)
                Next J
                DpCurves.Add(Curve)
            Next I

            ExtrapolateFlow = .ExtrapolateFlow
            ExtrapolateMolWt = .ExtrapolateMolWt
            ExtrapolatePressureCorrect = .ExtrapolatePressureCorrect
        End With
    End Sub

    Public Sub Destroy()
        On Error Resume Next
        ' Delegates teardown to DestroyObject.
        Call DestroyObject(Me)
    End Sub

    Public Function ItemType() As Integer
        On Error Resume Next
        ItemType = ObjectTypeConstants.objTip
    End Function

    ''' <summary>
    ''' Sets PresBody and then the inlet-end pressure of the source pipe. With curves, it finds the
    ''' drop for the gas molecular weight and mass flow, corrects it for density when needed, and
    ''' iterates the tip pressure to a tolerance. Otherwise it calls InletPressureFixedK with k1. In
    ''' both cases InletPressureChokeOnly then carries PresBody back to the pipe end, with the choke
    ''' check. The result is set True early and nothing later sets it False.
    ''' </summary>
    Public Function Pressure() As Boolean

        Dim SourcePipe As clsPipe
        Dim ConnectedEnd As Integer
        Dim SegRes As clsSegRes
        Dim LoopingPipe As Boolean
        Dim sglDia As Double
        Dim sglArea As Double
        Dim sglMassFlow As Double
        Dim sglVelocity As Double
        Dim sglSonic As Double
        Dim sglDensity As Double
        Dim PresDrop As Double
        Dim x(4) As clsPhase

        On Error Resume Next

        Call StatusUpdate(0, "P : " & ViewName)
        ' Clears this tip's choke flag before the calculation, so the fixed-K and choke-only calls
        ' begin from a non-choked state.
        Call Solver.GetChokeStatusTracker.SetChoke(ViewName, False)

        Call InitPhases(x)


        SourcePipe = lclConnections(0).Con
        ConnectedEnd = lclConnections(0).Idx
        SegRes = SourcePipe.SegRes

        ' The flow area comes from the source pipe's internal diameter, even when a tip Diameter
        ' is set; velocities and densities below all use this area.
        sglArea = Area(SourcePipe.Internal)

        ' Rated flow is used only when the solver asks for it and the tip is fed from a tail pipe.
        ' sglMassFlow drives density and velocity, and the curve lookup reads the magnitude of
        ' sglMassFlow, so reverse flow gives the same curve drop.
        If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, SourcePipe) = True Then
            'Use rated flow (i.e for pressure drop calcs)
            sglMassFlow = SegRes.RatedFlow
        Else
            'Use normal flow (i.e for efficiency calcs)
            sglMassFlow = SegRes.MassFlow
        End If

        Dim AtmosphericPressure As Double
        Dim ControlledPressure As Double
        AtmosphericPressure = Solver.AtmosphericPressure
        With Scenarios.Active
            If .Pressure <> cNOVALUE Then AtmosphericPressure = .Pressure
        End With

        'Set up Pressure
        Pressure = True

        If Diameter = cNOVALUE Then 'Default to source
            sglDia = SourcePipe.Internal
        Else
            sglDia = Diameter
        End If

        LoopingPipe = False

        If lclUseCurve = 1 Then

            Dim Mw As Double
            Dim nC As Short
            Dim MFlow As Double
            Dim Pd1, Pd2 As Double
            Dim Lo, Idx As Short
            Dim M, C As Double
            Dim Mw1, Mw2 As Double
            Dim MolWtInRange As Boolean
            Dim ExtApproachOK As Boolean
            Dim LooseP As Double
            Dim Rho As Double
            Dim Temp As Double
            Dim Vel As Double
            Dim K As Double
            Dim Curve As clsDpCurve


            'Get the molecular weight
            Mw = SegRes.MolWt

            'Get the mass flow
            MFlow = Abs(sglMassFlow)


            nC = DpCurves.Count

            'Determine if to extrapolate
            If (Mw >= DpCurves.Item(1).MolWt) And (Mw <= DpCurves.Item(nC).MolWt) Then
                MolWtInRange = True
            Else
                MolWtInRange = False
            End If

            ' The iteration starts with atmospheric pressure as the guess for the tip pressure.
            LooseP = AtmosphericPressure
            ExtApproachOK = False

            ' Runs up to 250 passes. The curve drop is the same on every pass; only the density
            ' correction through LooseP changes between passes.
            For Idx = 1 To 250

                If MolWtInRange Then

                    ' With one curve, "in range" means Mw equals that curve's MolWt. Any other Mw
                    ' takes the out-of-range branch, which also uses this same curve.
                    If nC = 1 Then
                        'Special case where only one point and therefore mol wt can't be checked
                        Curve = DpCurves(1)
                        PresDrop = PresDropFromCurve(MFlow, Curve)
                    Else

                        PresDrop = cNOVALUE

                        'Do it the normal way
                        For Lo = 1 To DpCurves.Count

                            ' Takes the first pair of adjacent curves that brackets Mw.
                            If (Mw >= DpCurves.Item(Lo).MolWt) And (Mw <= DpCurves.Item(Lo + 1).MolWt) Then

                                'Find Pd1 & Pd2
                                Curve = DpCurves(Lo)
                                Pd1 = PresDropFromCurve(MFlow, Curve)
                                Curve = DpCurves(Lo + 1)
                                Pd2 = PresDropFromCurve(MFlow, Curve)

                                'Interpolate between Mw1 & Mw2
                                Mw1 = DpCurves.Item(Lo).MolWt
                                Mw2 = DpCurves.Item(Lo + 1).MolWt
                                ' Linear interpolation in molecular weight. For example, curves at
                                ' 16 and 28 giving 0.1 and 0.16 at this flow give M = 0.005, C =
                                ' 0.02, and 0.1 at Mw 16, or 0.13 at Mw 22.
                                M = (Pd2 - Pd1) / (Mw2 - Mw1)
                                C = Pd1 - M * Mw1
                                PresDrop = (M * Mw) + C
                                Exit For
                            End If
                        Next Lo

                        ' PresDrop still being cNOVALUE means no bracketing pair was found.
                        If PresDrop = cNOVALUE Then
                            PresDrop = 0
                            Call MessageUpdate(2, "Solver", "Pressure Drop Failure For " & ViewName)
                        End If
                    End If


                Else
                    'Not within Mw bounds
                    If ExtrapolateMolWt = 1 Then

                        ' The molecular-weight scaling also turns on the density correction below.
                        LoopingPipe = True

                        'Out of bounds but still extrapolating molwt
                        If Mw < DpCurves.Item(1).MolWt Then
                            'Less than the first point
                            Curve = DpCurves(1)
                            PresDrop = PresDropFromCurve(MFlow, Curve)
                            ' The drop scales inversely with molecular weight. For example, a drop
                            ' of 0.1 on the curve at MolWt 16 becomes 0.2 for Mw 8.
                            PresDrop = PresDrop * DpCurves.Item(1).MolWt / Mw
                        Else
                            Curve = DpCurves(DpCurves.Count)
                            PresDrop = PresDropFromCurve(MFlow, Curve)
                            PresDrop = PresDrop * DpCurves.Item(DpCurves.Count).MolWt / Mw
                        End If
                    Else
                        'All bounded (not extrapolating)
                        If Mw < DpCurves.Item(1).MolWt Then
                            'Use the bounding first curve
                            Curve = DpCurves(1)
                            PresDrop = PresDropFromCurve(MFlow, Curve)
                        Else
                            'Use the bounding last curve
                            Curve = DpCurves(DpCurves.Count)
                            PresDrop = PresDropFromCurve(MFlow, Curve)

                        End If
                    End If
                End If


                If Idx = 1 Then
                    ' Only the first pass sets the controlled pressure, from the uncorrected curve
                    ' drop, so ControlledPressure stays fixed across later passes.
                    ControlledPressure = AtmosphericPressure + PresDrop
                End If

                'Density, velocity and loss coefficient at the reference temperature
                Temp = DpRefTemp + 273.16
                ' Ideal-gas density with R = 0.08314 bar·m³/(kmol·K), so the pressure is in bar
                ' and the density in kg/m³. Velocity divides a per-hour mass flow by 3600.
                Rho = ControlledPressure * Mw / (0.08314 * Temp)
                Vel = Abs(sglMassFlow) / (Rho * sglArea) / 3600
                ' K is the curve drop in pascals (bar × 100000) over the dynamic pressure, plus 1.
                ' It is recovered at reference conditions so that it can be reapplied at actual
                ' conditions.
                K = (PresDrop * 100000 + 0.5 * Rho * Vel * Vel) / (0.5 * Rho * Vel * Vel)

                ' A set reference temperature that differs from the inlet end's temperature turns
                ' on the density correction.
                If DpRefTemp <> cNOVALUE And SegRes.Temp(ConnectedEnd) <> DpRefTemp Then
                    'Need to adjust for the new temperature
                    LoopingPipe = True
                End If

                If LoopingPipe Then

                    If DpRefTemp <> cNOVALUE Then
                        Temp = SegRes.Temp(ConnectedEnd) + 273.16
                    End If

                    If ExtrapolatePressureCorrect = 1 Then
                        Rho = LooseP * Mw / (0.08314 * Temp)
                    Else
                        Rho = ControlledPressure * Mw / (0.08314 * Temp)
                    End If
                    Vel = Abs(sglMassFlow) / (Rho * sglArea) / 3600
                    ' Because ρv² equals (flow/area)²/ρ, this works out to the curve drop ×
                    ' ρref/ρnew. For example, a reference of 20 °C against an actual 40 °C at the
                    ' same pressure gives drop × 313.16/293.16, about 1.068 times.
                    PresDrop = (K - 1) * 0.5 * Rho * Vel * Vel * 0.00001

                End If

                'Check convergance
                If Abs(AtmosphericPressure + PresDrop - LooseP) / LooseP < Solver.PresTolUnitOps * 0.01 Then
                    ExtApproachOK = True
                    Exit For
                Else
                    LooseP = 0.5 * (AtmosphericPressure + PresDrop + LooseP)
                End If

            Next Idx


            ' After 250 passes without convergence, the drop is reported and set to zero, so
            ' PresBody becomes atmospheric.
            If ExtApproachOK = False Then
                Call MessageUpdate(2, "Solver", "Pressure Drop Failure For " & ViewName)
                PresDrop = 0
            End If


            PresBody = AtmosphericPressure + PresDrop

        Else

            With Me
                ' The fixed-K path works from the tip diameter, k1 and Kbasis, with atmospheric
                ' pressure as the downstream boundary. It also returns the body velocity, sonic
                ' speed and density through the ByRef arguments.
                .PresBody = InletPressureFixedK(ViewName, ViewName, "PressureBoundary", sglDia, cNOVALUE, .k1, .Kbasis, sglMassFlow, _
                                    SegRes.Phase(ConnectedEnd, 0), TempBody, modIface.VleMethod(SourcePipe), AtmosphericPressure, _
                                    Solver.CheckChoke, .VelBody, .SonicBody, .DenBody, .Isothermal, .PresBody)
            End With

        End If

        'Get SegRes Pressure
        SegRes.Pres(ConnectedEnd) = InletPressureChokeOnly(ViewName, SourcePipe.ViewName, SourcePipe.Internal, sglMassFlow, SegRes.Phase(ConnectedEnd, 0), _
                                        SegRes.Temp(ConnectedEnd), modIface.VleMethod(SourcePipe), PresBody, Solver.CheckChoke, sglVelocity, sglSonic, sglDensity)

        ' The pipe end takes the density returned by the choke-only calculation. Velocity uses the
        ' actual mass flow, while VelocityUsed uses the flow chosen above, which can be the rated
        ' flow; both use the magnitude, so reverse flow gives positive velocities.
        With SegRes
            .Phase(ConnectedEnd, 0).density = sglDensity
            .Velocity(ConnectedEnd) = Abs(.MassFlow) / (sglArea * 3600 * sglDensity)
            .VelocityUsed(ConnectedEnd) = Abs(sglMassFlow) / (sglArea * 3600 * sglDensity)
            .SpeedOfSound(ConnectedEnd) = sglSonic
        End With
    End Function

    ''' <summary>
    ''' True only on the first call after the inlet end's test flow becomes known, which also sets
    ''' DoneIter. CanCalc is raised only when that test flow is not -32768.
    ''' </summary>
    Public Function TestBalanceConvergant() As Boolean
        On Error Resume Next
        Dim Pipe As clsPipe

        TestBalanceConvergant = False

        Pipe = lclConnections(0).Con
        If Not Pipe Is Nothing Then
            If (Pipe.SegRes.TestFlow(lclConnections(0).Idx) <> -32767) And DoneIter = False Then
                DoneIter = True
                If Pipe.SegRes.TestFlow(lclConnections(0).Idx) <> -32768 Then CanCalc = True
                TestBalanceConvergant = True
            End If
        End If
    End Function

    Public Sub TestPressure()
        On Error Resume Next

        ' Looks up the connected pipe by key in Pipes and marks its end's pressure property as 1.
        Pipes.OnKey(lclConnections(0).Con.Key).SegRes.PresProp(lclConnections(0).Idx) = 1
    End Sub

    ''' <summary>
    ''' The tip joins the analysis sequence only after its pipe has been analysed. It is then
    ''' appended to Solver.AllSeq and removed from Solver.posnodes under its item name. Once
    ''' Analysed is set, later calls return at once.
    ''' </summary>
    Public Sub AddToAnalysis(ByRef AllowTee As Boolean)
        On Error Resume Next
        Dim Pipe As clsPipe

        If Analysed = True Then Exit Sub
        Pipe = lclConnections(0).Con
        If Pipe.Analysed = True Then
            Analysed = True
            Call Solver.AllSeq.Add(Me)
            Call Solver.posnodes.Remove(itemName)
        End If
    End Sub

    Public Sub clsUnitOp_AddToAnalysis(ByRef AllowTee As Boolean) Implements IUnitOp.AddToAnalysis
        AddToAnalysis(AllowTee)
    End Sub

    Public Function clsUnitOp_AllPresKnown() As Boolean Implements IUnitOp.AllPresKnown
        clsUnitOp_AllPresKnown = AllPresKnown()
    End Function

    Public Sub clsUnitOp_ConClear(ByRef ObjectName As String) Implements IUnitOp.ConClear
        ConClear(ObjectName)
    End Sub

    Public Sub clsUnitOp_ConKill(ByRef Name As String) Implements IUnitOp.ConKill
        ConKill(Name)
    End Sub

    Public Sub clsUnitOp_ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer) Implements IUnitOp.ConSet
        ConSet(Index, Item, ItemIndex)
    End Sub

    Public Sub clsUnitOp_ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp) Implements IUnitOp.ConSetObject
        ConSetObject(idx, obj)
    End Sub

    Public Sub clsUnitOp_Destroy() Implements IUnitOp.Destroy
        Destroy()
    End Sub

    Private Function clsUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
        ' The tip never reports a known flow; it returns cNOVALUE in every case.
        clsUnitOp_FlowKnown = cNOVALUE
    End Function

    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        clsUnitOp_ItemType = ItemType()
    End Function

    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        clsUnitOp_Pressure = Pressure()
    End Function

    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus

    End Function

    Public Function clsUnitOp_TestBalanceConvergant() As Boolean Implements IUnitOp.TestBalanceConvergant
        clsUnitOp_TestBalanceConvergant = TestBalanceConvergant()
    End Function

    Public Function clsUnitOp_TestBalanceLoop() As Short Implements IUnitOp.TestBalanceLoop
        clsUnitOp_TestBalanceLoop = TestBalanceLoop()
    End Function

    Public Sub clsUnitOp_TestPressure() Implements IUnitOp.TestPressure
        TestPressure()
    End Sub

    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        clsUnitOp_Balance = Balance(LoopFlag)
    End Function

    ''' <summary>
    ''' True when the connected pipe has a known mass flow; otherwise False.
    ''' </summary>
    Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL
        Dim SegRes As clsSegRes
        SegRes = ConObject(0).SegRes

        If SegRes.MassFlow = cNOVALUE Then Return False

        Return True
    End Function


    ''' <summary>
    ''' Insertion sort by ascending MassFlow that moves the values between existing point objects
    ''' rather than reordering the objects. When the inner loop runs out, J ends at 0, so the value
    ''' goes into item 1. For example, flows [5, 2, 8] become [2, 5, 8].
    ''' </summary>
    Public Sub SortCurveOnFlow(ByRef Points As Collection)
        On Error Resume Next
        Dim MassFlow As Double
        Dim PresDrop As Double
        Dim I, J As Short

        For I = 2 To Points.Count
            MassFlow = Points.Item(I).MassFlow
            PresDrop = Points.Item(I).PresDrop
            'Find the correct position for this one
            For J = I - 1 To 1 Step -1
                If Points.Item(J).MassFlow <= MassFlow Then Exit For
                Points.Item(J + 1).MassFlow = Points.Item(J).MassFlow
                Points.Item(J + 1).PresDrop = Points.Item(J).PresDrop
            Next J
            'Insert here
            Points.Item(J + 1).MassFlow = MassFlow
            Points.Item(J + 1).PresDrop = PresDrop
        Next I
    End Sub

    ''' <summary>
    ''' Insertion sort by ascending MolWt that moves the curve objects themselves within the
    ''' Collection. A collection of zero or one curves is left as it is.
    ''' </summary>
    Public Sub SortCurvesOnMolWt(ByRef Curves As Collection)
        On Error Resume Next
        Dim I, J As Short
        Dim Tmp As clsDpCurve

        If Not Curves.Count = 1 Then
            For I = 2 To Curves.Count
                Tmp = Curves.Item(I)
                'Find the correct position for this one
                For J = I - 1 To 1 Step -1
                    If Curves.Item(J).MolWt <= Tmp.MolWt Then Exit For
                    ' Shifts curve J up by one place: a second reference is added after position J
                    ' and the old copy, now at J+2, is removed. For example, [A5, B3] becomes [A,
                    ' A] at this step, and the J = 0 branch then gives [B, A].
                    Curves.Add(Curves.Item(J), , , J)
                    Curves.Remove(J + 2)
                Next J
                ' J = 0 means Tmp is smaller than every earlier curve, so it replaces the
                ' duplicate at position 1 by being inserted before position 1.
                If J = 0 Then
                    Curves.Remove(1)
                    Curves.Add(Tmp, , 1)
                Else
                    Curves.Add(Tmp, , , J)
                    Curves.Remove(J + 2)
                End If
            Next I
        End If
    End Sub

    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetEquationCoefficients
        On Error Resume Next
        SetEquationCoefficients(NZ, A, b)
    End Sub

    ''' <summary>
    ''' Adds one equation to the sparse linear system: a coefficient of 1 on the diagonal at row and
    ''' column Seq, with atmospheric pressure on the right-hand side. This fixes the tip's pressure
    ''' variable. NZ counts the filled entries in A and is advanced by one.
    ''' </summary>
    Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef b() As Double)
        On Error GoTo Err_Renamed

        Dim AtmosphericPressure As Double
        AtmosphericPressure = Solver.AtmosphericPressure
        With Scenarios.Active
            If .Pressure <> cNOVALUE Then AtmosphericPressure = .Pressure
        End With

        A(NZ).equation = Seq
        A(NZ).Variable = Seq
        A(NZ).Value = 1
        NZ = NZ + 1
        b(Seq) = AtmosphericPressure
        Exit Sub


Err_Renamed:
        ' Any error skips the failing statement and continues with the next one.
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds no entries, so ne, NZ, A and b come back unchanged.
    ''' </summary>
    Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef b() As Double)
        'No extrapolation is considered for now
    End Sub

    Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next
        SetMwEquationCoefficients(ne, NZ, A, b)
    End Sub

    ''' <summary>
    ''' Flashes the inlet enthalpy at PresBody to set TempBody, and runs once per reset of BlDone.
    ''' It returns False without work when it has already run, or when the connected unit has not
    ''' finished its own balance loop. It returns True after a successful flash; an error gives
    ''' False.
    ''' </summary>
    Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop

        'Only valid if the downstream node is not yet balanced

        On Error GoTo Err_Renamed

        If BlDone = True Then
            BalanceLoop = False
            Exit Function
        End If

        Dim Pipe As clsPipe
        Dim ConnectedEnd As Short
        Dim SegRes As clsSegRes
        Dim BalEnthalpy, ende As Double '/* temp variable (kcal/kmol)   */
        Dim sglKe1, sglKe2 As Double
        Dim BodyTemp As Double
        Dim ConObj As IUnitOp

        With lclConnections(0)

            Pipe = .Con
            ConObj = .Con
            ConnectedEnd = .Idx

            SegRes = Pipe.SegRes

            ' The upstream unit's balance has to finish first, because its end conditions are the
            ' inlet state flashed here.
            If ConObj.BalanceLoopDone = False Then
                Return False
            End If

            'Status bar update
            Call StatusUpdate(0, "B : " & ViewName)

            If Solver.PropIter = 1 Then
                ende = SegRes.Velocity(ConnectedEnd)
            Else
                ende = VelBody
            End If

            Dim Phases(4) As clsPhase
            Call InitPhases(Phases)

            Phases(0).Copy(SegRes.Phase(ConnectedEnd, 0))

            With SegRes

                ' With kinetic energy off, the inlet enthalpy is flashed unchanged; with it on,
                ' the same energy shift as in Balance is applied.
                If Solver.UseKineticEnergy = 1 Then
                    sglKe1 = 0.5 * .Velocity(ConnectedEnd) ^ 2 * .MolWt / 1000
                    sglKe2 = 0.5 * ende ^ 2 * .MolWt / 1000
                    BalEnthalpy = .Phase(ConnectedEnd, 0).Enthalpy + sglKe1
                    Phases(0).Enthalpy = BalEnthalpy - sglKe2
                Else
                    Phases(0).Enthalpy = .Phase(ConnectedEnd, 0).Enthalpy
                End If
            End With

            'Flash in both T and P for body temp
            Call PHFlash(ViewName, modIface.VleMethod(Pipe), Solver.Enthalpy, PresBody, BodyTemp, Phases(0), Phases(1), Phases(2), Phases(3), Phases(4), cNOVALUE)
            TempBody = BodyTemp

            ' Marked done only after the flash succeeds, so an error leaves the loop free to run
            ' again.
            BlDone = True
            Return True

        End With


Err_Renamed:
        BalanceLoop = False
    End Function

    Public Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A() As tLinearEquationEntry, ByRef b() As Double) Implements IUnitOp.SetPartialEquationCoefficients

    End Sub

    Public Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        ' Delegates flag propagation to modIface, passing this tip.
        Call modIface.PropagatePressureFlag(Me)
    End Sub


End Class
