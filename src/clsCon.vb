' Models a two-ended connector in the pipe-network solver. End 0 is upstream and end 1 downstream,
' and each slot holds the attached object and that object's end index, with -32767 in the index
' marking a free slot. The solver drives it through IUnitOp: AddToAnalysis queues it into
' Solver.AllSeq; Balance or BalanceLoop carries the stream from the inlet pipe to the outlet pipe;
' the equation-coefficient methods add one row linking the two pipes' flows; Pressure derives the
' pressure at the non-BalEnd pipe from the BalEnd pipe. Every result is read from or written to a
' pipe's SegRes at the stored end index, so the slot indices must match the attached pipes.
' CalculateSPL passes the inlet end's sound level on to the outlet end, and most interface members
' forward to public fields and properties.
Partial Public Class clsCon
    Implements IUnitOp
    Private Const Ver% = 3

    ''' <summary>
    ''' Upper-cased copy of the item name, refreshed by both itemName setters and returned by Key
    ''' and by the IUnitOp Key.
    ''' </summary>
    Private lclKey As String

    Private lclVersion%

    ''' <summary>
    ''' Included angle handed to the size-change calculation in Pressure; the value -32767 makes
    ''' Pressure derive the angle from the two pipes' bores and lclLength instead.
    ''' </summary>
    Private lclAngle#
    ''' <summary>
    ''' Pressure uses the choke-only calculation for every value other than 1.
    ''' </summary>
    Private lclLossMethod As Short
    Private lclChokeMethod%
    ''' <summary>
    ''' Slot 0 is the upstream end and slot 1 the downstream end, as ConName reports. Con holds the
    ''' attached object and Idx that object's end index, and Idx = -32767 marks the slot as free.
    ''' </summary>
    Private lclConnections(1) As tObjConn


    Private lclIgnored As Short


    Private lclItemName As String


    ''' <summary>
    ''' Starts at -32767. Pressure reads it only when the angle must be derived, and only a positive
    ''' length yields a computed angle.
    ''' </summary>
    Private lclLength As Double


    Private lclLocation$


    ''' <summary>
    ''' TwoPhase, Incomp, IncompTran and Isothermal are passed unchanged to the inlet-pressure
    ''' routines in Pressure; only Isothermal also reaches the ideal routine.
    ''' </summary>
    Public TwoPhase As Short
    ''' <summary>
    ''' When LossMethod is 1, the value 4 switches Pressure to InletPressureIdeal.
    ''' </summary>
    Public Incomp As Short
    Public IncompTran As Double
    Public Isothermal As Short

    ''' <summary>
    ''' End (0 or 1) whose pressure Pressure treats as known and which Balance uses as the outlet
    ''' outside loop mode. The other end is always 1 - BalEnd, so only 0 and 1 are meaningful.
    ''' </summary>
    Public BalEnd As Integer
    ''' <summary>
    ''' Row number this connector fills in SetEquationCoefficients, where b(Seq) is also set to 0.
    ''' </summary>
    Public Seq As Integer
    Public SeqNode As Integer

    Public CanCalc As Boolean
    Public CanSize As Boolean

    ''' <summary>
    ''' Set once AddToAnalysis has queued this connector, which stops repeat visits during the
    ''' recursive walk over the network.
    ''' </summary>
    Public Analysed As Boolean
    Public TestDone As Boolean

    Public AnalysisDir As Short

    Public HasPressure As Boolean

    Public SeqList As Short

    ''' <summary>
    ''' Guard for BalanceLoop, exposed as BalanceLoopDone. While it is True, BalanceLoop returns
    ''' False without doing anything.
    ''' </summary>
    Private BlDone As Boolean

    Private lclSPLDone As Boolean

    ''' <summary>
    ''' Subtracted from the carried sound level in CalculateSPL; the value -32767 means no
    ''' subtraction is made.
    ''' </summary>
    Public CustomAIVAttenuation As Double

    ''' <summary>
    ''' Created in the constructor with a back-reference to this object; Dispose clears both links.
    ''' </summary>
    Public Connector As IConnector

    ''' <summary>
    ''' Sets the defaults. Every connection Idx starts at -32767, so a new connector reports ConFull
    ''' as False and ConFirstFree as 0.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next

        lclVersion = Ver

        Connector = New IConnector
        Connector.ConnectorRef = Me

        Dim i1%
        For i1 = 0 To ConCount - 1
            lclConnections(i1).Idx = -32767
        Next i1

        ' Goes through the itemName property so that lclKey is set as well.
        itemName = ""

        lclLocation = Nothing

        lclIgnored = False

        ' Default angle. Because it is not -32767, Pressure uses it directly; the same value is
        ' also the fallback when a derived angle has no positive length.
        lclAngle = 1.570796327

        lclLossMethod = 1

        lclChokeMethod = 0

        lclLength = -32767.0#

        ' Marks that no attenuation is applied in CalculateSPL until a value is set.
        CustomAIVAttenuation = -32767.0#

        TwoPhase = 1

        Incomp = 1

        IncompTran = 10.0#
        Isothermal = 0

    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        On Error Resume Next

        Dispose()

    End Sub

    ''' <summary>
    ''' Drops the object references in both slots and the Connector link. The slot indices are left
    ''' as they are, so ConUsed and ConFull still report the earlier connections.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next

        For i1 As Short = 0 To 1
            If Not lclConnections(i1).Con Is Nothing Then
                lclConnections(i1).Con = Nothing
            End If
        Next i1

        If Not Connector Is Nothing Then
            Connector.ConnectorRef = Nothing
            Connector = Nothing
        End If

        If Not Nodes Is Nothing Then
            If Not Nodes.Connectors Is Nothing Then
            End If
        End If

    End Sub


    ''' <summary>
    ''' Writes -32768 into every setting that Copy transfers, except the connections, the name and
    ''' Ignored, and writes "*" into Location. Copy carries these values onward like any others.
    ''' </summary>
    Public Sub SetNoTouch()
        lclAngle = -32768.0#
        lclLossMethod = -32768.0
        lclChokeMethod = -32768.0
        lclLength = -32768.0#

        lclLocation = "*"

        TwoPhase = -32768.0
        Incomp = -32768.0
        IncompTran = -32768.0
        Isothermal = -32768.0
    End Sub

    ''' <summary>
    ''' True when every connected end has a known pressure at its stored index. Slots with no object
    ''' attached are skipped, so a connector with nothing attached reports True.
    ''' </summary>
    Public Function AllPresKnown() As Boolean

        On Error Resume Next

        Dim pipe1 As clsPipe

        AllPresKnown = True

        For i1 As Integer = 0 To ConCount - 1
            pipe1 = lclConnections(i1).Con
            If Not pipe1 Is Nothing Then
                If pipe1.SegRes.PresProp(lclConnections(i1).Idx) = -32767.0# Then
                    AllPresKnown = False
                    Exit For
                End If
            End If
        Next i1

    End Function

    Public Property Angle() As Double
        Get
            On Error Resume Next

            Return lclAngle
        End Get
        Set(ByVal Value As Double)
            On Error Resume Next

            lclAngle = Value
        End Set
    End Property

    Public Property LossMethod() As Short
        Get
            On Error Resume Next

            Return (lclLossMethod)
        End Get
        Set(ByVal Value As Short)
            On Error Resume Next

            lclLossMethod = Value
        End Set
    End Property

    Public Property ChokeMethod() As Integer
        Get
            On Error Resume Next

            Return (lclChokeMethod)
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next

            lclChokeMethod = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed at 2; the loops over connections use ConCount - 1 as their upper bound.
    ''' </summary>
    Public ReadOnly Property ConCount() As Integer
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' False as soon as either slot is free, so True only when both ends are connected.
    ''' </summary>
    Public ReadOnly Property ConFull() As Boolean
        Get
            On Error Resume Next

            ConFull = True

            If (lclConnections(0).Idx = -32767) Then
                ConFull = False
            ElseIf (lclConnections(1).Idx = -32767) Then
                ConFull = False
            End If

        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so Me(i) inside the class reads slot i's end index. An index
    ''' outside 0..1 raises an error that On Error Resume Next skips, and the getter then returns 0.
    ''' </summary>
    Default Public Property ConIndex(ByVal Index As Integer) As Integer
        Get
            On Error Resume Next

            Return lclConnections(Index).Idx
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next

            lclConnections(Index).Idx = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for any index other than 0 or 1.
    ''' </summary>
    Public ReadOnly Property ConName(ByVal Index As Integer) As String
        Get
            On Error Resume Next

            Select Case Index
                Case 0
                    Return "Upstream"
                Case 1
                    Return "Downstream"
            End Select

        End Get
    End Property

    Public Property ConObject(ByVal Index As Integer) As IUnitOp
        Get
            On Error Resume Next

            Return (lclConnections(Index).Con)
        End Get
        Set(ByVal Value As IUnitOp)
            On Error Resume Next

            lclConnections(Index).Con = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the lower-numbered free slot, or -32767 when both ends are connected.
    ''' </summary>
    Public ReadOnly Property ConFirstFree() As Short
        Get
            On Error Resume Next

            ConFirstFree = -32767

            If lclConnections(0).Idx = -32767 Then
                ConFirstFree = 0
            ElseIf lclConnections(1).Idx = -32767 Then
                ConFirstFree = 1
            End If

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

    Public Property Ignored() As Short
        Get
            On Error Resume Next

            Return lclIgnored
        End Get
        Set(ByVal Value As Short)
            On Error Resume Next

            lclIgnored = Value
        End Set
    End Property

    Public ReadOnly Property ItemDescription() As String
        Get
            On Error Resume Next

            Return "Connector"
        End Get
    End Property

    ''' <summary>
    ''' Setting the name also refreshes lclKey with its upper-case form; the IUnitOp setter does the
    ''' same directly.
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

    Public Property Length() As Double
        Get
            On Error Resume Next

            Return lclLength
        End Get
        Set(ByVal Value As Double)
            On Error Resume Next

            lclLength = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            On Error Resume Next

            Return lclLocation
        End Get
        Set(ByVal Value As String)
            On Error Resume Next

            lclLocation = Value
        End Set
    End Property

    Public ReadOnly Property ViewName() As String
        Get
            On Error Resume Next

            Return TrimKey(lclItemName)
        End Get
    End Property

    ''' <summary>
    ''' The private members that follow satisfy IUnitOp by forwarding to the public fields and
    ''' properties. Callers holding an IUnitOp and callers holding a clsCon therefore see the same
    ''' state.
    ''' </summary>
    Private Property Analysed1() As Boolean Implements IUnitOp.Analysed
        Get
            Return Analysed
        End Get
        Set(ByVal Value As Boolean)
            Analysed = Value
        End Set
    End Property

    Private ReadOnly Property ConCount1() As Integer Implements IUnitOp.ConCount
        Get
            Return ConCount
        End Get
    End Property


    Private Property ConIndex1(ByVal Index As Integer) As Integer Implements IUnitOp.ConIndex
        Get
            Return ConIndex(Index)
        End Get
        Set(ByVal Value As Integer)
            lclConnections(Index).Idx = Value
        End Set
    End Property

    Private ReadOnly Property ConFirstFree1() As Short Implements IUnitOp.ConFirstFree
        Get
            Return ConFirstFree
        End Get
    End Property

    Private ReadOnly Property ConFull1() As Boolean Implements IUnitOp.ConFull
        Get
            Return ConFull
        End Get
    End Property

    Private ReadOnly Property ConName1(ByVal Index As Integer) As String
        Get
            Return ConName(Index)
        End Get
    End Property

    Private Property ConObject1(ByVal Index As Integer) As IUnitOp Implements IUnitOp.ConObject
        Get
            Return ConObject(Index)
        End Get
        Set(ByVal Value As IUnitOp)
            lclConnections(Index).Con = Value
        End Set
    End Property

    Private ReadOnly Property ConUsed1(ByVal Index As Integer) As Boolean
        Get
            Return ConUsed(Index)
        End Get
    End Property


    Private ReadOnly Property ItemDescription1() As String Implements IUnitOp.ItemDescription
        Get
            Return ItemDescription
        End Get
    End Property

    Private Property itemName1() As String Implements IUnitOp.itemName
        Get
            Return itemName
        End Get
        Set(ByVal Value As String)
            lclItemName = Value
            lclKey = UCase(Value)
        End Set
    End Property

    Private Property Location1() As String Implements IUnitOp.Location
        Get
            Return Location
        End Get
        Set(ByVal Value As String)
            lclLocation = Value
        End Set
    End Property

    Private ReadOnly Property ViewName1() As String Implements IUnitOp.ViewName
        Get
            Return ViewName
        End Get
    End Property


    Private Property TestDone1() As Boolean Implements IUnitOp.TestDone
        Get
            Return TestDone
        End Get
        Set(ByVal Value As Boolean)
            TestDone = Value
        End Set
    End Property

    Private Property CanCalc1() As Boolean Implements IUnitOp.CanCalc
        Get
            Return CanCalc
        End Get
        Set(ByVal Value As Boolean)
            CanCalc = Value
        End Set
    End Property

    ''' <summary>
    ''' Interface members with empty accessors store nothing, and their getters return the type's
    ''' default (False, 0, 0.0 or Nothing).
    ''' </summary>
    Property IsTear() As Boolean Implements IUnitOp.IsTear
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Property DoneIter() As Boolean Implements IUnitOp.DoneIter
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Property TearIndex() As Integer Implements IUnitOp.TearIndex
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Private Property BalEnd1() As Integer Implements IUnitOp.BalEnd
        Get
            Return BalEnd
        End Get
        Set(ByVal Value As Integer)
            BalEnd = Value
        End Set
    End Property

    Property InEnd() As Integer Implements IUnitOp.InEnd
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property TearEnd() As Integer Implements IUnitOp.TearEnd
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property Error_Renamed() As Double Implements IUnitOp.Error_Renamed
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Property TearFactor() As Double Implements IUnitOp.TearFactor
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Property PresBody() As Double Implements IUnitOp.PresBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Property DenBody() As Double Implements IUnitOp.DenBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Property VelBody() As Double Implements IUnitOp.VelBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Property SonicBody() As Double Implements IUnitOp.SonicBody
        Get

        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Private Property AnalysisDir1() As Short Implements IUnitOp.AnalysisDir
        Get
            Return AnalysisDir
        End Get
        Set(ByVal Value As Short)
            AnalysisDir = Value
        End Set
    End Property

    Property CannotTear() As Short Implements IUnitOp.CannotTear
        Get

        End Get
        Set(ByVal Value As Short)

        End Set
    End Property

    Public ReadOnly Property Key() As String
        Get
            Return lclKey
        End Get
    End Property

    Private ReadOnly Property Key1() As String Implements IUnitOp.Key
        Get
            On Error Resume Next

            Return lclKey
        End Get
    End Property

    Private Property HasPressure1() As Boolean Implements IUnitOp.HasPressure
        Get
            On Error Resume Next

            Return HasPressure
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next

            HasPressure = Value
        End Set
    End Property

    Private Property Seq1() As Integer Implements IUnitOp.Seq
        Get
            On Error Resume Next

            Return Seq
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next

            Seq = Value
        End Set
    End Property

    Public Property TempConName(ByVal Index As Integer) As String
        Get
            Return lclConnections(Index).TempName
        End Get
        Set(ByVal Value As String)
            lclConnections(Index).TempName = Value
        End Set
    End Property

    Private Property TempConName1(ByVal Index As Integer) As String Implements IUnitOp.TempConName
        Get
            Return lclConnections(Index).TempName
        End Get
        Set(ByVal Value As String)
            lclConnections(Index).TempName = Value
        End Set
    End Property

    Property SegRes() As clsSegRes Implements IUnitOp.SegRes
        Get

        End Get
        Set(ByVal value As clsSegRes)

        End Set
    End Property

    Private Property SeqNode1() As Integer Implements IUnitOp.SeqNode
        Get
            On Error Resume Next

            Return SeqNode
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next

            SeqNode = Value
        End Set
    End Property

    ''' <summary>
    ''' Always -1 through the interface; written values are discarded.
    ''' </summary>
    Property VleMethod() As Integer Implements IUnitOp.VleMethod
        Get
            Return -1
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Property FlowPath() As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath
        Get

        End Get
        Set(ByVal value As Dictionary(Of String, IUnitOp))

        End Set
    End Property

    Property SourceData() As clsSourceData Implements IUnitOp.SourceData
        Get

        End Get
        Set(ByVal value As clsSourceData)

        End Set
    End Property

    Property UseClass() As Short Implements IUnitOp.UseClass
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    Property Elevation() As Double Implements IUnitOp.Elevation
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property Internal() As Double Implements IUnitOp.Internal
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property Thickness() As Double Implements IUnitOp.Thickness
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property Kmultiply() As Double Implements IUnitOp.Kmultiply
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property Koffset() As Double Implements IUnitOp.Koffset
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    ''' <summary>
    ''' Through IUnitOp the length reads as 0 and writes are discarded; lclLength can only be
    ''' reached through the public Length property.
    ''' </summary>
    Private Property Length1() As Double Implements IUnitOp.Length
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property Roughness() As Double Implements IUnitOp.Roughness
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property Material() As Short Implements IUnitOp.Material
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    Property Nominal() As String Implements IUnitOp.Nominal
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Property Schedule() As String Implements IUnitOp.Schedule
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Property Diameter() As Double Implements IUnitOp.Diameter
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property ValveArea() As Double Implements IUnitOp.ValveArea
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property ValveCount() As Short Implements IUnitOp.ValveCount
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    Property Orifice() As String Implements IUnitOp.Orifice
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Property MechPres() As Double Implements IUnitOp.MechPres
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property MAWP() As Double Implements IUnitOp.MAWP
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Property ValveType() As Short Implements IUnitOp.ValveType
        Get

        End Get
        Set(ByVal value As Short)

        End Set
    End Property

    Private Property SeqList1() As Short Implements IUnitOp.SeqList
        Get
            Return SeqList
        End Get
        Set(ByVal Value As Short)
            SeqList = Value
        End Set
    End Property

    Public Property SPLDone() As Boolean Implements IUnitOp.SPLDone
        Get
            Return lclSPLDone
        End Get
        Set(ByVal Value As Boolean)
            lclSPLDone = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the Boolean BlDone as a Short. A set flag reads as -1, and writing any nonzero value
    ''' sets it.
    ''' </summary>
    Public Property BalanceLoopDone() As Short Implements IUnitOp.BalanceLoopDone
        Get
            Return BlDone

        End Get
        Set(ByVal Value As Short)
            BlDone = Value

        End Set
    End Property

    Private Property CanSize1() As Boolean Implements IUnitOp.CanSize
        Get
            Return CanSize
        End Get
        Set(ByVal Value As Boolean)
            CanSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Frees the first slot whose attached object's upper-cased name equals ObjectName exactly, so
    ''' callers must pass the name already in upper case. Free slots are skipped, and at most one
    ''' slot is cleared.
    ''' </summary>
    Public Sub ConClear(ByRef ObjectName As String)
        On Error Resume Next

        For i1 As Integer = 0 To ConCount - 1
            If Not lclConnections(i1).Idx = -32767 Then
                If UCase(lclConnections(i1).Con.itemName) = ObjectName Then
                    lclConnections(i1).Idx = -32767
                    lclConnections(i1).Con = Nothing
                    Exit For
                End If
            End If
        Next i1
    End Sub


    ''' <summary>
    ''' Delegates to the shared modIface.ConSet, passing this object and the connection array
    ''' itself, so that routine works directly on these slots.
    ''' </summary>
    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    Public Sub ConKill(ByRef Name As String)
        On Error Resume Next

        Call modIface.ConKill(Name, ConCount, lclConnections)
    End Sub

    ''' <summary>
    ''' Replaces only the attached object. The slot's end index is untouched, so ConUsed and ConFull
    ''' do not change.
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

        ItemType = ObjectTypeConstants.objConnector
    End Function

    ''' <summary>
    ''' Computes the pressure at the end of pipe 1 - BalEnd from the known pressure at the BalEnd
    ''' pipe's end, then writes density, both velocities and sonic speed at that end. When the
    ''' BalEnd pressure is unknown it returns False and marks the computed end -32767. Both slots
    ''' must hold pipes, because each SegRes is read without a check.
    ''' </summary>
    Public Function Pressure() As Boolean
        On Error Resume Next
        Dim c As Double
        Dim Diam As Double

        Dim OtherPipe As clsPipe
        Dim pipe As clsPipe
        Dim phases(4) As clsPhase

        Dim thisres As clsSegRes
        Dim otherres As clsSegRes

        Dim dens As Double, vel As Double, sonic As Double

        ' Shows progress and resets the choke flag recorded under this connector's view name
        ' before the new calculation runs.
        modGlobal.StatusUpdate(0, "P : " & ViewName)
        Solver.GetChokeStatusTracker().SetChoke(ViewName, False)

        ' Initialize phase objects
        modPhysProp.InitPhases(phases)

        ' Me(...) is the default ConIndex property, so thisPipeIndex and otherPipeIndex are the
        ' end indices where the two pipes face this connector. With BalEnd = 0, pipe is the
        ' downstream slot 1 and OtherPipe the upstream slot 0.
        pipe = ConObject(1 - BalEnd)
        Dim thisPipeIndex As Integer = Me(1 - BalEnd)
        OtherPipe = ConObject(BalEnd)
        Dim otherPipeIndex As Integer = Me(BalEnd)

        thisres = pipe.SegRes
        otherres = OtherPipe.SegRes

        ' Starting pressure for the calculation; -32767 means it is not yet available.
        Dim otherPresProp = otherres.Pres(otherPipeIndex)

        Dim resFlow As Double
        ' Rated flow replaces mass flow only when Solver.RatedFlowNodes is 1 and FlowFromTailPipe
        ' accepts this pipe. The choice also feeds VelocityUsed below.
        If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, pipe) Then
            resFlow = thisres.RatedFlow
        Else
            resFlow = thisres.MassFlow
        End If

        ' An explicit lclAngle wins. With -32767 the angle is 2·atan(half the bore difference ÷
        ' length); for example, bores 0.2 and 0.1 with length 0.1 give 2·atan(0.5) ≈ 0.9273. A
        ' non-positive length, including the -32767 default, falls back to the default angle.
        If lclAngle = -32767.0# Then
            If lclLength > 0.0# Then
                c = 2.0# * Math.Atan(0.5 * Math.Abs(pipe.Internal - OtherPipe.Internal) / lclLength)
            Else
                c = 1.570796327
            End If
        Else
            c = lclAngle
        End If

        Pressure = True

        If otherPresProp = -32767 Then
            ' Pressure is unknown downstream
            thisres.Pres(thisPipeIndex) = -32767
            Pressure = False
        Else

            ' Calculate upstream pressure based upon downstream pressure. Every LossMethod but 1
            ' takes the choke-only calculation, as in the separators.
            If LossMethod <> 1 Then
                thisres.Pres(thisPipeIndex) = InletPressureChokeOnly(ViewName, pipe.ViewName, pipe.Internal, resFlow, thisres.Phase(thisPipeIndex, 0), thisres.Temp(thisPipeIndex), modIface.VleMethod(pipe), otherPresProp, Solver.CheckChoke, vel, sonic, dens)
            Else
                If Incomp = 4 Then
                    ' The ideal calculation uses neither the angle c nor the TwoPhase, Incomp and
                    ' IncompTran settings; only Isothermal is passed on.
                    thisres.Pres(thisPipeIndex) = InletPressureIdeal(ViewName, pipe.ViewName, OtherPipe.ViewName, pipe.Internal, OtherPipe.Internal, resFlow, thisres.Phase(thisPipeIndex, 0), thisres.Temp(thisPipeIndex), modIface.VleMethod(pipe), otherPresProp, Solver.CheckChoke, vel, sonic, dens, Isothermal, -32767.0#)
                Else
                    ' The size-change calculation is the only route that uses the angle c together
                    ' with all four flag settings.
                    thisres.Pres(thisPipeIndex) = InletPressureSizeChange(ViewName, pipe.ViewName, OtherPipe.ViewName, pipe.Internal, OtherPipe.Internal, c, resFlow, thisres.Phase(thisPipeIndex, 0), thisres.Temp(thisPipeIndex), modIface.VleMethod(pipe), otherPresProp, Solver.CheckChoke, vel, sonic, dens, TwoPhase, Incomp, IncompTran, Isothermal, -32767.0#, False, 0)
                End If
            End If


            Diam = Area(pipe.Internal)

            With thisres
                .Phase(thisPipeIndex, 0).density = dens
                ' Velocity is |flow| ÷ (Diam · 3600 · density); for example, flow 3600, Diam 0.01
                ' and density 10 give 3600 ÷ (0.01 × 3600 × 10) = 10. Velocity uses the pipe's
                ' mass flow and VelocityUsed the flow chosen above, so the two differ only when
                ' rated flow was selected.
                .Velocity(thisPipeIndex) = Math.Abs(.MassFlow) / (Diam * 3600.0# * dens)
                .VelocityUsed(thisPipeIndex) = Math.Abs(resFlow) / (Diam * 3600.0# * dens)

                .SpeedOfSound(thisPipeIndex) = sonic
            End With

        End If

    End Function

    ''' <summary>
    ''' Copies the settings, the name and both connection slots. The name goes through itemName so
    ''' the key follows, and the copy shares the same attached objects as From. Solver fields such
    ''' as BalEnd, Seq and Analysed, and CustomAIVAttenuation, keep this object's values.
    ''' </summary>
    Public Sub Copy(ByRef From As clsCon)
        On Error Resume Next

        Dim from1 As clsCon = From


        lclAngle = from1.Angle
        lclLossMethod = from1.LossMethod
        lclChokeMethod = from1.ChokeMethod


        For i1 As Integer = 0 To ConCount - 1
            lclConnections(i1).Con = from1.ConObject(i1)
            lclConnections(i1).Idx = from1.ConIndex(i1)
        Next


        itemName = from1.itemName

        lclIgnored = from1.Ignored

        lclLength = from1.Length


        TwoPhase = from1.TwoPhase
        Incomp = from1.Incomp
        IncompTran = from1.IncompTran
        Isothermal = from1.Isothermal

        lclLocation = from1.Location


        ' Only the local reference is cleared; the object passed in as From is left untouched.
        from1 = Nothing

    End Sub

    Public Sub Destroy()
        On Error Resume Next

        Call modIface.DestroyObject(Me)
    End Sub

    ''' <summary>
    ''' Delegates the convergence test to modIface.MultiTestBalance, with BalEnd as the end passed
    ''' in.
    ''' </summary>
    Public Function TestBalanceConvergant() As Boolean
        On Error Resume Next

        TestBalanceConvergant = modIface.MultiTestBalance(Me, BalEnd, 0)

    End Function

    ''' <summary>
    ''' Copies a pressure across the connector through the global Pipes lookup by key. When end 0's
    ''' pressure is -32767, end 0 takes end 1's value; otherwise end 1 takes end 0's value,
    ''' replacing whatever end 1 held.
    ''' </summary>
    Public Sub TestPressure()
        On Error Resume Next
        Dim i1 As Integer

        With lclConnections(0)

            If Pipes.OnKey(.Con.Key).SegRes.PresProp(.Idx) = -32767.0# Then
                i1 = 0
            Else
                i1 = 1
            End If

            Pipes.OnKey(lclConnections(i1).Con.Key).SegRes.PresProp(lclConnections(i1).Idx) = _
                Pipes.OnKey(lclConnections(1 - i1).Con.Key).SegRes.PresProp(lclConnections(1 - i1).Idx)

        End With
    End Sub

    ''' <summary>
    ''' Carries a trial flow from the end that has one to the end that lacks one. It returns 0
    ''' without changes when either SegRes is missing, when both ends are unknown or when both are
    ''' known, and returns 1 after a transfer.
    ''' </summary>
    Public Function TestBalanceLoop() As Short
        On Error Resume Next
        Dim sign#
        Dim res(1) As clsSegRes
        Dim pipe(1) As clsPipe
        Dim i1%(1)
        Dim i3%

        For i3 = 0 To 1
            pipe(i3) = ConObject(i3)
            i1(i3) = ConIndex(i3)
            res(i3) = pipe(i3).SegRes
        Next i3

        TestBalanceLoop = 0

        If (res(0) Is Nothing Or res(1) Is Nothing) Then
            Exit Function

        ElseIf res(0).TestFlow(i1(0)) = -32767.0# And res(1).TestFlow(i1(1)) = -32767.0# Then
            ' Do nothing
            Exit Function

        ElseIf Not (res(0).TestFlow(i1(0)) = -32767.0#) And Not (res(1).TestFlow(i1(1)) = -32767.0#) Then
            Exit Function

        ElseIf Not (res(0).TestFlow(i1(0)) = -32767.0#) Then
            i3 = 1
        Else
            i3 = 0
        End If

        TestBalanceLoop = 1
        sign = 1.0#

        ' Equal end indices flip the sign of the carried value. For example, if end 0 holds 5 and
        ' both Idx are 1, end 1 receives -5; with Idx 0 and 1 it receives 5.
        If i1(0) = i1(1) Then
            sign = -1.0#
        End If

        res(i3).TestFlow(i1(i3)) = sign * res(1 - i3).TestFlow(i1(1 - i3))

    End Function

    ''' <summary>
    ''' Queues this connector only when at least one attached pipe is already analysed and at least
    ''' one is not, then lets both pipes continue the walk. A connector with both pipes analysed, or
    ''' with neither, stays unqueued for now.
    ''' </summary>
    Public Sub AddToAnalysis(ByRef AllowTee As Boolean)
        On Error Resume Next
        Dim inOK As Boolean
        Dim i1, nOK, nok1 As Integer
        Dim pipe(1) As clsPipe

        If Analysed Then Exit Sub

        nOK = 0
        nok1 = 0

        For i1 = 0 To 1
            pipe(i1) = lclConnections(i1).Con

            If Not pipe(i1) Is Nothing Then

                inOK = pipe(i1).Analysed
                If inOK Then nOK = nOK + 1
                If Not inOK Then nok1 = nok1 + 1

            End If
        Next

        If nOK > 0 And nok1 > 0 Then
            ' Analysed is set before the recursion, so a pipe that calls back into this connector
            ' returns at once. The name is also removed from Solver.posnodes.
            Analysed = True
            Solver.AllSeq.Add(Me)
            Solver.posnodes.Remove(lclItemName)

            For i1 = 0 To 1
                If Not pipe(i1) Is Nothing Then pipe(i1).AddToAnalysis(AllowTee)
            Next i1
        End If

    End Sub

    ''' <summary>
    ''' The clsUnitOp_ members are the IUnitOp entry points and forward to the public methods of the
    ''' same name.
    ''' </summary>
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

    ''' <summary>
    ''' A connector always reports -32767 here.
    ''' </summary>
    Private Function clsUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
        clsUnitOp_FlowKnown = -32767
    End Function

    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        clsUnitOp_ItemType = ObjectTypeConstants.objConnector
    End Function

    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        clsUnitOp_Pressure = Pressure()
    End Function

    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
        Return False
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

    Public Function Ignored1() As Short Implements IUnitOp.Ignored
        Ignored1 = Ignored

    End Function

    ''' <summary>
    ''' Sequential balance. With LoopSys the inlet is the end whose flow runs into the connector
    ''' (end 1 with flow >= 0, end 0 with flow <= 0) and whose composition is set; otherwise the
    ''' outlet is BalEnd. Returns 1 once the outlet end is written and 0 while the inlet is unknown.
    ''' </summary>
    Public Function Balance(ByRef LoopSys As Boolean) As Short
        On Error GoTo L0
        Dim iIn As Integer

        Balance = 0
        ' BalanceInlet returns -1 while no usable inlet exists, and Balance then reports 0.
        iIn = BalanceInlet(lclConnections, BalEnd, LoopSys)
        If iIn = -1 Then Exit Function

        StatusUpdate(0, "B : " & ViewName)
        If modIface.PassStream(lclConnections, iIn, 1.0#, ViewName) Then Balance = 1
        StatusUpdate(0, "")
        Exit Function
' Any runtime error during the transfer also reports 0.
L0:
        Balance = 0
    End Function

    ''' <summary>
    ''' Loop-mode balance for NewLoopBalance. The connector is ready when its inlet pipe (flow into
    ''' the connector) has balanced and its outlet pipe (trial flow out of it) has not. The stream is
    ''' then carried across as in Balance, and the outlet's TestFlow takes the new molar flow.
    ''' Returns True once per reset of BalanceLoopDone; Mode does not matter for two ends.
    ''' </summary>
    Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop
        On Error GoTo L0
        Dim iIn As Integer

        BalanceLoop = False
        If BlDone Then Exit Function

        iIn = BalanceLoopInlet(lclConnections)
        If iIn = -1 Then Exit Function

        StatusUpdate(0, "B : " & ViewName)
        If Not modIface.PassStream(lclConnections, iIn, 1.0#, ViewName) Then Exit Function
        ' Both TestFlow entries of the outlet pipe take its new molar flow. TestBalanceLoop and
        ' SetPartialEquationCoefficients then see that pipe as known at either end index.
        With lclConnections(1 - iIn).Con.SegRes
            .TestFlow(0) = .MolarFlow
            .TestFlow(1) = .MolarFlow
        End With

        BlDone = True
        BalanceLoop = True
        Exit Function
L0:
        BalanceLoop = False
    End Function

    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        clsUnitOp_Balance = Balance(LoopFlag)
    End Function

    ''' <summary>
    ''' Needs known mass flow in both pipes. The inlet is end 0 when its mass flow is positive and
    ''' end 1 otherwise, and the inlet's level at its own end index is passed to the other pipe at
    ''' that pipe's end index.
    ''' </summary>
    Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL
        Dim segres(1) As clsSegRes
        Dim i2 As Integer

        For i2 = 0 To 1
            segres(i2) = ConObject(i2).SegRes
        Next i2

        If segres(0).MassFlow = -32767.0# Or segres(1).MassFlow = -32767.0# Then
            Return False
        End If

        Dim inlet = If(segres(0).MassFlow > 0.0#, 0, 1)
        Dim curr = Me(inlet)
        Dim other = Me(1 - inlet)

        Dim spl As Double = segres(inlet).SPL(curr)
        ' Adds 6 when the inlet's used Mach number exceeds 0.999, unless the level is -255. For
        ' example, 100 at Mach 1.0 with attenuation 10 reaches the outlet as 100 + 6 - 10 = 96.
        If spl <> -255.0# AndAlso segres(inlet).MachNoUsed(curr) > 0.999 Then
            spl += 6.0#
        End If

        ' An inlet level of -32767 leaves the outlet untouched and returns False. An inlet level
        ' of -255 is copied across as is, with no Mach or attenuation adjustment.
        If segres(inlet).SPL(curr) <> -32767.0# Then
            If segres(inlet).SPL(curr) = -255 Then
                segres(1 - inlet).SPL(other) = -255
                Return True
            Else
                If CustomAIVAttenuation <> -32767.0# Then
                    spl -= CustomAIVAttenuation
                End If
                segres(1 - inlet).SPL(other) = spl
                Return True
            End If
        End If
        Return False
    End Function

    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef A As tLinearEquationEntry(), ByRef b() As Double) Implements IUnitOp.SetEquationCoefficients
        On Error Resume Next

        SetEquationCoefficients(NZ, A, b)

    End Sub

    ''' <summary>
    ''' Adds row Seq, x0 + sign·x1 = 0, where the columns are the two pipes' Seq values. Equal end
    ''' indices give x0 = -x1 and different ones give x0 = x1. Two entries are appended at NZ, which
    ''' advances by 2.
    ''' </summary>
    Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef A As tLinearEquationEntry(), ByRef b() As Double)
        On Error GoTo exit_line
        Dim sign As Double

        ' Deal with branch equations

        If (lclConnections(0).Idx = lclConnections(1).Idx) Then
            sign = 1.0#
        Else
            sign = -1.0#
        End If

        A(NZ).equation = Seq
        A(NZ).Variable = lclConnections(0).Con.Seq
        A(NZ).value = 1.0#
        NZ = NZ + 1
        A(NZ).equation = Seq
        A(NZ).Variable = lclConnections(1).Con.Seq
        A(NZ).value = sign
        NZ = NZ + 1
        b(Seq) = 0.0#
        Exit Sub
' After an error, execution resumes at the statement following the failing one, so the remaining
' entries and b are still written.
exit_line:
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds row ne, |F0|·w0 - |F1|·w1 = 0, using each pipe's first TestFlow as the weight and its
    ''' SeqNode as the column; NZ advances by 2 and ne by 1. For example, trial flows 4 and -4 give
    ''' 4·w0 - 4·w1 = 0, so w0 = w1.
    ''' </summary>
    Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A As tLinearEquationEntry(), ByRef b() As Double)
        On Error GoTo exit_line

        Dim pipe(1) As clsPipe

        ' Deal with branch equations

        pipe(0) = lclConnections(0).Con


        A(NZ).equation = ne
        A(NZ).Variable = pipe(0).SeqNode
        A(NZ).value = Math.Abs(pipe(0).SegRes.TestFlow(0))
        NZ = NZ + 1

        pipe(1) = lclConnections(1).Con

        A(NZ).equation = ne
        A(NZ).Variable = pipe(1).SeqNode
        A(NZ).value = -Math.Abs(pipe(1).SegRes.TestFlow(0))
        NZ = NZ + 1
        b(ne) = 0.0#

        ne = ne + 1

        Exit Sub
