' Models a three-way tee node for the network solver and implements IUnitOp so the solver can
' treat it like any other unit. The node's state centres on lclConnections: three slots holding
' the connected object and the end index used to read that object's SegRes arrays. AddToAnalysis
' places the tee into Solver.AllSeq. TestBalanceLoop then fills the one missing test flow by a
' signed sum of the other two, and TearStatus reports when exactly one flow is known. Pressure
' runs PressureAnalyse and then either the mixer or the tee calculation, and Balance picks a
' routine from Solver.LoopWithSeparators. Most IUnitOp members are private wrappers that forward
' to the public fields and properties, so interface callers and direct callers share one state.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Partial Public Class clsTee
	Implements IUnitOp
	''' <summary>
	''' Copied into lclVersion by the constructor.
	''' </summary>
	Private Const Ver As Integer = 7
	''' <summary>
	''' Default BodyMatches: the body matches the run inlet, connection 0 (fntTeeEnd.fntUpstream).
	''' </summary>
	Private Const RunStandard As Integer = 0
	''' <summary>
	''' Upper-cased copy of the item name that Key returns. Both itemName setters rewrite it, so it
	''' always follows the latest name written through either of them.
	''' </summary>
	Private lclKey As String
	Private lclVersion As Integer
	Private lclAngle As Short
	Private lclLossMethod As Short
	Private lclChokeMethod As Integer
	''' <summary>
	''' Three slots, indexed 0 to 2. Idx = -32767 marks a free slot. Otherwise Idx is the end index
	''' of the connected object and is passed to its SegRes.TestFlow and PresProp. Con holds the
	''' connected object itself.
	''' </summary>
	Private lclConnections(2) As tObjConn 'Connected objects
	Private lclIgnored As Short
	Private lclItemName As String
	Private lclLocation As String
	Private lclOrientation As Short
	Private lclSeparate As Short
    Private lclPartialBody As Short
    Private lclBodyMatches As Integer
    Private lclConnectorIfIncomplete As Short
    Private lclMillerExtrapolate As Short
	''' <summary>
	''' The body results below are read and written through the IUnitOp wrappers further down.
	''' </summary>
	Public BadImport As Boolean
	Public CannotTear As Short
    Public TwoPhase As Short
    Public Incomp As Short
    Public IncompTran As Double
    Public Isothermal As Short
	Public PresBody As Double
	Public VelBody As Double
	Public DenBody As Double
	Public SonicBody As Double
	Public MachBody As Double
	Public TempBody As Double
	''' <summary>
	''' BalEnd and TearEnd are passed to MultiTestBalance in TestBalanceConvergant.
	''' </summary>
	Public BalEnd As Integer
	Public TearEnd As Integer
	Public InEnd As Integer 'Either Connected output end of Input End
	'Variables to hold data used when analysing Diameter changes in the system
	Public Seq As Integer
	Public SeqNode As Integer
	Public CanCalc As Boolean 'Sufficiant info?
	Public CanSize As Boolean
	Public Analysed As Boolean
	Public TestDone As Boolean
	Public TearIndex As Integer
	Public TearFactor As Double
	Public TearError As Double
    Public istee As Boolean
    Public IsTear As Boolean
    Public Error_Renamed As Double
    Public GoodPipe1 As clsPipe
    Public GoodPipe2 As clsPipe
    Public AnalysisDir As Short
    Public ImportedRun As Boolean
    Public HasPressure As Boolean
    Public SeqList As Short

    ''' <summary>
    ''' Backing flag for BalanceLoopDone, which converts it to and from Short.
    ''' </summary>
    Private BlDone As Boolean
	Public BadMiller As Boolean
	Public BadGardel As Boolean
	Public QrDamp As Boolean
	Private QrLast(1) As Double
    ''' <summary>
    ''' Helper object created in the constructor with a back reference in TeeRef. Dispose clears
    ''' both sides of that link.
    ''' </summary>
    Public Tee As ITee
    Public SuspectMiller As Boolean
    Public SuspectMillerK As Double
    Public SuspectMillerExtrapolated As Boolean
    Public SuspectMillerTooLow As Boolean
    ''' <summary>
    ''' Sets the defaults for a new tee. Every connection slot is marked free with -32767, Angle
    ''' comes from Preferences.DefaultTee, and CustomAIVAttenuation starts at the -32767 unset
    ''' marker. It ends by clearing the global gblClassInitialiseNoData flag.
    ''' </summary>
    Sub Class_Initialize_Renamed()
        Dim i As Integer
        lclVersion = Ver
        Tee = New ITee()
        Tee.TeeRef = Me
        ' ConCount is fixed at 3, so all three slots are cleared.
        For i = 0 To ConCount - 1
            lclConnections(i).Idx = -32767
        Next i
        itemName = ""
        lclLocation = Nothing
        Ignored = 0
        Angle = Preferences.DefaultTee
        ChokeMethod = 0
        LossMethod = 2
        Orientation = 0
        Separate = 0
        CannotTear = 0
        BodyMatches = RunStandard 'Leminscate
        lclMillerExtrapolate = 0
        CustomAIVAttenuation = -32767
        TwoPhase = 1
        Incomp = 1
        IncompTran = 10
        Isothermal = 0
        PartialBody = 0
        ConnectorIfIncomplete = 0
        gblClassInitialiseNoData = False
    End Sub
    ''' <summary>
    ''' The constructor runs the initialiser, so every instance starts with the defaults above.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
	''' <summary>
	''' Forwards to Dispose and ignores any error raised there.
	''' </summary>
	Sub Class_Terminate_Renamed()
        On Error Resume Next
        Dispose()
    End Sub
    ''' <summary>
    ''' Drops the references to connected objects and pipes so they no longer hang off this tee.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        For s As Short = 0 To 2
            If Not lclConnections(s).Con Is Nothing Then lclConnections(s).Con = Nothing

        Next

        GoodPipe1 = Nothing
        GoodPipe2 = Nothing
        ' In a single-line If, every statement after Then is conditional, so both the back
        ' reference and Tee are cleared only when Tee exists.
        If Not Tee Is Nothing Then Tee.TeeRef = Nothing : Tee = Nothing

        If Not Nodes Is Nothing Then
            If Not Nodes.Tees Is Nothing Then
            End If
        End If

    End Sub
    ''' <summary>
    ''' Puts -32768 into each editable setting (the Double IncompTran gets -32768R) and "*" into the
    ''' location. These values differ from the constructor defaults and from the -32767 unset
    ''' marker. Orientation, Separate, Ignored and CannotTear keep their current values.
    ''' </summary>
    Public Sub SetNoTouch()
		lclLocation = "*"
		Angle = -32768
		LossMethod = -32768
		ChokeMethod = -32768
		BodyMatches = -32768
		MillerExtrapolate = -32768
		TwoPhase = -32768
		Incomp = -32768
		IncompTran = -32768R
		Isothermal = -32768
		PartialBody = -32768
		ConnectorIfIncomplete = -32768
	End Sub
    ''' <summary>
    ''' Starts at True and turns False as soon as a connected pipe reads -32767 in PresProp at its
    ''' connected end. Empty slots are skipped, so a tee with nothing connected returns True.
    ''' </summary>
    Public Function AllPresKnown() As Boolean
        On Error Resume Next

        'What is pressure at known ends ?
        AllPresKnown = True
        Dim idx As Integer
        Dim SrcPipe As clsPipe
        For I As Integer = 0 To ConCount - 1
            ' Each connected object is assigned to a clsPipe variable, so connections are expected
            ' to be pipes.
            SrcPipe = lclConnections(I).Con
            If Not SrcPipe Is Nothing Then
                If SrcPipe.SegRes.PresProp(lclConnections(I).Idx) = -32767 Then
                    AllPresKnown = False
                    Exit For
                End If
            End If
        Next I

    End Function
    ''' <summary>
    ''' Compares the upper-cased name of each connected item with ObjectName exactly as passed, so
    ''' the caller must supply an upper-case name. Only the first matching slot is freed and
    ''' emptied.
    ''' </summary>
    Public Sub ConClear(ByRef ObjectName As String)
        For i As Integer = 0 To ConCount - 1
            If lclConnections(i).Idx <> -32767 Then
                If UCase(lclConnections(i).Con.itemName) = ObjectName Then
                    lclConnections(i).Idx = -32767
                    lclConnections(i).Con = Nothing
                    Exit For
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Fixed at three connections. Every loop over slots in this class relies on it.
    ''' </summary>
    Public ReadOnly Property ConCount() As Integer
        Get
            ConCount = 3
        End Get
    End Property
    ''' <summary>
    ''' True only when all three slots have an end index. Only Idx is checked; Con is not.
    ''' </summary>
    Public ReadOnly Property ConFull() As Boolean
        Get
            ConFull = True
            If lclConnections(0).Idx = -32767 Then ConFull = False : Exit Property
            If lclConnections(1).Idx = -32767 Then ConFull = False : Exit Property
            If lclConnections(2).Idx = -32767 Then ConFull = False : Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Default property, so tee(i) reads or writes the end index of slot i directly.
    ''' </summary>
    Default Public Property ConIndex(ByVal Index As Integer) As Integer
        Get
            ConIndex = lclConnections(Index).Idx
        End Get
        Set(ByVal Value As Integer)
            lclConnections(Index).Idx = Value
        End Set
    End Property
    ''' <summary>
    ''' An index outside 0 to 2 matches no case and returns Nothing.
    ''' </summary>
    Public ReadOnly Property ConName(ByVal Index As Integer) As String
        Get
            ' Connections:
            '   0   Upstream
            '   1   Downstream
            '   2   Branch
            Select Case Index
                Case 0 : ConName = "Upstream"
                Case 1 : ConName = "Downstream"
                Case 2 : ConName = "Branch"
            End Select
        End Get
    End Property
    Public Property ConObject(ByVal Index As Integer) As IUnitOp
        Get
            ConObject = lclConnections(Index).Con
        End Get
        Set(ByVal Value As IUnitOp)
            lclConnections(Index).Con = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the lowest free slot, or -32767 when all three slots are taken.
    ''' </summary>
    Public ReadOnly Property ConFirstFree() As Short
        Get
            ConFirstFree = -32767
            For i As Integer = 0 To ConCount - 1
                If lclConnections(i).Idx = -32767 Then
                    ConFirstFree = i
                    Exit Property
                End If
            Next
        End Get
    End Property
    ''' <summary>
    ''' A slot counts as used purely by its end index, whether or not Con is set.
    ''' </summary>
    Public ReadOnly Property ConUsed(ByVal Index As Integer) As Boolean
        Get
            If lclConnections(Index).Idx = -32767 Then
                ConUsed = False
            Else
                ConUsed = True
            End If
        End Get
    End Property
    Public ReadOnly Property ItemDescription() As String
        Get
            ItemDescription = "Tee"
        End Get
    End Property
    ''' <summary>
    ''' The setter also refreshes lclKey, keeping Key an upper-case copy of the name.
    ''' </summary>
    Public Property itemName() As String
        Get
            itemName = lclItemName
        End Get
        Set(ByVal Value As String)
            lclItemName = Value : lclKey = UCase(Value)
        End Set
    End Property
    Public Property Location() As String
        Get
            Location = lclLocation
        End Get
        Set(ByVal Value As String)
            lclLocation = Value
        End Set
    End Property
    ''' <summary>
    ''' Display name, produced by TrimKey from the stored item name.
    ''' </summary>
    Public ReadOnly Property ViewName() As String
        Get
            ViewName = TrimKey(lclItemName)
        End Get
    End Property
    ''' <summary>
    ''' Each private *_Renamed member implements IUnitOp by reading and writing the same public
    ''' field or property, so both routes see identical values.
    ''' </summary>
    Private Property Analysed_Renamed() As Boolean Implements IUnitOp.Analysed
        Get
            Analysed_Renamed = Analysed
        End Get
        Set(value As Boolean)
            Analysed = value
        End Set
    End Property
    Private ReadOnly Property ConCount_Renamed() As Integer Implements IUnitOp.ConCount
        Get
            ConCount_Renamed = ConCount
        End Get
    End Property

    Private Property ConIndex_Renamed(Index As Integer) As Integer Implements IUnitOp.ConIndex
        Get
            ConIndex_Renamed = ConIndex(Index)
        End Get
        Set(value As Integer)
            lclConnections(Index).Idx = value
        End Set
    End Property

    Private ReadOnly Property ConFirstFree_Renamed() As Short Implements IUnitOp.ConFirstFree
        Get
            ConFirstFree_Renamed = ConFirstFree
        End Get
    End Property

    Private ReadOnly Property ConFull_Renamed() As Boolean Implements IUnitOp.ConFull
        Get
            ConFull_Renamed = ConFull
        End Get
    End Property

    ''' <summary>
    ''' Has no Implements clause, so it is reachable only from inside this class.
    ''' </summary>
    Private ReadOnly Property ConName_Renamed(Index As Integer) As String
        Get
            ConName_Renamed = ConName(Index)
        End Get
    End Property

    Private Property ConObject_Renamed(Index As Integer) As IUnitOp Implements IUnitOp.ConObject
        Get
            ConObject_Renamed = ConObject(Index)
        End Get
        Set(value As IUnitOp)
            lclConnections(Index).Con = value
        End Set
    End Property

    ''' <summary>
    ''' Also has no Implements clause; it only forwards to ConUsed.
    ''' </summary>
    Private ReadOnly Property ConUsed_Renamed(Index As Integer) As Boolean
        Get
            ConUsed_Renamed = ConUsed(Index)
        End Get
    End Property

    Private ReadOnly Property ItemDescription_Renamed() As String Implements IUnitOp.ItemDescription
        Get
            ItemDescription_Renamed = ItemDescription
        End Get
    End Property

    Private Property itemName_Renamed() As String Implements IUnitOp.itemName
        Get
            itemName_Renamed = itemName
        End Get
        Set(value As String)
            ' Writes the backing fields directly, with the same effect as the public itemName
            ' setter.
            lclItemName = value : lclKey = UCase(value)
        End Set
    End Property

    Private Property Location_Renamed() As String Implements IUnitOp.Location
        Get
            Location_Renamed = Location
        End Get
        Set(value As String)
            lclLocation = value
        End Set
    End Property

    Private ReadOnly Property ViewName_Renamed() As String Implements IUnitOp.ViewName
        Get
            ViewName_Renamed = ViewName
        End Get
    End Property

    Private Property TestDone_Renamed() As Boolean Implements IUnitOp.TestDone
        Get
            TestDone_Renamed = TestDone
        End Get
        Set(value As Boolean)
            TestDone = value
        End Set
    End Property

    Private Property CanCalc_Renamed() As Boolean Implements IUnitOp.CanCalc
        Get
            CanCalc_Renamed = CanCalc
        End Get
        Set(value As Boolean)
            CanCalc = value
        End Set
    End Property

    Private Property IsTear_Renamed() As Boolean Implements IUnitOp.IsTear
        Get
            IsTear_Renamed = IsTear
        End Get
        Set(value As Boolean)
            IsTear = value
        End Set
    End Property

    Public Property DoneIter() As Boolean Implements IUnitOp.DoneIter
        Get
        End Get
        Set(value As Boolean)
        End Set
    End Property
    Private Property TearIndex_Renamed() As Integer Implements IUnitOp.TearIndex
        Get
            TearIndex_Renamed = TearIndex
        End Get
        Set(value As Integer)
            TearIndex = value
        End Set
    End Property

    Private Property BalEnd_Renamed() As Integer Implements IUnitOp.BalEnd
        Get
            BalEnd_Renamed = BalEnd
        End Get
        Set(value As Integer)
            BalEnd = value
        End Set
    End Property

    Private Property InEnd_Renamed() As Integer Implements IUnitOp.InEnd
        Get
            InEnd_Renamed = InEnd
        End Get
        Set(value As Integer)
            InEnd = value
        End Set
    End Property

    Private Property TearEnd_Renamed() As Integer Implements IUnitOp.TearEnd
        Get
            TearEnd_Renamed = TearEnd
        End Get
        Set(value As Integer)
            TearEnd = value
        End Set
    End Property

    Private Property Error_Renamed_Renamed() As Double Implements IUnitOp.Error_Renamed
        Get
            Error_Renamed_Renamed = Error_Renamed
        End Get
        Set(value As Double)
            Error_Renamed = value
        End Set
    End Property

    Private Property TearFactor_Renamed() As Double Implements IUnitOp.TearFactor
        Get
            TearFactor_Renamed = TearFactor
        End Get
        Set(value As Double)
            TearFactor = value
        End Set
    End Property

    Private Property PresBody_Renamed() As Double Implements IUnitOp.PresBody
        Get
            PresBody_Renamed = PresBody
        End Get
        Set(value As Double)
            PresBody = value
        End Set
    End Property

    Private Property DenBody_Renamed() As Double Implements IUnitOp.DenBody
        Get
            DenBody_Renamed = DenBody
        End Get
        Set(value As Double)
            DenBody = value
        End Set
    End Property

    Private Property VelBody_Renamed() As Double Implements IUnitOp.VelBody
        Get
            VelBody_Renamed = VelBody
        End Get
        Set(value As Double)
            VelBody = value
        End Set
    End Property

    Private Property SonicBody_Renamed() As Double Implements IUnitOp.SonicBody
        Get
            SonicBody_Renamed = SonicBody
        End Get
        Set(value As Double)
            SonicBody = value
        End Set
    End Property

    Private Property AnalysisDir_Renamed() As Short Implements IUnitOp.AnalysisDir
        Get
            AnalysisDir_Renamed = AnalysisDir
        End Get
        Set(value As Short)
            AnalysisDir = value
        End Set
    End Property

    Private Property CannotTear_Renamed() As Short Implements IUnitOp.CannotTear
        Get
            CannotTear_Renamed = CannotTear
        End Get
        Set(value As Short)
            CannotTear = value
        End Set
    End Property

    Public ReadOnly Property Key() As String
        Get
            Key = lclKey
        End Get
    End Property

    Private ReadOnly Property Key_Renamed() As String Implements IUnitOp.Key
        Get
            On Error Resume Next

            Key_Renamed = lclKey
        End Get
    End Property

    Private Property HasPressure_Renamed() As Boolean Implements IUnitOp.HasPressure
        Get
            On Error Resume Next

            HasPressure_Renamed = HasPressure
        End Get
        Set(value As Boolean)
            On Error Resume Next

            HasPressure = value
        End Set
    End Property

    Private Property Seq_Renamed() As Integer Implements IUnitOp.Seq
        Get
            On Error Resume Next

            Seq_Renamed = Seq
        End Get
        Set(value As Integer)
            On Error Resume Next

            Seq = value
        End Set
    End Property
    ''' <summary>
    ''' Per-slot name text stored in the connection record. The interface version below reads and
    ''' writes the same field.
    ''' </summary>
    Public Property TempConName(ByVal Index As Integer) As String
        Get
            TempConName = lclConnections(Index).TempName
        End Get
        Set(ByVal Value As String)
            lclConnections(Index).TempName = Value
        End Set
    End Property

    Private Property TempConName_Renamed(ByVal Index As Integer) As String Implements IUnitOp.TempConName
        Get
            TempConName_Renamed = lclConnections(Index).TempName
        End Get
        Set(ByVal value As String)
            lclConnections(Index).TempName = value
        End Set
    End Property

    Public Property SegRes() As clsSegRes Implements IUnitOp.SegRes
        Get
        End Get
        Set(value As clsSegRes)
        End Set
    End Property

    Private Property SeqNode_Renamed() As Integer Implements IUnitOp.SeqNode
        Get
            On Error Resume Next

            SeqNode_Renamed = SeqNode
        End Get
        Set(value As Integer)
            On Error Resume Next

            SeqNode = value
        End Set
    End Property

    ''' <summary>
    ''' Always reads -1, and any value written is discarded.
    ''' </summary>
    Private Property IUnitOp_VleMethod() As Integer Implements IUnitOp.VleMethod
        Get
            IUnitOp_VleMethod = -1
        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Property FlowPath() As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath
        Get
        End Get
        Set(value As Dictionary(Of String, IUnitOp))
        End Set
    End Property

    Public Property SourceData() As clsSourceData Implements IUnitOp.SourceData
        Get
        End Get
        Set(value As clsSourceData)
        End Set
    End Property

    Public Property UseClass() As Short Implements IUnitOp.UseClass
        Get
        End Get
        Set(value As Short)
        End Set
    End Property

    Public Property Elevation() As Double Implements IUnitOp.Elevation
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property Internal() As Double Implements IUnitOp.Internal
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property Thickness() As Double Implements IUnitOp.Thickness
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property Kmultiply() As Double Implements IUnitOp.Kmultiply
        Get
        End Get
        Set(value As Double)
        End Set
    End Property
    Public Property Koffset() As Double Implements IUnitOp.Koffset
        Get
        End Get
        Set(value As Double)
        End Set
    End Property
    Public Property Length() As Double Implements IUnitOp.Length
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property Roughness() As Double Implements IUnitOp.Roughness
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property Material() As Short Implements IUnitOp.Material
        Get
        End Get
        Set(value As Short)
        End Set
    End Property

    Public Property Nominal() As String Implements IUnitOp.Nominal
        Get
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property Schedule() As String Implements IUnitOp.Schedule
        Get
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property Diameter() As Double Implements IUnitOp.Diameter
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property ValveArea() As Double Implements IUnitOp.ValveArea
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property ValveCount() As Short Implements IUnitOp.ValveCount
        Get
        End Get
        Set(value As Short)
        End Set
    End Property

    Public Property Orifice() As String Implements IUnitOp.Orifice
        Get
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property MechPres() As Double Implements IUnitOp.MechPres
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property MAWP() As Double Implements IUnitOp.MAWP
        Get
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Property ValveType() As Short Implements IUnitOp.ValveType
        Get
        End Get
        Set(value As Short)
        End Set
    End Property

    Private Property SeqList_Renamed() As Short Implements IUnitOp.SeqList
        Get
            SeqList_Renamed = SeqList
        End Get
        Set(value As Short)
            SeqList = value
        End Set
    End Property

    ''' <summary>
    ''' Backing field for SPLDone.
    ''' </summary>
    Dim lclSPLDone As Boolean
	Public Property SPLDone() As Boolean Implements IUnitOp.SPLDone
		Get
			SPLDone = lclSPLDone
		End Get
		Set(ByVal value As Boolean)
			lclSPLDone = value
		End Set
	End Property
	''' <summary>
	''' CShort(True) gives -1 and CBool treats any nonzero value as True. Writing 1 therefore reads
	''' back as -1, and writing 0 reads back as 0.
	''' </summary>
	Public Property BalanceLoopDone() As Short Implements IUnitOp.BalanceLoopDone
		Get
			BalanceLoopDone = CShort(BlDone)
		End Get
		Set(ByVal Value As Short)
			BlDone = CBool(Value)
		End Set
	End Property

    Private Property CanSize_Renamed() As Boolean Implements IUnitOp.CanSize
        Get
            CanSize_Renamed = CanSize
        End Get
        Set(value As Boolean)
            CanSize = value
        End Set
    End Property
    Public Property Angle() As Short
        Get
            Angle = lclAngle
        End Get
        Set(ByVal Value As Short)
            lclAngle = Value
        End Set
    End Property
    Public Property Ignored() As Short
        Get
            Ignored = lclIgnored
        End Get
        Set(ByVal Value As Short)
            lclIgnored = Value
        End Set
    End Property
    Public Property ChokeMethod() As Integer
        Get
            ChokeMethod = lclChokeMethod
        End Get
        Set(ByVal Value As Integer)
            lclChokeMethod = Value
        End Set
    End Property
    Public Property LossMethod() As Short
        Get
            LossMethod = lclLossMethod
        End Get
        Set(ByVal Value As Short)
            lclLossMethod = Value
        End Set
    End Property
    Public Property MillerExtrapolate() As Short
        Get
            MillerExtrapolate = lclMillerExtrapolate
        End Get
        Set(ByVal Value As Short)
            lclMillerExtrapolate = Value
        End Set
    End Property
    Public Property Orientation() As Short
        Get
            Orientation = lclOrientation
        End Get
        Set(ByVal Value As Short)
            lclOrientation = Value
        End Set
    End Property

    Public Property Separate() As Short
        Get
            Separate = lclSeparate
        End Get
        Set(ByVal Value As Short)
            lclSeparate = Value
        End Set
    End Property

    Public Property PartialBody() As Short
        Get
            PartialBody = lclPartialBody
        End Get
        Set(ByVal Value As Short)
            lclPartialBody = Value
        End Set
    End Property

    Public Property ConnectorIfIncomplete() As Short
        Get
            ConnectorIfIncomplete = lclConnectorIfIncomplete
        End Get
        Set(ByVal Value As Short)
            lclConnectorIfIncomplete = Value
        End Set
    End Property
    Public Property BodyMatches() As Integer
        Get
            BodyMatches = lclBodyMatches
        End Get
        Set(ByVal Value As Integer)
            lclBodyMatches = Value
        End Set
    End Property
    ''' <summary>
    ''' Passes the connection array itself to modIface.ConSet, so the module writes the slot entries
    ''' directly.
    ''' </summary>
    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    ''' <summary>
    ''' Hands the name, the slot count and the connection array to modIface.ConKill.
    ''' </summary>
    Sub ConKill(ByRef Name As String)
        modIface.ConKill(Name, ConCount, lclConnections)
    End Sub
    ''' <summary>
    ''' Sets only the connected object and leaves the slot's end index as it was.
    ''' </summary>
    Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)
        If obj Is Nothing Then
            lclConnections(idx).Con = Nothing
        Else
            lclConnections(idx).Con = obj
        End If
    End Sub

    ''' <summary>
    ''' Looks up each connected object through Pipes.OnKey and reads TestFlow(0). It returns how
    ''' many of these are known. KnownPipe gets the first known slot and UnknownPipe the first
    ''' unknown slot, and either stays -32767 if there is none. For example, slots 0 known, 1
    ''' unknown and 2 known give 2, KnownPipe 0 and UnknownPipe 1.
    ''' </summary>
    Public Function FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer
        Dim PipeCount As Integer
        KnownPipe = -32767
        UnknownPipe = -32767
        PipeCount = 0
        For i As Integer = 0 To ConCount - 1
            If Not lclConnections(i).Con Is Nothing Then

                If Pipes.OnKey(lclConnections(i).Con.Key).SegRes.TestFlow(0) <> -32767.0# Then
                    If KnownPipe = -32767 Then KnownPipe = i
                    PipeCount = PipeCount + 1
                Else
                    If UnknownPipe = -32767 Then UnknownPipe = i
                End If
            End If
        Next
        FlowKnown = PipeCount
    End Function
    ''' <summary>
    ''' Identifies this unit as a tee to the solver.
    ''' </summary>
    Public Function ItemType() As Integer
        ItemType = ObjectTypeConstants.objTee
    End Function
    ''' <summary>
    ''' Runs the pressure step for the node. Errors are skipped by Resume Next. The result is False
    ''' only when the chosen calculation returns -32767 into Error_Renamed.
    ''' </summary>
    Public Function Pressure() As Boolean
        On Error Resume Next

        Dim ItemNames As Collection
        Dim FlowDir As Collection
        Dim CalcDone As Collection
        Dim Que As Collection
        Dim s As Short

        Dim BodyDia As Double

        s = 0
        StatusUpdate(s, "P : " & ViewName)
        ' Clears the choke flag recorded under this tee's display name before the new calculation
        ' can set it again.
        Solver.GetChokeStatusTracker().SetChoke(ViewName, False)

        PressureAnalyse(ItemNames, FlowDir, CalcDone, Que)
        ' Computed once here and passed to whichever calculation branch runs.
        BodyDia = BodyDiameter()
        ' PressureAnalyse fills ItemNames with the inlets and CalcDone with the outlets. At least as
        ' many inlets as outlets, one in and one out included, selects the mixer path. Otherwise
        ' the tee path runs and the node is queued on the tear list when one exists.
        If ItemNames.Count >= CalcDone.Count Then
            Error_Renamed = PressureCalcMixer(ItemNames, FlowDir, CalcDone, Que, BodyDia)
        Else
            Error_Renamed = PressureCalcTee(ItemNames, FlowDir, CalcDone, Que, BodyDia)
            If Not Solver.TearNodeList Is Nothing Then
                Solver.TearNodeList.Add(Me, Nothing, Nothing, Nothing)
            End If
        End If
        ' Releases the four collections that PressureAnalyse filled.
        ItemNames = Nothing
        FlowDir = Nothing
        CalcDone = Nothing
        Que = Nothing
        Pressure = True
        If Error_Renamed = -32767 Then Pressure = False
    End Function
    ''' <summary>
    ''' Copies settings and the whole connection table from another tee. The slots end up pointing
    ''' at the same connected objects as the source tee. Results, CannotTear and
    ''' CustomAIVAttenuation are not copied.
    ''' </summary>
    Public Sub Copy(ByRef From As clsTee)

        With From
            Angle = .Angle
            ChokeMethod = .ChokeMethod
            For i As Integer = 0 To 2
                lclConnections(i).Con = .ConObject(i)
                lclConnections(i).Idx = .ConIndex(i)
            Next i
            itemName = .itemName
            Ignored = .Ignored
            LossMethod = .LossMethod
            MillerExtrapolate = .MillerExtrapolate
            ' Writes the field directly, bypassing the Location property.
            lclLocation = .Location
            Orientation = .Orientation
            Separate = .Separate
            BodyMatches = .BodyMatches
            TwoPhase = .TwoPhase
            Incomp = .Incomp
            IncompTran = .IncompTran
            Isothermal = .Isothermal
            PartialBody = .PartialBody
            ConnectorIfIncomplete = .ConnectorIfIncomplete
        End With

    End Sub
    ''' <summary>
    ''' Hands this object to DestroyObject and ignores any error raised there.
    ''' </summary>
    Public Sub Destroy()
        On Error Resume Next
        DestroyObject(Me)
    End Sub
    ''' <summary>
    ''' Convergence test for the balance loop, using this tee's BalEnd and TearEnd.
    ''' </summary>
    Public Function TestBalanceConvergant() As Boolean
        Return MultiTestBalance(Me, BalEnd, TearEnd)
    End Function
    ''' <summary>
    ''' Finds the first slot whose pipe has a known pressure at its connected end. That pressure is
    ''' then written to the connected ends of the other two pipes, which are found again through
    ''' Pipes.OnKey.
    ''' </summary>
    Public Sub TestPressure()
        Dim OtherConnectors(1) As Integer
        Dim idx As Integer
        Dim j As Integer
        Dim Ptest As Double
        Dim SrcPipe As clsPipe
        idx = 0
        Do
            SrcPipe = lclConnections(idx).Con
            If Not SrcPipe Is Nothing Then
                If SrcPipe.SegRes.PresProp(lclConnections(idx).Idx) <> -32767 Then j = idx : Exit Do
            End If
            idx = idx + 1
        Loop While idx <= 2
        ' Picks the two slots other than j. For example, j = 1 gives slots 0 and 2.
        If j = 0 Then OtherConnectors(0) = 1 : OtherConnectors(1) = 2
        If j = 1 Then OtherConnectors(0) = 0 : OtherConnectors(1) = 2
        If j = 2 Then OtherConnectors(0) = 0 : OtherConnectors(1) = 1

        Ptest = Pipes.OnKey(lclConnections(j).Con.Key).SegRes.PresProp(CShort(lclConnections(j).Idx))
        For idx = 0 To 1

            SrcPipe = lclConnections(OtherConnectors(idx)).Con
            If Not SrcPipe Is Nothing Then
                SrcPipe = Pipes.OnKey(lclConnections(OtherConnectors(idx)).Con.Key)
                SrcPipe.SegRes.PresProp(CShort(lclConnections(OtherConnectors(idx)).Idx)) = Ptest
            End If
        Next idx
    End Sub
    ''' <summary>
    ''' Counts the connected pipes that can be calculated (PipeCount) and those whose connected-end
    ''' TestFlow is known (FlowCount). idx_UK records the last calculable pipe that has no flow.
    ''' Work continues only when exactly one calculable pipe lacks a flow.
    ''' </summary>
    Public Function TestBalanceLoop() As Short
        Dim PipeCount As Integer
        Dim FlowCount As Integer
        Dim TG As Double
        Dim sgn As Double
        Dim UnknDir As Integer
        Dim CanCalcCount As Integer
        Dim idx As Integer
        Dim jdx As Integer
        Dim idx_UK As Integer
        Dim CheckVal As Double
        Dim SrcPipe As clsPipe
        Dim DestPipe As clsPipe
        Dim CnIdx As Integer

        'Returns 1 if the Testflows from
        'this object can be calculated and
        'Returns 2 if the Testflows from
        'another object must be calculated befor
        'this one can be done.
        '
        'This is as far down the pipe as we can get
        '
        'initialise
        TestBalanceLoop = 0


        idx = 0
        PipeCount = 0
        FlowCount = 0
        Do
            If Not lclConnections(idx).Con Is Nothing Then
                SrcPipe = lclConnections(idx).Con
                If SrcPipe.CanCalc = True Then PipeCount = PipeCount + 1
                ' In this single-line If, the Else If is nested, so idx_UK is set only for a pipe
                ' whose flow is unknown and whose CanCalc is True.
                If SrcPipe.SegRes.TestFlow(lclConnections(idx).Idx) <> -32767.0# Then FlowCount = FlowCount + 1 Else If SrcPipe.CanCalc = True Then idx_UK = idx
            End If
            idx = idx + 1
        Loop While (idx <= 2)
        'Check if we can write an testflow for the moment

        If FlowCount <> PipeCount - 1 Then Return TestBalanceLoop
        'This is the only connection without a flow

        'it can now be calculated
        TestBalanceLoop = 1
        ' TG sums the known flows. A flow is added when its end index differs from the unknown
        ' pipe's end index and subtracted when it matches. -32768 entries are left out. For
        ' example, with the unknown pipe on end 0, a flow of 5 on end 1 and a flow of 2 on end 0
        ' give TG = 5 - 2 = 3.
        TG = 0
        idx = 0
        Do
            If Not lclConnections(idx).Con Is Nothing Then
                SrcPipe = lclConnections(idx).Con
                'dont check the unknown flow
                If idx <> idx_UK Then
                    DestPipe = SrcPipe
                    CnIdx = lclConnections(idx).Idx
                    If DestPipe.SegRes.TestFlow(CShort(CnIdx)) <> -32767.0# Then
                        sgn = 1
                        If lclConnections(idx_UK).Idx = CnIdx Then sgn = -1
                        If DestPipe.SegRes.TestFlow(CShort(CnIdx)) <> -32768.0# And DestPipe.SegRes.TestFlow(CShort(CnIdx)) <> -32767.0# Then TG = TG + sgn * DestPipe.SegRes.TestFlow(CShort(CnIdx))
                        ' When both the tee and the pipe are tears and the flow sign at that end
                        ' matches the tested case, the pipe is marked NoErase. The sum then stops
                        ' early, so the remaining slots are not added.
                        If IsTear And DestPipe.IsTear Then
                            If CnIdx = 0 And DestPipe.SegRes.TestFlow(CShort(CnIdx)) < 0 Then DestPipe.NoErase = True : Exit Do
                            If CnIdx = 1 And DestPipe.SegRes.TestFlow(CShort(CnIdx)) >= 0 Then DestPipe.NoErase = True : Exit Do

                        End If
                    End If
                    DestPipe = Nothing
                End If
            End If
            idx = idx + 1
        Loop While (idx <= 2)
        ' A zero sum is replaced by 1e-9, so the written flow is never exactly zero.
        If TG = 0 Then TG = 0.000000001
        'Set the flow
        SrcPipe = lclConnections(idx_UK).Con
        ' The result goes both into the unknown pipe's end TestFlow and into its MolarFlow.
        With SrcPipe.SegRes
            .TestFlow(CShort(lclConnections(idx_UK).Idx)) = TG
            .MolarFlow = TG
        End With
        'Do We know which we nodes are in Series?
        'Check Dir in
        istee = False
        ' istee is decided only when all three slots carry numeric flows. It counts the slots
        ' whose end 0 flow is positive or whose end 1 flow is negative, and istee is True when
        ' exactly two slots qualify.
        UnknDir = 0
        CanCalcCount = 0
        For idx = 0 To ConCount - 1
            SrcPipe = lclConnections(idx).Con
            If Not SrcPipe Is Nothing Then
                With SrcPipe.SegRes
                    CnIdx = lclConnections(idx).Idx
                    If .TestFlow(CShort(CnIdx)) <> -32767.0# And .TestFlow(CShort(CnIdx)) <> -32768.0# Then CanCalcCount = CanCalcCount + 1
                End With
            End If
        Next
        If CanCalcCount = 3 Then
            For idx = 0 To 2
                With lclConnections(idx)
                    SrcPipe = .Con
                    If .Idx = 0 And SrcPipe.SegRes.TestFlow(CShort(.Idx)) > 0 Then
                        UnknDir = UnknDir + 1
                    ElseIf .Idx = 1 And SrcPipe.SegRes.TestFlow(CShort(.Idx)) < 0 And SrcPipe.SegRes.TestFlow(CShort(.Idx)) <> -32767.0# Then
                        UnknDir = UnknDir + 1
                    End If

                End With
            Next
        End If

        If UnknDir = 2 Then
            istee = True

        End If

    End Function
    ''' <summary>
    ''' Tries to place this tee into Solver.AllSeq. It returns at once if the tee is already
    ''' Analysed.
    ''' </summary>
    Public Sub AddToAnalysis(ByRef AllowTee As Boolean)

        'Try each way until you can't go any further
        'If you meet the end, good
        'if you meet another tee, return
        'If we reach a flow with seperator, good too

        'Must find out here if the two conneted paths are
        'Both Pipes Good or One Good and One Unknown


        Dim PipeGood As Boolean
        Dim UnknPipeCount As Integer
        Dim KnownPipeCount As Integer
        Dim idx As Integer
        Dim jdx As Integer
        Dim TotConnectedPipes As Integer
        Dim SrcPipe As clsPipe
        Dim seqCnt As Integer
        If Analysed Then Exit Sub

        TotConnectedPipes = 0
        KnownPipeCount = 0
        UnknPipeCount = 0
        ' The count is taken once, before this tee can add itself. Solver.AllSeq is indexed from
        ' 1.
        seqCnt = Solver.AllSeq.Count
        For idx = 0 To ConCount - 1
            SrcPipe = lclConnections(idx).Con
            If Not SrcPipe Is Nothing Then
                'Node Connection
                TotConnectedPipes = TotConnectedPipes + 1
                ' With AllowTee, an analysed pipe counts as known only if that same object is
                ' found in Solver.AllSeq. Without AllowTee, being analysed is enough.
                PipeGood = SrcPipe.Analysed
                If PipeGood Then
                    If AllowTee Then
                        For jdx = 1 To seqCnt
                            If Solver.AllSeq.Item(jdx) Is SrcPipe Then KnownPipeCount = KnownPipeCount + 1 : Exit For

                        Next jdx
                    Else
                        KnownPipeCount = KnownPipeCount + 1
                    End If
                End If
                If Not PipeGood Then UnknPipeCount = UnknPipeCount + 1
            End If
        Next idx

        ' AllowTee requires all three slots connected and exactly one known pipe. For example, 3
        ' connected with 1 in AllSeq is accepted, while 3 connected with 2 in AllSeq is not.
        If AllowTee Then
            If TotConnectedPipes = 3 Then
                If KnownPipeCount = 1 Then 'good
                    Analysed = True
                    'add to the group ..but before the other end- curious
                    Solver.AllSeq.Add(Me)
                    'remove it from the list of possible tees
                    Solver.posnodes.Remove(lclItemName)
                Else

                End If

            End If
        Else 'So not allow a tee
            ' Without AllowTee, two or three connections are accepted when exactly one is
            ' analysed. For example, with 3 connected and 2 not analysed, UnknPipeCount = 2 = 3 -
            ' 1, so the tee is accepted. Acceptance removes the tee from posnodes using the item
            ' name as entered, not lclKey.
            If TotConnectedPipes = 3 Or TotConnectedPipes = 2 Then 'Its a possible start or 2 way seperator
                If UnknPipeCount = TotConnectedPipes - 1 Then 'Only One Unknown and maybe branch
                    Analysed = True
                    Solver.AllSeq.Add(Me)
                    Solver.posnodes.Remove(lclItemName)
                Else

                End If
            Else

            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True only for a tee that is not ignored, has all three slots connected, and has
    ''' exactly one known TestFlow that is not -32768. In that case IdxK is the known slot, and
    ''' IdxU1 and IdxU2 are the two unknown slots.
    ''' </summary>
    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean
        Dim TeePipeCount As Integer
        Dim TeeFlowCount As Integer
        Dim PFlow As Integer
        Dim PSeg As clsSegRes
        Dim Flw As Double
        Dim sp As clsPipe
        TearStatus = False

        If Me.Ignored Then Exit Function
        For idx As Integer = 0 To 2
            If lclConnections(idx).Con Is Nothing Then
                Exit Function
            End If
        Next

        TeePipeCount = 0
        TeeFlowCount = 0
        For idx As Integer = 0 To 2
            With lclConnections(idx)
                sp = .Con
                ' PFlow first holds the slot with the known flow. Later it is reused to hold each
                ' slot's end index.
                If sp.SegRes.TestFlow(.Idx) <> -32767.0# Then TeePipeCount = TeePipeCount + 1 : PFlow = idx
            End With
        Next

        If TeePipeCount <> 1 Then Exit Function
        With lclConnections(PFlow)
            sp = .Con
            If sp.SegRes.TestFlow(.Idx) = -32768.0# Then Exit Function
        End With

        IdxU1 = -32767
        ' For a known slot 1 the loop gives IdxK = 1, IdxU1 = 0 and IdxU2 = 2. IdxU2 briefly
        ' equals IdxU1 on the first unknown slot and is then overwritten by the second one.
        For idx As Integer = 0 To 2
            With lclConnections(idx)
                PFlow = .Idx
                sp = .Con
                PSeg = sp.SegRes
                Flw = PSeg.TestFlow(PFlow)
                If Flw <> -32767.0# Then IdxK = idx
                If IdxU1 = -32767 And Flw = -32767.0# Then IdxU1 = idx
                If IdxU1 <> -32767 And Flw = -32767.0# Then IdxU2 = idx
            End With
        Next

        TearStatus = True

    End Function
    ''' <summary>
    ''' Shows a "B : " status line, runs the balance routine chosen by Solver.LoopWithSeparators,
    ''' and then clears the status line. Any error resumes at the statement after the one that
    ''' failed.
    ''' </summary>
    Public Function Balance(ByRef LoopSys As Boolean) As Short
        On Error GoTo L0
        Dim s As Short
        s = 0
        StatusUpdate(s, "B : " & ViewName)

        If Solver.LoopWithSeparators Then
            Balance = BalanceWithLoopedSeparators()
        Else
            Balance = BalanceNormal(LoopSys)
        End If
        s = 0
        StatusUpdate(s, "")


        Exit Function