exit_line:
        Resume Next
    End Sub


    Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A As tLinearEquationEntry(), ByRef b() As Double) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next

        SetMwEquationCoefficients(ne, NZ, A, b)

    End Sub

    ''' <summary>
    ''' Same row shape as SetEquationCoefficients, but numbered ne with SeqNode columns. It is added
    ''' only while at least one pipe's first TestFlow is still -32767; when both are known, nothing
    ''' is added and ne stays unchanged.
    ''' </summary>
    Public Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef A As tLinearEquationEntry(), ByRef b() As Double) Implements IUnitOp.SetPartialEquationCoefficients
        On Error GoTo exit_line
        Dim sign As Double

        If Not (lclConnections(0).Con.SegRes.TestFlow(0) = -32767.0#) And Not (lclConnections(1).Con.SegRes.TestFlow(0) = -32767.0#) Then
            Exit Sub
        End If


        ' Deal with branch equations

        If (lclConnections(0).Idx = lclConnections(1).Idx) Then

            sign = 1.0#

        Else

            sign = -1.0#

        End If


        A(NZ).equation = ne
        A(NZ).Variable = lclConnections(0).Con.SeqNode
        A(NZ).value = 1.0#
        NZ = NZ + 1
        A(NZ).equation = ne
        A(NZ).Variable = lclConnections(1).Con.SeqNode
        A(NZ).value = sign
        NZ = NZ + 1
        b(ne) = 0.0#

        ne = ne + 1
        Exit Sub
exit_line:
        Resume Next
    End Sub

    Public Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        Call modIface.PropagatePressureFlag(Me)
    End Sub

End Class