L0:     Resume Next
    End Function

    ''' <summary>
    ''' The IUnitOp methods below forward to the public methods of the same name, so interface calls
    ''' behave exactly like direct calls.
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

    Public Sub clsUnitOp_ConSet(Index As Integer, ByRef Item As IUnitOp, ItemIndex As Integer) Implements IUnitOp.ConSet
        ConSet(Index, Item, ItemIndex)
    End Sub

    Public Sub clsUnitOp_ConSetObject(idx As Integer, ByRef obj As IUnitOp) Implements IUnitOp.ConSetObject
        ConSetObject(idx, obj)
    End Sub

    Public Sub clsUnitOp_Destroy() Implements IUnitOp.Destroy
        Destroy()
    End Sub

    Private Function clsUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
        clsUnitOp_FlowKnown = FlowKnown(UnknownPipe, KnownPipe)
    End Function

    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        clsUnitOp_ItemType = ItemType()
    End Function

    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        clsUnitOp_Pressure = Pressure()
    End Function

    Public Function clsUnitOp_TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
        clsUnitOp_TearStatus = TearStatus(IdxK, IdxU1, IdxU2)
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

    ''' <summary>
    ''' Exposes the Ignored setting through the interface as a function.
    ''' </summary>
    Public Function clsUnitOp_Ignored() As Short Implements IUnitOp.Ignored
        clsUnitOp_Ignored = Ignored
    End Function

    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        clsUnitOp_Balance = Balance(LoopFlag)
    End Function


    ''' <summary>
    ''' Set to the -32767 marker by the constructor. SetNoTouch and Copy leave it unchanged.
    ''' </summary>
    Public CustomAIVAttenuation As Double

End Class
