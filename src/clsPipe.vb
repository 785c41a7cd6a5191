' Models one pipe segment as a two-ended unit operation in a network solver. It holds geometry,
' material, fitting and heat-transfer settings, two connection slots (0 upstream, 1 downstream)
' and a clsSegRes of per-end results. TestBalanceConvergant or TestBalanceLoop fix the flow
' direction and set BalEnd. Balance or BalanceLoop then carry composition and enthalpy to the
' outlet through CarryStream, and Pressure works back from the pressure at BalEnd. MachNo, RhoV2,
' Noise and CalculateSPL post derived values. The element arrays shared by CarryStream,
' SurroundingsProfile, BalanceFunction and Pressure are sized by PreCalculate and InitPseg.
Option Strict Off
Option Explicit On

Partial Public Class clsPipe
	Implements IUnitOp

	''' <summary>
	''' Copied into lclVersion by the constructor.
	''' </summary>
	Private Const Ver As Integer = 7

	Private lclVersion As Integer

	''' <summary>
	''' Two connection slots; ConName calls index 0 "Upstream" and 1 "Downstream". An Idx of -32767
	''' marks a slot as not yet connected, which is what ConFull tests.
	''' </summary>
	Private lclConnections(1) As tObjConn

	''' <summary>
	''' Upper-case copy of the item name, refreshed by both itemName setters. Dispose uses it as the
	''' key when removing this pipe from Pipes.Pipes.
	''' </summary>
	Dim lclKey As String

	Public AmbientTemperature As Double

	''' <summary>
	''' End index (0 or 1) at which Pressure starts: it reads the known pressure there and writes
	''' the computed pressure at 1 - BalEnd. TestBalanceConvergant, TestBalanceLoop, Balance and
	''' BalanceLoop all move it, and Balance makes it the outlet end.
	''' </summary>
	Public BalEnd As Integer

	Public CalcStatus As Short

	Public CanCalc As Boolean


	Public DamperProperties As Double

	''' <summary>
	''' CarryStream multiplies this by 1000000 to get watts when the duty mode is chosen.
	''' </summary>
	Public Duty As Double 'MW

	''' <summary>
	''' Number of calculation elements; -32767 makes Pressure, CarryStream, PreCalculate and
	''' InitPseg use Solver.Elements instead.
	''' </summary>
	Public Elements As Short

	Public ElementsForQ As Short

	Public Elevation As Double

	''' <summary>
	''' Holds clsFitting objects; Copy rebuilds it item by item rather than sharing the source
	''' collection.
	''' </summary>
	Public Fittings As Collection

	Public FittingRoughness As Double

	Public FrictionFactor As Integer

	Public PayneCorrForBB As Integer

	''' <summary>
	''' CarryStream only tests whether this is above zero; the heat mode itself is picked from
	''' OutletTemp and Duty.
	''' </summary>
	Public HeatTransfer As Short 'adiabatic, constant Q, constant Temp, UA, custom

	Public ExternalMedium As Short

	Public RadiativeExternal As Short

	Public Horizontal As Integer

	''' <summary>
	''' A value of 1 makes TestPressure return at once. TestBalanceConvergant marks both test flows
	''' -32768, unless gblCannotIgnore is set.
	''' </summary>
	Public Ignored As Short

	Public Inclined As Integer

	Dim lclInsName As String

	Public InsThickness As Double

	Public InsConductivity As Double

	Dim lclItemName As String 'name of unit operation

	''' <summary>
	''' Internal diameter in mm. Pressure divides it by 25.4 to pass inches, and SurroundingsProfile
	''' divides it by 1000 to get metres.
	''' </summary>
	Public Internal As Double

	Public Klocked As Boolean 'True if K is manually set

	Public Kmultiply As Double 'the parameter Kmultiply

	Public Koffset As Double 'the parameter Koffset

	''' <summary>
	''' Pressure sets this to 0 before it tests it, so each Pressure call passes Koffset and
	''' Kmultiply on as the K terms.
	''' </summary>
	Public Kusing As Short 'True if an externally calculated K and L is used (from fitting)

	Public Length As Double

	''' <summary>
	''' -32767 means not set. Pressure then falls back to Solver.LengthMultiplier, and
	''' SetEquationCoefficients falls back to 1.
	''' </summary>
	Public Lmultiply As Double 'Equivalent length multiplier

	Dim lclLocation As String

	Public Material As Short

	Dim lclNominal As String

	Dim lclSchedule As String

	''' <summary>
	''' When set, and heat transfer is enabled, CarryStream PT-flashes the outlet at this
	''' temperature and derives the duty from it.
	''' </summary>
	Public OutletTemp As Double 'C
	Public Roughness As Double

	Public ThermalCond As Double

	''' <summary>
	''' Public field behind the SegRes property; AddToScenarios repoints it at the result object it
	''' adds for the current scenario.
	''' </summary>
	Public lclSegres As clsSegRes 'local segment results from calculations including friction

	Public SizeMe As Short

	Public SizeMeBuffer As Short

	''' <summary>
	''' With Solver.RatedFlow = 1, a value of 1 makes Pressure and RhoV2 use RatedFlow in place of
	''' MassFlow.
	''' </summary>
	Public TailPipe As Short

	Public Thickness As Double

	''' <summary>
	''' Index of this pipe's equation and variable in the linear system that SetEquationCoefficients
	''' fills.
	''' </summary>
	Public Seq As Integer
	''' <summary>
	''' Variable index used by SetPartialEquationCoefficients for the fixed test-flow equation.
	''' </summary>
	Public SeqNode As Integer

	Public UseClass As Short

	Public Vertical As Integer

	Public lclVleMethod As Integer
	Public WindSpeed As Double

	Public Emissivity As Double

	''' <summary>
	''' -32767 makes CalculateSPL use a length-over-diameter loss; any other value is subtracted
	''' directly from the starting SPL.
	''' </summary>
	Public CustomAIVAttenuation As Double

	Public trynottotear As Short

	Public MaxPres As Double

	Public MinIntDiam As Double

	Public CorFac As Double

	Public LimitReached As Boolean

	Public SourceProbs As Integer

	Public Analysed As Boolean 'for tears
	Public TestDone As Boolean

	Public IsTear As Boolean 'for tears
	Public istee As Boolean 'True if composite of multiple connecting pipes
	Public NoErase As Boolean

	''' <summary>
	''' Set by Pressure when any element's pressure differs from its upstream node by more than 10
	''' percent.
	''' </summary>
	Public HighDp As Boolean

	''' <summary>
	''' Set by Pressure when Orient is 2, the acceleration drop exceeds four times the friction drop
	''' and Elevation is negative.
	''' </summary>
	Public OddDp As Boolean

	Public CollectionIndex As Short
	Public AnalysisDir As Short

	Public HasPressure As Boolean

	Public SeqList As Short
	Private BlDone As Boolean 'True if the balance has passed through once
	Public CanSize As Boolean
	Public IgnoreHeadRecovery As Short

	''' <summary>
	''' One entry per end, read and written through the default lastPresError property.
	''' </summary>
	Private lcllastPresError(1) As Double

	Public Enum extMedium
		extMediumAir = 0
		extMediumSeaWater = 1
	End Enum

	''' <summary>
	''' Wrapper that points back to this pipe through PipeRef; Dispose clears both directions of the
	''' reference.
	''' </summary>
	Public Pipe As IPipe

	''' <summary>
	''' GuessFlow and GuessMw feed the slope that SetEquationCoefficients computes for this pipe's
	''' flow variable.
	''' </summary>
	Public GuessFlow As Double 'for detecting zeroes in Jacobians
	Public GuessMw As Double 'for detecting zeroes in Jacobians

	''' <summary>
	''' Passed through unchanged to NewTwoPhaseDp.
	''' </summary>
	Public Bouncer As Short

	Public TearLocked As Boolean

	''' <summary>
	''' Node pressures 0..n for n elements; Pressure anchors node n at the known pressure at BalEnd.
	''' </summary>
	Dim Pseg() As Double
	Dim mole() As Double
	''' <summary>
	''' Per-element pressure differences, n entries; Pressure uses them to carry the previous
	''' profile shape over to a new end pressure.
	''' </summary>
	Dim Dp() As Double
	Dim Stags() As Double
	Dim Temps() As Double
	Dim Vels() As Double
	Dim Enths() As Double
	Dim Qualities() As Double
	Dim Kinetics() As Double
	Dim Densities() As Double
	Dim Viscosities() As Double
	Dim ThermConds() As Double
	Dim HeatCaps() As Double

	''' <summary>
	''' Inside heat-transfer coefficient at each node. BalanceFunction averages the current node's
	''' value with the previous node's.
	''' </summary>
	Dim HtcInts() As Double

	Private lclSPLDone As Boolean

	''' <summary>
	''' Fills defaults for a new pipe. On Error Resume Next lets construction finish even when a
	''' Preferences read fails; Material then stays 0 and the first branch of each material test is
	''' taken.
	''' </summary>
	Private Sub Class_Initialize_Renamed()
		On Error Resume Next

		Pipe = New IPipe
		Pipe.PipeRef = Me

		lclVersion = Ver

		Fittings = New Collection

		lclSegres = New clsSegRes

		' Both slots start unconnected, so ConFull is False until ConSet or ConIndex gives each
		' slot an index.
		lclConnections(0).Idx = -32767
		lclConnections(1).Idx = -32767

		' Assigning through the property rather than the field keeps lclKey in step with
		' lclItemName.
		itemName = "" ' just to create a new key
		lclSegres.itemName = lclItemName
		lclLocation = Nothing

		Ignored = 0

		TailPipe = 0

		Length = 0
		Elevation = 0

		' Material 0 takes the first value in each of the following pairs (roughness, wall
		' conductivity, schedule, internal diameter, wall thickness); any other material takes the
		' second.
		Material = Preferences.DefaultMaterial

		If Material = 0 Then
			Roughness = Preferences.DefaultCsRoughness
		Else
			Roughness = Preferences.DefaultSsRoughness
		End If

		If Material = 0 Then
			ThermalCond = 51.91
		Else
			ThermalCond = 16.29
		End If

		lclNominal = "12 inch"

		If Material = 0 Then
			lclSchedule = "40"
		Else
			lclSchedule = "40S"
		End If

		If Material = 0 Then
			Internal = 303.325
		Else
			Internal = 304.8
		End If

		If Material = 0 Then
			Thickness = 10.312
		Else
			Thickness = 9.525
		End If

		UseClass = Preferences.DefaultUseClass

		SizeMe = 1

		' -32767 on these fields means not set by the user. Where the shown code reads them
		' (Lmultiply, AmbientTemperature, WindSpeed, OutletTemp, Elements, CustomAIVAttenuation),
		' it then falls back to a solver-wide value or a formula.
		CustomAIVAttenuation = -32767

		Lmultiply = -32767

		Klocked = False

		Koffset = 0

		Kmultiply = 0

		Kusing = 0

		HeatTransfer = 0

		ElementsForQ = 0

		ExternalMedium = 0
		RadiativeExternal = 0
		AmbientTemperature = -32767
		WindSpeed = -32767
		Emissivity = 1

		lclInsName = "Glass Fibre"
		InsConductivity = 0.04

		InsThickness = 0

		Duty = 0

		OutletTemp = -32767

		lclVleMethod = -1

		Horizontal = -1

		Inclined = -1

		Vertical = -1

		FrictionFactor = -1

		Elements = -32767

		DamperProperties = -32767
		IgnoreHeadRecovery = 0

	End Sub

	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub

	Private Sub Class_Terminate_Renamed()
		On Error Resume Next

		Me.Dispose()

	End Sub

	''' <summary>
	''' Makes Dispose run its body only once.
	''' </summary>
	Private mDisposed As Boolean

	''' <summary>
	''' Releases references held by this pipe. It also removes the pipe from Pipes.Pipes under Key.
	''' On Error Resume Next lets a failed step, such as a missing key, still reach the line that
	''' sets mDisposed.
	''' </summary>
	Public Sub Dispose()

		On Error Resume Next

		If mDisposed Then Return

		Dim i As Short


		For i = 0 To 1
			If Not lclConnections(i).Con Is Nothing Then
				lclConnections(i).Con = Nothing
			End If
		Next

		lclSegres = Nothing

		Fittings = Nothing

		' The back-reference is cleared before the wrapper is dropped, so the wrapper no longer
		' holds this pipe.
		If Pipe IsNot Nothing Then
			Pipe.PipeRef = Nothing
			Pipe = Nothing
		End If

		If Not Pipes Is Nothing Then
			If Not Pipes.Pipes Is Nothing Then
				Pipes.Pipes.Remove(Key)
			End If
		End If

		mDisposed = True

	End Sub

	''' <summary>
	''' Default property over the two-entry lcllastPresError array. For an index outside 0..1, the
	''' getter's assignment is skipped and it returns 0, and the setter discards the value.
	''' </summary>
	Default Public Property lastPresError(ByVal idx As Short) As Double
		Get
			On Error Resume Next
			lastPresError = lcllastPresError(idx)
		End Get
		Set(ByVal value As Double)
			On Error Resume Next
			lcllastPresError(idx) = value
		End Set
	End Property

	''' <summary>
	''' No error handler here, so an index outside 0..1 raises to the caller.
	''' </summary>
	Public Property ConIndex(ByVal Index As Integer) As Integer
		Get
			ConIndex = lclConnections(Index).Idx
		End Get
		Set(ByVal Value As Integer)
			lclConnections(Index).Idx = Value
		End Set
	End Property

	Public Property ConObject(ByVal Index As Integer) As IUnitOp
		Get
			ConObject = lclConnections(Index).Con
		End Get
		Set(ByVal Value As IUnitOp)
			lclConnections(Index).Con = Value
		End Set
	End Property


	Public Property InsName() As String
		Get
			InsName = lclInsName
		End Get
		Set(ByVal Value As String)
			lclInsName = Value
		End Set
	End Property

	Public ReadOnly Property ItemDescription() As String
		Get
			ItemDescription = "Pipe"
		End Get
	End Property

	''' <summary>
	''' The setter also stores the upper-case form as the key. For example, "p-101" gives the key
	''' "P-101", so differently cased names share one key.
	''' </summary>
	Public Property itemName() As String
		Get
			itemName = lclItemName
		End Get
		Set(ByVal Value As String)

			lclItemName = Value
			lclKey = UCase(lclItemName)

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

	Public Property Nominal() As String
		Get
			On Error Resume Next
			Nominal = lclNominal
		End Get
		Set(ByVal Value As String)
			On Error Resume Next
			lclNominal = Value
		End Set
	End Property

	Public Property Schedule() As String
		Get
			On Error Resume Next
			Schedule = lclSchedule
		End Get
		Set(ByVal Value As String)
			On Error Resume Next
			lclSchedule = Value
		End Set
	End Property

	Public ReadOnly Property ViewName() As String
		Get
			ViewName = TrimKey(lclItemName)
		End Get
	End Property

	Private Property IUnitOp_Analysed() As Boolean Implements IUnitOp.Analysed
		Get
			IUnitOp_Analysed = Analysed
		End Get
		Set(ByVal value As Boolean)
			Analysed = value
		End Set
	End Property

	Private ReadOnly Property IUnitOp_ConCount() As Integer Implements IUnitOp.ConCount
		Get
			Return Me.ConCount
		End Get
	End Property

	''' <summary>
	''' The setter writes the connection field directly rather than going through ConIndex.
	''' </summary>
	Private Property IUnitOp_Idx(ByVal Index As Integer) As Integer Implements IUnitOp.ConIndex
		Get
			Return Me.ConIndex(Index)
		End Get

		Set(ByVal value As Integer)
			lclConnections(Index).Idx = value
		End Set
	End Property

	Private ReadOnly Property IUnitOp_ConFirstFree() As Short Implements IUnitOp.ConFirstFree
		Get
			Return Me.ConFirstFree
		End Get

	End Property

	Private ReadOnly Property IUnitOp_ConFull() As Boolean Implements IUnitOp.ConFull
		Get
			Return ConFull()
		End Get
	End Property

	Private ReadOnly Property IUnitOp_ConName(ByVal Index As Integer) As String
		Get
			IUnitOp_ConName = ConName(Index)
		End Get
	End Property

	Private Property IUnitOp_ConObject(ByVal Index As Integer) As IUnitOp Implements IUnitOp.ConObject
		Get
			Return Me.ConObject(Index)
		End Get

		Set(ByVal value As IUnitOp)
			lclConnections(Index).Con = value
		End Set
	End Property

	Private ReadOnly Property IUnitOp_ConUsed(ByVal Index As Integer) As Boolean
		Get
			Return ConUsed(Index)
		End Get
	End Property

	Private ReadOnly Property IUnitOp_ItemDescription() As String Implements IUnitOp.ItemDescription
		Get
			IUnitOp_ItemDescription = ItemDescription
		End Get
	End Property

	Private Property IUnitOp_itemName() As String Implements IUnitOp.itemName
		Get
			IUnitOp_itemName = itemName
		End Get
		Set(ByVal Value As String)
			lclItemName = Value
			lclKey = UCase(Value)
		End Set
	End Property

	Private Property IUnitOp_Location() As String Implements IUnitOp.Location
		Get
			IUnitOp_Location = Location
		End Get
		Set(ByVal Value As String)
			lclLocation = Value
		End Set
	End Property

	Private ReadOnly Property IUnitOp_ViewName() As String Implements IUnitOp.ViewName
		Get
			IUnitOp_ViewName = ViewName
		End Get
	End Property

	Private Property IUnitOp_TestDone() As Boolean Implements IUnitOp.TestDone
		Get
			IUnitOp_TestDone = TestDone
		End Get
		Set(ByVal Value As Boolean)
			TestDone = Value
		End Set
	End Property

	Private Property IUnitOp_CanCalc() As Boolean Implements IUnitOp.CanCalc
		Get
			IUnitOp_CanCalc = CanCalc
		End Get
		Set(ByVal Value As Boolean)
			CanCalc = Value
		End Set
	End Property

	Private Property IUnitOp_IsTear() As Boolean Implements IUnitOp.IsTear
		Get
			IUnitOp_IsTear = IsTear
		End Get
		Set(ByVal Value As Boolean)
			IsTear = Value
		End Set
	End Property

	''' <summary>
	''' Empty accessors: the getter returns the type's default value (False, 0 or Nothing) and the
	''' setter discards what it is given. The same holds for the other empty properties below.
	''' </summary>
	Public Property DoneIter() As Boolean Implements IUnitOp.DoneIter
		Get
		End Get
		Set(ByVal value As Boolean)
		End Set
	End Property

	Public Property TearIndex() As Integer Implements IUnitOp.TearIndex
		Get
		End Get
		Set(ByVal value As Integer)
		End Set
	End Property

	Private Property IUnitOp_BalEnd() As Integer Implements IUnitOp.BalEnd
		Get
			IUnitOp_BalEnd = BalEnd
		End Get
		Set(ByVal Value As Integer)
			BalEnd = Value
		End Set
	End Property

	Public Property InEnd() As Integer Implements IUnitOp.InEnd
		Get
		End Get
		Set(ByVal value As Integer)
		End Set
	End Property

	Public Property TearEnd() As Integer Implements IUnitOp.TearEnd
		Get
		End Get
		Set(ByVal value As Integer)
		End Set
	End Property

	Public Property Error_Renamed() As Double Implements IUnitOp.Error_Renamed
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property TearFactor() As Double Implements IUnitOp.TearFactor
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property PresBody() As Double Implements IUnitOp.PresBody
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property DenBody() As Double Implements IUnitOp.DenBody
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property VelBody() As Double Implements IUnitOp.VelBody
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property SonicBody() As Double Implements IUnitOp.SonicBody
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Private Property IUnitOp_AnalysisDir() As Short Implements IUnitOp.AnalysisDir
		Get
			IUnitOp_AnalysisDir = AnalysisDir
		End Get

		Set(ByVal value As Short)
			AnalysisDir = value
		End Set
	End Property

	Public Property CannotTear() As Short Implements IUnitOp.CannotTear
		Get
		End Get
		Set(ByVal value As Short)
		End Set
	End Property

	Public ReadOnly Property Key() As String
		Get
			Key = lclKey
		End Get
	End Property

	Private ReadOnly Property IUnitOp_Key() As String Implements IUnitOp.Key
		Get
			On Error Resume Next
			IUnitOp_Key = lclKey
		End Get
	End Property

	Private Property IUnitOp_HasPressure() As Boolean Implements IUnitOp.HasPressure
		Get
			On Error Resume Next
			Return HasPressure
		End Get
		Set(ByVal Value As Boolean)
			On Error Resume Next
			HasPressure = Value
		End Set
	End Property

	Private Property IUnitOp_Seq() As Integer Implements IUnitOp.Seq
		Get
			On Error Resume Next
			Return Seq
		End Get
		Set(ByVal Value As Integer)
			On Error Resume Next
			Seq = Value
		End Set
	End Property

	'****************************************************************
	'*  Routine: Get TempConName                                    *
	'*  Purpose: Given a connection index, return the temporary    *
	'*           name of the unit connected at the connection      *
	'****************************************************************
	Public Property TempConName(ByVal Index As Integer) As String
		Get
			TempConName = lclConnections(Index).TempName
		End Get
		Set(ByVal Value As String)


			lclConnections(Index).TempName = Value

		End Set
	End Property


	Private Property IUnitOp_TempConName(ByVal Index As Integer) As String Implements IUnitOp.TempConName
		Get
			Return TempConName(Index)
		End Get
		Set(ByVal value As String)
			TempConName(Index) = value
		End Set
	End Property

	Public Property SegRes() As clsSegRes 'holds the results
		Get


			SegRes = lclSegres


		End Get
		Set(ByVal Value As clsSegRes)


			lclSegres = Value


		End Set
	End Property

	Private Property IUnitOp_SegRes() As clsSegRes Implements IUnitOp.SegRes
		Get
			Return SegRes
		End Get
		Set(ByVal Value As clsSegRes)
			SegRes = Value
		End Set
	End Property

	Private Property IUnitOp_SeqNode() As Integer Implements IUnitOp.SeqNode
		Get
			On Error Resume Next
			IUnitOp_SeqNode = SeqNode
		End Get
		Set(ByVal Value As Integer)
			On Error Resume Next
			SeqNode = Value
		End Set
	End Property

	Public Property VleMethod() As Integer
		Get
			VleMethod = lclVleMethod
		End Get
		Set(ByVal value As Integer)
			lclVleMethod = value
		End Set
	End Property

	Private Property IUnitOp_VleMethod() As Integer Implements IUnitOp.VleMethod
		Get
			IUnitOp_VleMethod = lclVleMethod
		End Get
		Set(ByVal value As Integer)
			lclVleMethod = value
		End Set
	End Property

	Public Property FlowPath() As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath 'vessels only
		Get
		End Get
		Set(ByVal value As Dictionary(Of String, IUnitOp))
		End Set
	End Property

	Public Property SourceData() As clsSourceData Implements IUnitOp.SourceData
		Get
		End Get
		Set(ByVal value As clsSourceData)
		End Set
	End Property

	Private Property IUnitOp_UseClass() As Short Implements IUnitOp.UseClass
		Get
			IUnitOp_UseClass = UseClass
		End Get
		Set(ByVal Value As Short)
			UseClass = Value
		End Set

	End Property

	Private Property IUnitOp_Elevation() As Double Implements IUnitOp.Elevation
		Get
			IUnitOp_Elevation = Elevation
		End Get
		Set(ByVal Value As Double)
			Elevation = Value
		End Set
	End Property

	Private Property IUnitOp_Internal() As Double Implements IUnitOp.Internal
		Get
			IUnitOp_Internal = Internal
		End Get
		Set(ByVal Value As Double)
			Internal = Value
		End Set
	End Property

	Private Property IUnitOp_Thickness() As Double Implements IUnitOp.Thickness
		Get
			IUnitOp_Thickness = Thickness
		End Get
		Set(ByVal Value As Double)
			Thickness = Value
		End Set
	End Property

	Private Property IUnitOp_Kmultiply() As Double Implements IUnitOp.Kmultiply
		Get
			IUnitOp_Kmultiply = Kmultiply
		End Get
		Set(ByVal Value As Double)
			Kmultiply = Value
		End Set
	End Property

	Private Property IUnitOp_Koffset() As Double Implements IUnitOp.Koffset
		Get
			IUnitOp_Koffset = Koffset
		End Get
		Set(ByVal Value As Double)
			Koffset = Value
		End Set
	End Property

	Private Property IUnitOp_Length() As Double Implements IUnitOp.Length
		Get
			IUnitOp_Length = Length
		End Get
		Set(ByVal Value As Double)
			Length = Value
		End Set
	End Property

	Private Property IUnitOp_Roughness() As Double Implements IUnitOp.Roughness
		Get
			IUnitOp_Roughness = Roughness
		End Get
		Set(ByVal Value As Double)
			Roughness = Value
		End Set
	End Property

	Private Property IUnitOp_Material() As Short Implements IUnitOp.Material
		Get
			IUnitOp_Material = Material
		End Get
		Set(ByVal Value As Short)
			Material = Value
		End Set
	End Property

	Private Property IUnitOp_Nominal() As String Implements IUnitOp.Nominal
		Get
			IUnitOp_Nominal = Nominal
		End Get
		Set(ByVal Value As String)
			Nominal = Value
		End Set
	End Property

	Private Property IUnitOp_Schedule() As String Implements IUnitOp.Schedule
		Get
			IUnitOp_Schedule = Schedule
		End Get
		Set(ByVal Value As String)
			Schedule = Value
		End Set
	End Property

	Public Property Diameter() As Double Implements IUnitOp.Diameter
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property ValveArea() As Double Implements IUnitOp.ValveArea
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property ValveCount() As Short Implements IUnitOp.ValveCount
		Get
		End Get
		Set(ByVal value As Short)
		End Set
	End Property

	Public Property Orifice() As String Implements IUnitOp.Orifice
		Get
		End Get
		Set(ByVal value As String)
		End Set
	End Property

	Public Property MechPres() As Double Implements IUnitOp.MechPres
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property MAWP() As Double Implements IUnitOp.MAWP
		Get
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	Public Property ValveType() As Short Implements IUnitOp.ValveType
		Get
		End Get
		Set(ByVal value As Short)
		End Set
	End Property

	Private Property IUnitOp_SeqList() As Short Implements IUnitOp.SeqList
		Get
			IUnitOp_SeqList = SeqList
		End Get
		Set(ByVal Value As Short)
			SeqList = Value
		End Set
	End Property

	Public Property SPLDone() As Boolean Implements IUnitOp.SPLDone
		Get
			Return lclSPLDone
		End Get
		Set(ByVal value As Boolean)
			lclSPLDone = value
		End Set
	End Property

	''' <summary>
	''' Exposes the Boolean BlDone as a Short. True reads back as -1 and False as 0, and any nonzero
	''' value written becomes True. BalanceLoop tests a neighbour's value against 0.
	''' </summary>
	Public Property BalanceLoopDone() As Short Implements IUnitOp.BalanceLoopDone
		Get
			BalanceLoopDone = BlDone
		End Get
		Set(ByVal Value As Short)
			BlDone = Value
		End Set
	End Property

	Private Property IUnitOp_CanSize() As Boolean Implements IUnitOp.CanSize
		Get
			IUnitOp_CanSize = CanSize
		End Get
		Set(ByVal value As Boolean)
			CanSize = value
		End Set
	End Property

	''' <summary>
	''' Sets most option fields to -32768 and the location and insulation names to "*". Material,
	''' Nominal, Schedule, Internal, Thickness, Koffset and Kmultiply are among the fields left as
	''' they are.
	''' </summary>
	Public Sub SetNoTouch()

		lclLocation = "*"
		TailPipe = -32768
		UseClass = -32768
		SizeMe = -32768
		Length = -32768
		Elevation = -32768

		Lmultiply = -32768

		Kusing = -32768

		Roughness = -32768
		ThermalCond = -32768
		HeatTransfer = -32768
		ElementsForQ = -32768
		ExternalMedium = -32768
		RadiativeExternal = -32768
		AmbientTemperature = -32768
		WindSpeed = -32768
		Emissivity = -32768

		lclInsName = "*"
		InsConductivity = -32768
		InsThickness = -32768

		Duty = -32768

		OutletTemp = -32768

		lclVleMethod = -32768

		Horizontal = -32768

		Inclined = -32768

		Vertical = -32768

		FrictionFactor = -32768

		DamperProperties = -32768

		Elements = -32768

		IgnoreHeadRecovery = -32768

	End Sub

	''' <summary>
	''' Adds a new clsSegRes for this pipe to every scenario, copied from the current results when
	''' CopyFlag is set. The one added at the position equal to Scenarios.Current (counting from 1)
	''' becomes lclSegres. For example, with three scenarios and Current = 2, the second new object
	''' becomes this pipe's results.
	''' </summary>
	Public Sub AddToScenarios(ByRef CopyFlag As Boolean)
		On Error Resume Next


		Dim cnt As Integer
		Dim r As clsSegRes
		Dim sc As clsScenario
		For Each sc In Scenarios

			cnt = cnt + 1

			r = New clsSegRes
			If CopyFlag Then
				r.Copy(SegRes)
				r.itemName = itemName
			Else
				r.itemName = itemName
			End If
			sc.SegRes.Add(r)
			If cnt = Scenarios.Current Then
				lclSegres = r
			End If

		Next

	End Sub

	''' <summary>
	''' True unless either end's PresProp is still -32767.
	''' </summary>
	Public Function AllPresKnown() As Boolean


		AllPresKnown = True

		With lclSegres
			If .PresProp(0) = -32767 Or .PresProp(1) = -32767 Then
				AllPresKnown = False
			End If
		End With


	End Function

	''' <summary>
	''' Removes this pipe's results from every scenario by its stored name. If that raises an error,
	''' it retries with the upper-case name.
	''' </summary>
	Public Sub DeleteFromScenarios()
		On Error Resume Next


		Dim sc As clsScenario


		Dim Nm As String
		Nm = lclItemName

		For Each sc In Scenarios
			sc.ResultRemove(Nm)
			If Err.Number <> 0 Then
				sc.ResultRemove(UCase(Nm))
			End If
		Next

	End Sub

	Public Sub ConClear(ByRef ObjectName As String)


		modIface.ConClear(ObjectName, ConCount, lclConnections)

	End Sub

	''' <summary>
	''' A pipe always has exactly two ends, and the connection helpers in modIface are given this
	''' count.
	''' </summary>
	Public Function ConCount() As Integer
		ConCount = 2
	End Function

	''' <summary>
	''' True only when both slots carry an index other than -32767.
	''' </summary>
	Public Function ConFull() As Boolean

		ConFull = True

		If lclConnections(0).Idx = -32767 Then
			ConFull = False
		ElseIf lclConnections(1).Idx = -32767 Then
			ConFull = False
		End If


	End Function

	Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
		modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
	End Sub
	Public Sub ConKill(ByRef Name As String)


		modIface.ConKill(Name, ConCount, lclConnections)

	End Sub

	''' <summary>
	''' Any index other than 0 or 1 returns Nothing.
	''' </summary>
	Public Function ConName(ByVal Index As Integer) As String

		Select Case Index
			Case 0
				ConName = "Upstream"
			Case 1
				ConName = "Downstream"
		End Select

	End Function

	Public Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)
		If obj Is Nothing Then
			lclConnections(idx).Con = Nothing
		Else
			lclConnections(idx).Con = obj
		End If
	End Sub

	Public Function ConFirstFree() As Integer

		ConFirstFree = modIface.ConFirstFree(ConCount, lclConnections)

	End Function

	Public Function ConUsed(ByRef Index As Integer) As Boolean

		ConUsed = modIface.ConUsed(Index, lclConnections)

	End Function

	Public Function ItemType() As Integer
		ItemType = ObjectTypeConstants.ObjPipe
	End Function

	''' <summary>
	''' Estimates a noise level from the pressure drop, flow area, mean velocity and mean Mach
	''' number, less a wall term, and stores it in lclSegres.Noise. A zero length, zero equivalent
	''' length, or zero or unset pressure drop gives 0 without calculation.
	''' </summary>
	Public Sub Noise()
		On Error Resume Next

		Dim presdrop, Dint, EffFactor, Vap, Lpipe, Lpr, MachNoIn, WallFactor, ipl, Lref, PresRatio, LWsour, Vac, LWbase As Double

		With lclSegres

			If Length = 0 Then
				.Noise = 0
				Exit Sub
			ElseIf lclSegres.EquivLength = 0 Then
				.Noise = 0
				Exit Sub
			ElseIf lclSegres.PresDrop = 0 Then
				.Noise = 0
				Exit Sub
			ElseIf lclSegres.PresDrop = -32767 Then
				.Noise = 0
				Exit Sub
			End If

			' The mean of both ends' Mach numbers. When it is 0, Math.Log gives negative infinity
			' and EffFactor becomes 0.
			MachNoIn = 0.5 * (.MachNo(0) + .MachNo(1))

			'calculating pressure ratio PR
			If .PresProp(0) > .PresProp(1) Then
				' Always the larger end pressure over the smaller, so PresRatio is at least 1
				' whichever way the flow runs.
				PresRatio = .PresProp(0) / .PresProp(1)
			Else
				PresRatio = .PresProp(1) / .PresProp(0)
			End If

			' Equivalent to PresRatio times MachNoIn raised to 4.9986, scaled by exp(-9.5388).
			EffFactor = PresRatio * Math.Exp(4.9986 * Math.Log(MachNoIn) - 9.5388)

			'convert to various units   -------------------------------------------
			Vac = 0.5 * (.Velocity(0) + .Velocity(1)) * 3.2808
			' The factor 3.2808 converts metres to feet, here and in the lines below.
			Lpr = .EquivLength * 3.2808
			presdrop = .PresDrop * 14.5037626 * 144
			Dint = Internal * 0.001 * 3.2808

			' The power term is proportional to the pressure gradient times the flow area (pi/4
			' times D squared) times the velocity.
			LWbase = 1.36 * (presdrop / Lpr) * (0.7853981635 * Dint * Dint) * Vac

			' A positive wall thickness gives a logarithmic wall term that is subtracted from the
			' level; the term is floored at 0 so it can only reduce the result.
			WallFactor = 0.486 * Thickness * 3.2808
			If WallFactor > 0 Then
				Vap = 0.5 * Vac / Dint
				LWsour = 17 * Log10(WallFactor * Vap) - 36
			Else
				LWsour = 0
			End If

			If LWsour < 0 Then LWsour = 0

			Lref = 3.2808
			Lpipe = Length * 3.2808


			' Ten times log10 of the power spread over a sphere of reference radius Lref (the
			' divisor is 4 pi Lref squared); negative levels are clamped to 0 below.
			ipl = 10 * Log10(10000000000000.0 * EffFactor * LWbase * Lpipe / (12.566370616 * Lref * Lref)) - LWsour

			If ipl < 0 Then
				ipl = 0
			End If

			.Noise = ipl

		End With


	End Sub

	''' <summary>
	''' For each end, divides the actual and the used velocity by the speed of sound to get MachNo
	''' and MachNoUsed, capped at 1. The speed of sound is computed only when lclSegres has none
	''' stored.
	''' </summary>
	Public Sub MachNo()
		On Error Resume Next


		Dim thid, mn As Double

		Dim TestMethod As Object = Me
		Dim vm As Integer = modIface.VleMethod(TestMethod)
		Dim eh As Integer = Solver.Enthalpy

		Dim i As Short

		With lclSegres
			For i = 0 To 1
				' A missing speed of sound is computed from the end's pressure, temperature,
				' vapour fraction and overall phase.
				If .SpeedOfSound(i) = -32767 Then
					Call SpeedOfSound(vm, eh, .PresProp(i), .Temp(i), .Phase(i, 1).Fraction, .Phase(i, 0), thid)
				Else
					thid = .SpeedOfSound(i)
				End If

				If thid <> -32767 Then
					If .Velocity(i) <> -32767 Then
						mn = .Velocity(i) / thid
						' Example: a velocity of 400 against a speed of sound of 350 gives 1.14,
						' which is stored as 1.
						If mn > 1 Then
							mn = 1
						End If
						.MachNo(i) = mn
					End If

					If .VelocityUsed(i) <> -32767 Then
						mn = .VelocityUsed(i) / thid
						If mn > 1 Then
							mn = 1
						End If
						.MachNoUsed(i) = mn
					End If
				End If

			Next i
		End With

	End Sub

	''' <summary>
	''' Fills rho-v-squared and the liquid and vapour superficial velocities at both ends. Phase
	''' index 1 is used as vapour and 4 as liquid, as in Pressure.
	''' </summary>
	Public Sub RhoV2()
		On Error Resume Next

		'****************************************************************
		'*  Routine: RhoV2
		'*  Purpose: calculates RhoV2 based on existing density and velocity
		'*           results at the inlet of each segment. Results are post
		'*           to the segment results object for retrieval by
		'*           the presentation system.
		'****************************************************************

		Dim i As Short

		Dim ib As Double

		Dim vap As clsPhase
		Dim vs As Double

		'area of the segment

		ib = 0.0000007853981635 * Internal * Internal

		' ib is the flow area in square metres from a diameter in mm: pi/4 times D squared times
		' 1e-6. For example, 303.325 mm gives about 0.0723.
		With lclSegres


			For i = 0 To 1

				'RhoV2
				.RhoV2Used(i) = .Phase(i, 0).density * .VelocityUsed(i) * .VelocityUsed(i)

				'vapour superficial velocities
				'at low pressure drop site rated flow is used for tail pipes.
				'this prevents unrealistic results giving rise to errors

				If Solver.RatedFlow = 1 And TailPipe = 1 Then

					' A rated flow of 0 falls back to MassFlow.
					If .RatedFlow <> 0 Then
						vs = .RatedFlow

					Else
						vs = .MassFlow

					End If

					vap = .Phase(i, 4)
					' vs is a mass flow, so it is divided by the overall molecular weight to give
					' a molar flow. The molar flow divided by molar density (density / MolWt)
					' gives a volumetric flow, and dividing that by 3600 and by the area gives the
					' superficial velocity.
					.VelSupLiqUsed(i) = Math.Abs(vs) * vap.Fraction / (vap.density / vap.MolWt * 3600) / ib / .Phase(i, 0).MolWt

					vap = .Phase(i, 1)
					.VelSupVapUsed(i) = Math.Abs(vs) * vap.Fraction / (vap.density / vap.MolWt * 3600) / ib / .Phase(i, 0).MolWt

				Else

					vap = .Phase(i, 4)
					' Without the rated-flow case, the used superficial velocities equal the
					' actual ones computed below.
					.VelSupLiqUsed(i) = Math.Abs(.MolarFlow) * vap.Fraction / (vap.density / vap.MolWt * 3600) / ib

					vap = .Phase(i, 1)
					.VelSupVapUsed(i) = Math.Abs(.MolarFlow) * vap.Fraction / (vap.density / vap.MolWt * 3600) / ib

				End If

				' Actual rho-v-squared and superficial velocities always use Velocity and
				' MolarFlow, whatever the tail-pipe setting.
				.RhoV2(i) = .Phase(i, 0).density * .Velocity(i) * .Velocity(i)

				vap = .Phase(i, 4)
				.VelSupLiq(i) = Math.Abs(.MolarFlow) * vap.Fraction / (vap.density / vap.MolWt * 3600) / ib

				vap = .Phase(i, 1)
				.VelSupVap(i) = Math.Abs(.MolarFlow) * vap.Fraction / (vap.density / vap.MolWt * 3600) / ib

			Next i
		End With

	End Sub


	''' <summary>
	''' Copies a known test flow from one end to the other and records the receiving end as BalEnd.
	''' Returns True after a copy, or when a connection is missing (both ends are then marked
	''' -32768). Returns False when the test is already done, the pipe is ignored, or both or
	''' neither test flows are known.
	''' </summary>
	Public Function TestBalanceConvergant() As Boolean

		Dim n As Integer
		Dim Temp1 As Double
		Dim Temp2 As Double

		Dim cp(1) As IUnitOp 'Used for compatibility with old code
		Dim idx(1) As Integer 'Used for compatibility with old code

		On Error Resume Next

		TestBalanceConvergant = False

		If TestDone Then Exit Function

		With lclSegres
			'see if this segments is to be ignored
			If Ignored = 1 And Not gblCannotIgnore Then
				' An ignored pipe gets -32768 at both ends, and the function returns False.
				.TestFlow(0) = -32768
				.TestFlow(1) = -32768
				Exit Function
			Else

				Temp1 = .TestFlow(0)
				Temp2 = .TestFlow(1)

				' If both ends already hold a test flow, there is nothing to propagate.
				If Temp1 <> -32767 And Temp2 <> -32767 Then
					Exit Function
				End If

				cp(0) = lclConnections(0).Con
				If cp(0) Is Nothing Then
					.TestFlow(0) = -32768
					.TestFlow(1) = -32768
					TestBalanceConvergant = True
					Exit Function
				End If

				idx(0) = lclConnections(0).Idx 'unit op at this end of the segment

				cp(1) = lclConnections(1).Con
				If cp(1) Is Nothing Then
					.TestFlow(0) = -32768
					.TestFlow(1) = -32768
					TestBalanceConvergant = True
					Exit Function
				End If

				idx(1) = lclConnections(1).Idx 'unit op at this end of the segment

				Temp1 = .TestFlow(0)
				Temp2 = .TestFlow(1)

				If Temp1 <> -32767 And Temp2 <> -32767 Then
					Exit Function
				End If

				If Temp1 = -32767 And Temp2 = -32767 Then
					Exit Function
				End If

				' Example: TestFlow(0) = 12.5 and TestFlow(1) = -32767 give n = 0. TestFlow(1)
				' becomes 12.5, BalEnd becomes 1 and CanCalc is set. A copied -32768 leaves
				' CanCalc unchanged.
				For n = 0 To 1
					If .TestFlow(CShort(n)) <> -32767 Then
						.TestFlow(CShort(1 - n)) = .TestFlow(CShort(n))
						BalEnd = 1 - n
						TestBalanceConvergant = True
						If .TestFlow(CShort(1 - n)) <> -32768 Then CanCalc = True
						Exit For
					End If

				Next n
			End If


		End With

	End Function

	''' <summary>
	''' Copies one end's property pressure onto the other. If end 0 is unset it receives end 1's
	''' value; otherwise end 1 receives end 0's value, whether or not end 1 was already set.
	''' </summary>
	Public Sub TestPressure()

		Dim x As Integer

		On Error Resume Next

		'see if this segments is to be ignored
		If Ignored = 1 Then Exit Sub

		If lclSegres.PresProp(0) = -32767 Then
			x = 0
		Else
			x = 1
		End If

		lclSegres.PresProp(CShort(x)) = lclSegres.PresProp(CShort(1 - x))

	End Sub

	''' <summary>
	''' Computes the pressure at end 1 - BalEnd from the known pressure at BalEnd, then the
	''' pressure-drop breakdown, velocities capped at the speed of sound, total pressures and
	''' Reynolds numbers. Returns False only when the BalEnd pressure is unset. Later failures are
	''' passed over by On Error Resume Next.
	''' </summary>
	Public Function Pressure() As Boolean

		On Error Resume Next

		Dim p4 As Double

		Dim MassFlow As Double

		Dim Orient As Integer
		Dim prs(4) As clsPhase
		Call InitPhases(prs)
		Dim Idx As Short
		Dim Pipedata As tPipeDataSimple
		Dim Inlet As tPipeProps
		Dim Outlet As tPipeProps
		Dim PipeResults As tPipeResultsSimple
		Dim P2 As Double
		Dim dp2 As Double
		Dim Ipx As Integer
		Dim P3 As Double
		Dim CurSegres As clsSegRes
		Dim leftantide As Double
		Dim ElemantideY As Short
		Dim LenMult As Double
		Dim velincreasefactor As Double

		Dim ErrorCode As Integer
		Dim bbfittingdp As Double


		Pressure = True
		StatusUpdate(0, "P : " & ViewName)
		Solver.GetChokeStatusTracker().SetChoke(ViewName, False)

		' Ipx is the end whose pressure is being computed.
		Ipx = 1 - BalEnd

		CurSegres = SegRes

		Dim availarea As Double

		With CurSegres
			leftantide = -32767

			availarea = Area(Internal)

			HighDp = False
			OddDp = False

			If .Pres(BalEnd) = -32767 Then
				Pressure = False
				Exit Function
			End If

			' For tail pipes under rated-flow mode, the rated flow replaces the mass flow, unless
			' the rated flow is 0.
			If Solver.RatedFlow = 1 And TailPipe = 1 Then
				If Math.Abs(.RatedFlow) = 0 Then
					MassFlow = Math.Abs(.MassFlow)
				Else
					MassFlow = Math.Abs(.RatedFlow)
				End If
				velincreasefactor = Math.Abs(.RatedFlow) / Math.Abs(.MassFlow)

			Else
				MassFlow = Math.Abs(.MassFlow)
				velincreasefactor = 1
			End If

			Kusing = 0
			P2 = .Pres(BalEnd)

			Dim tmptmp As clsPhase

			' Inlet properties come from end Ipx and outlet properties from BalEnd. Phase index 0
			' fills Feed, 1 fills Vapour and 4 fills Liquid.
			Inlet.RefPres = .PresProp(Ipx)
			Inlet.VapourFrac = .Phase(Ipx, 1).Fraction

			tmptmp = .Phase(Ipx, 0)
			With Inlet.Feed
				.MolWt = tmptmp.MolWt
				.density = tmptmp.density
				.Viscosity = tmptmp.Viscosity
				.cp = tmptmp.HeatCap
				.SurfTen = tmptmp.SurfTen
			End With

			tmptmp = .Phase(Ipx, 1)
			With Inlet.Vapour
				.MolWt = tmptmp.MolWt
				.density = tmptmp.density
				.Viscosity = tmptmp.Viscosity
				.cp = tmptmp.HeatCap
				.SurfTen = tmptmp.SurfTen
			End With

			tmptmp = .Phase(Ipx, 4)
			With Inlet.Liquid
				.MolWt = tmptmp.MolWt
				.density = tmptmp.density
				.Viscosity = tmptmp.Viscosity
				.cp = tmptmp.HeatCap
				.SurfTen = tmptmp.SurfTen
			End With

			Outlet.RefPres = .PresProp(BalEnd)
			Outlet.VapourFrac = .Phase(BalEnd, 1).Fraction

			tmptmp = .Phase(BalEnd, 0)
			With Outlet.Feed
				.MolWt = tmptmp.MolWt
				.density = tmptmp.density
				.Viscosity = tmptmp.Viscosity
				.cp = tmptmp.HeatCap
				.SurfTen = tmptmp.SurfTen
			End With

			tmptmp = .Phase(BalEnd, 1)
			With Outlet.Vapour
				.MolWt = tmptmp.MolWt
				.density = tmptmp.density
				.Viscosity = tmptmp.Viscosity
				.cp = tmptmp.HeatCap
				.SurfTen = tmptmp.SurfTen
			End With

			tmptmp = .Phase(BalEnd, 4)

			With Outlet.Liquid
				.MolWt = tmptmp.MolWt
				.density = tmptmp.density
				.Viscosity = tmptmp.Viscosity
				.cp = tmptmp.HeatCap
				.SurfTen = tmptmp.SurfTen
			End With

			'user enters L multiply in pipe forms
			If Lmultiply <> -32767 Then
				' A pipe-level multiplier overrides the solver-wide one.
				LenMult = Lmultiply
			Else
				LenMult = Solver.LengthMultiplier
			End If

			Pipedata.Length = Length
			'convert mm to in
			Pipedata.Diameter = Internal / 25.4

			Pipedata.Elevation = Elevation
			Pipedata.LengthMultipler = LenMult

			If CurSegres.MassFlow < 0 Then
				'flow reversal - treat as an impedance in series
				Pipedata.Elevation = Pipedata.Elevation * -1.0#
			End If

			' Kusing was just set to 0, so this branch always passes the pipe's own Koffset and
			' Kmultiply.
			If Kusing = 0 Then
				'use user's value of K
				Pipedata.Ka = Koffset
				Pipedata.Kb = Kmultiply
			Else
				Pipedata.Ka = 0
				Pipedata.Kb = 0
			End If

			'convert mm to in
			Pipedata.Rough = Roughness / 25.4
			' Roughness is converted from mm to inches, as the diameter was.
			Pipedata.FittingRough = FittingRoughness / 25.4
			' Elevation 0 uses HorizontalMethod; an absolute elevation equal to Length uses
			' VerticalMethod; anything else uses InclinedMethod. For example, Length 10 with
			' Elevation -10 is vertical, and Elevation 3 is inclined.
			If Elevation = 0 Then
				Orient = HorizontalMethod(Me)
			ElseIf Math.Abs(Elevation) <> Length Then
				Orient = InclinedMethod(Me)
			Else
				Orient = VerticalMethod(Me)
			End If

			If Solver.RatedFlow = 1 And TailPipe = 1 Then

				'Tailpipes if there is an rated flow set MassFlow = rated flow

				If Math.Abs(.RatedFlow) = 0 Then
					MassFlow = Math.Abs(.MassFlow)
				Else
					MassFlow = Math.Abs(.RatedFlow)
				End If
			Else
				MassFlow = Math.Abs(.MassFlow)
			End If

			' Near-zero flow with Orient 0 or 1, or a near-zero length when IgnoreZeroLengthPipe
			' is 1, passes the pressure through unchanged and resets the breakdown. ErrorCode -1
			' keeps the failure message from firing.
			If (MassFlow <= 0.00001 And (Orient = 0 Or Orient = 1)) Or (Length <= 0.00001 And Solver.IgnoreZeroLengthPipe = 1) Then
				p4 = P2
				.PresDrop = 0
				.EquivLength = -32767
				.FlowRegime(0) = -32767
				.FlowRegime(1) = -32767
				.FrictionFactor = -32767
				.Reynolds = 0
				.PresFittings = 0
				.PresAcceleration = 0
				.PresElevation = 0
				.PresFriction = 0
				.PresFittings = 0
				ErrorCode = -1
			Else

				If Elements = -32767 Then
					ElemantideY = Solver.Elements
				Else
					ElemantideY = Elements
				End If

				' Keeps the previous profile's element drops but re-anchors the last node at P2.
				' For example, Pseg = [5, 4, 3] and P2 = 2.5 give Dp = [1, 1] and a new Pseg of
				' [4.5, 3.5, 2.5].
				For Idx = 0 To ElemantideY - 1
					Dp(Idx) = Pseg(Idx) - Pseg(Idx + 1)
				Next

				Pseg(ElemantideY) = P2
				For Idx = ElemantideY - 1 To 0 Step -1
					Pseg(Idx) = Pseg(Idx + 1) + Dp(Idx)
				Next

				'Set the composition corresponding to the element
				For Idx = 0 To Components.Count - 1
					' The element composition is taken from end 0's overall phase, whose
					' Composition is indexed from 1.
					mole(Idx) = lclSegres.Phase(0, 0).Composition(Idx + 1)
				Next Idx

				' Orient 0 and 1 go to IsoVapDp and AdiaVapDp. Any other value goes to
				' NewTwoPhaseDp, which works element by element on the Pseg, Enths, Temps and Vels
				' arrays.
				Select Case Orient

					Case 0

						ErrorCode = IsoVapDp(Solver.FrictionFactor, P2, MassFlow, Inlet, Outlet, Pipedata, PipeResults, 1, .PresProp(Ipx), 0.01 * Solver.PresTolUnitOps)
						Vels(0) = PipeResults.Velocity0
						Vels(1) = PipeResults.Velocity1

					Case 1

						ErrorCode = AdiaVapDp(Solver.FrictionFactor, P2, MassFlow, Inlet, Outlet, Pipedata, PipeResults, 1, P2, 0.01 * Solver.PresTolUnitOps)
						Vels(0) = PipeResults.Velocity0
						Vels(1) = PipeResults.Velocity1

					Case Else

						ErrorCode = NewTwoPhaseDp(Solver.FrictionFactor, Orient, ElemantideY, Components.Count, modIface.VleMethod(Me), Solver.Enthalpy, Pipedata, PipeResults, MassFlow, Pseg(0), Enths(0), mole(0), Temps(0), Vels(0), 0.01 * Solver.PresTolUnitOps, PhysPropTol, DbFlag, IgnoreHeadRecovery, Bouncer, PayneCorrForBB)
						For Idx = 1 To ElemantideY
							' Relative change between neighbouring nodes; a change above 0.1 marks
							' the segment HighDp.
							If Math.Abs((Pseg(Idx) - Pseg(Idx - 1)) / Pseg(Idx - 1)) > 0.1 Then
								HighDp = True
								Exit For
							End If
						Next Idx

				End Select

				p4 = PipeResults.Pressure

			End If

			If Orient = 2 And SegRes.PresAcceleration > 4 * SegRes.PresFriction And Elevation < 0 Then OddDp = True

			' An ErrorCode of 0 is treated as a failed calculation; a message is raised only when
			' solver warning 10 is on.
			If ErrorCode = 0 And Solver.Warning(10) = 1 Then
				MessageUpdate(2, "Solver", "Pressure Drop Failure For " & ViewName)
			End If

			' PresDrop is positive when the computed end is at the higher pressure.
			.Pres(Ipx) = p4
			.PresDrop = .Pres(Ipx) - .Pres(BalEnd)
			' Equivalent length is the fittings length plus the multiplied pipe length.
			.EquivLength = PipeResults.FittingsLength + LenMult * Length

			.FlowRegime(0) = PipeResults.Regime
			.FlowRegime(1) = PipeResults.Regime

			.FrictionFactor = PipeResults.FrictionFactor

			.Reynolds = PipeResults.Reynolds

			.PresAcceleration = PipeResults.dpA
			.PresElevation = PipeResults.DpG
			.PresFriction = PipeResults.dpF
			' The fittings share of the friction plus acceleration drop is in proportion to
			' length. For example, dp2 = 2, FittingsLength = 20 and EquivLength = 100 give 0.4.
			If .EquivLength > 0 And .PresFriction <> -32767 Then
				dp2 = .PresFriction + .PresAcceleration

				bbfittingdp = dp2 * PipeResults.FittingsLength / .EquivLength
			Else
				bbfittingdp = 0
			End If
			.PresFittings = bbfittingdp

		End With

		availarea = Area(Internal)

		With lclSegres

			' A PH flash at the new pressure p4 returns the temperature into P3 and the phase
			' split into prs, which feed the speed-of-sound call below.
			Call prs(0).Copy(.Phase(Ipx, 0))

			Call PHFlash(ViewName, modIface.VleMethod(Me), Solver.Enthalpy, p4, P3, prs(0), prs(1), prs(2), prs(3), prs(4), -32767)


			' Velocity is mass flow per hour over (area x 3600 x density). Velocity uses the
			' actual flow and VelocityUsed the flow chosen above, which is the rated flow for tail
			' pipes.
			.Velocity(Ipx) = Math.Abs(.MassFlow) / (availarea * 3600 * .Phase(Ipx, 0).density)
			.VelocityUsed(Ipx) = Math.Abs(MassFlow) / (availarea * 3600 * .Phase(Ipx, 0).density)

			Dim sscur As Double

			Call SpeedOfSound(modIface.VleMethod(Me), Solver.Enthalpy, .Pres(Ipx), P3, prs(1).Fraction, prs(0), sscur)

			.SpeedOfSound(Ipx) = sscur

			' Velocities are capped at the computed speed of sound.
			If .Velocity(Ipx) > sscur Then
				.Velocity(Ipx) = sscur
			End If

			If .VelocityUsed(Ipx) > sscur Then
				.VelocityUsed(Ipx) = sscur
			End If

			.Velocity(BalEnd) = Math.Abs(.MassFlow) / (availarea * 3600 * .Phase(BalEnd, 0).density)
			.VelocityUsed(BalEnd) = Math.Abs(MassFlow) / (availarea * 3600 * .Phase(BalEnd, 0).density)

			Call prs(0).Copy(.Phase(BalEnd, 0))

			Call SpeedOfSound(modIface.VleMethod(Me), Solver.Enthalpy, .Pres(BalEnd), P3, prs(1).Fraction, prs(0), sscur)
			.SpeedOfSound(BalEnd) = sscur

			If .Velocity(BalEnd) > sscur Then
				.Velocity(BalEnd) = sscur
			End If

			If .VelocityUsed(BalEnd) > sscur Then
				.VelocityUsed(BalEnd) = sscur
			End If

			' Total pressures are rebuilt for both ends from the final static pressures, densities
			' and velocities, in both the actual and the used variants.
			CurSegres.PresTotal(Ipx) = TotalPressure(CurSegres.Pres(Ipx), CurSegres.Phase(Ipx, 0).density, CurSegres.Velocity(Ipx))
			CurSegres.PresTotal(BalEnd) = TotalPressure(CurSegres.Pres(BalEnd), CurSegres.Phase(BalEnd, 0).density, CurSegres.Velocity(BalEnd))
			CurSegres.PresTotalUsed(Ipx) = TotalPressure(CurSegres.Pres(Ipx), CurSegres.Phase(Ipx, 0).density, CurSegres.VelocityUsed(Ipx))
			CurSegres.PresTotalUsed(BalEnd) = TotalPressure(CurSegres.Pres(BalEnd), CurSegres.Phase(BalEnd, 0).density, CurSegres.VelocityUsed(BalEnd))

			'Calculating Reynolds No
			Dim DensAvg As Double
			Dim Diamet As Double
			Dim ViscAvg As Double
			Dim vel As Double
			Dim ReynoldsOUT As Double

			' Reynolds numbers use end-averaged density, viscosity and velocity, with the diameter
			' in metres.
			DensAvg = 0.5 * (.Phase(0, 0).density + .Phase(1, 0).density)
			Diamet = 1 / 1000 * Internal
			ViscAvg = 0.5 * (.Phase(0, 0).Viscosity + .Phase(1, 0).Viscosity)
			vel = 0.5 * (.Velocity(0) + .Velocity(1))

			Reynolds(DensAvg, Diamet, vel, ViscAvg, ReynoldsOUT)
			.Reynolds = ReynoldsOUT

			vel = 0.5 * (.VelocityUsed(0) + .VelocityUsed(1))

			Reynolds(DensAvg, Diamet, vel, ViscAvg, ReynoldsOUT)
			.ReynoldsUsed = ReynoldsOUT

		End With

	End Function

	''' <summary>
	''' Copies settings and connections from another pipe. Assigning itemName also rebuilds the key.
	''' Fittings are recreated as new clsFitting objects with only Description, Koffset and
	''' Kmultiplier. Results are copied only in EditPipeMode.
	''' </summary>
	Public Sub Copy(ByRef From As clsPipe)

		On Error Resume Next

		Dim fit As clsFitting
		Dim n As Integer

		With From
			itemName = .itemName
			lclLocation = .Location
			lclConnections(0).Con = .ConObject(0)
			lclConnections(0).Idx = .ConIndex(0)
			lclConnections(1).Con = .ConObject(1)
			lclConnections(1).Idx = .ConIndex(1)

			Ignored = .Ignored

			TailPipe = .TailPipe

			Length = .Length
			Elevation = .Elevation

			Material = .Material

			Roughness = .Roughness
			ThermalCond = .ThermalCond
			lclNominal = .Nominal
			Schedule = .Schedule
			Internal = .Internal
			Thickness = .Thickness

			UseClass = .UseClass
			SizeMe = .SizeMe

			Lmultiply = .Lmultiply
			Klocked = .Klocked
			Koffset = .Koffset
			Kmultiply = .Kmultiply
			Kusing = .Kusing

			' Removing item 1 repeatedly empties the 1-based Collection; the loop bound is fixed
			' on entry.
			For n = 1 To Fittings.Count
				Fittings.Remove(1)
			Next

			For n = 1 To .Fittings.Count
				fit = New clsFitting
				fit.Description = .Fittings.Item(n).Description
				fit.Koffset = .Fittings.Item(n).Koffset
				fit.Kmultiplier = .Fittings.Item(n).Kmultiplier
				Fittings.Add(fit)
			Next n

			HeatTransfer = .HeatTransfer
			ElementsForQ = .ElementsForQ
			ExternalMedium = .ExternalMedium
			RadiativeExternal = .RadiativeExternal
			AmbientTemperature = .AmbientTemperature
			WindSpeed = .WindSpeed
			Emissivity = .Emissivity

			lclInsName = .InsName
			InsConductivity = .InsConductivity
			InsThickness = .InsThickness

			Duty = .Duty

			OutletTemp = .OutletTemp

			lclVleMethod = .VleMethod

			Horizontal = .Horizontal
			Inclined = .Inclined
			Vertical = .Vertical
			IgnoreHeadRecovery = .IgnoreHeadRecovery
			FrictionFactor = .FrictionFactor
			DamperProperties = .DamperProperties
			Elements = .Elements

			If EditPipeMode Then
				lclSegres.Copy(.SegRes)
			End If

		End With

	End Sub

	Public Sub Destroy()

		On Error Resume Next

		Dim myName As String

		myName = lclItemName
	End Sub

	''' <summary>
	''' Counts the violation categories flagged on lclSegres: Mach number, noise, rho-v-squared,
	''' vapour velocity and liquid velocity. Each category adds at most 1 even when both ends fail,
	''' so the result is 0 to 5; a Mach problem at one end plus a noise problem gives 2.
	''' </summary>
	Public Function CheckVelocityViolations() As Integer

		On Error Resume Next


		CheckVelocityViolations = 0

		With lclSegres
			If .ProbMachNo(0) Or .ProbMachNo(1) Then
				CheckVelocityViolations = 1 + CheckVelocityViolations
			End If

			If .ProbNoise Then
				CheckVelocityViolations = 1 + CheckVelocityViolations
			End If

			If .ProbRhoV2(0) Or .ProbRhoV2(1) Then
				CheckVelocityViolations = 1 + CheckVelocityViolations
			End If

			If .ProbVelVap(0) Or .ProbVelVap(1) Then
				CheckVelocityViolations = 1 + CheckVelocityViolations
			End If

			If .ProbVelLiq(0) Or .ProbVelLiq(1) Then
				CheckVelocityViolations = 1 + CheckVelocityViolations
			End If
		End With

	End Function

	Public Function TestBalanceLoop() As Short


		'real code tests balance of primary end of an unoriented segment
		'if all methods imply flow in the same direction, the segment is self oriented
		'but balanced from the end opposite its method implied flow


		Dim Temp1 As Double
		Dim Temp2 As Double
		Dim n As Double

		' Returns 1 only when exactly one end holds a test flow. That flow is copied to the other
		' end and into MolarFlow. BalEnd is 1, or 0 when the flow is negative. For example,
		' TestFlow(0) = -32767 and TestFlow(1) = -4 give TestFlow(0) = -4, MolarFlow = -4 and
		' BalEnd = 0.
		TestBalanceLoop = 0

		If lclSegres Is Nothing Or lclSegres Is Nothing Then

		Else
			Temp1 = lclSegres.TestFlow(0)
			Temp2 = lclSegres.TestFlow(1)

			If Temp1 = -32767 And Temp2 = -32767 Then
			ElseIf Temp1 <> -32767 And Temp2 <> -32767 Then
			ElseIf Temp1 = -32767 Then
				n = 0
				TestBalanceLoop = 1

				BalEnd = 1
				With lclSegres
					.TestFlow(CShort(n)) = .TestFlow(CShort(1 - n))

					'note: preserves the signal - else is the connectivity then
					'meaningless?
					.MolarFlow = .TestFlow(CShort(n))
					If .MolarFlow < 0 Then
						BalEnd = 0
					End If
				End With

			ElseIf Temp2 = -32767 Then
				n = 1
				TestBalanceLoop = 1

				BalEnd = 1
				With lclSegres

					.TestFlow(CShort(n)) = .TestFlow(CShort(1 - n))
					.MolarFlow = .TestFlow(CShort(n))
					If .MolarFlow < 0 Then
						BalEnd = 0
					End If
				End With

			End If
		End If
	End Function

	''' <summary>
	''' Walks the network outward. A pipe joins Solver.AllSeq only when exactly one of its ends is
	''' already analysed, so a pipe with both or neither neighbour analysed waits for a later visit.
	''' It then recurses into each connected unit whose ItemType is not 3 or 7.
	''' </summary>
	Public Sub AddToAnalysis(ByRef AllowTee As Boolean)


		If Analysed Then
			Return
		End If

		Dim ua As Boolean

		Dim ns As Integer

		Dim n As Integer

		ns = 0


		For n = 0 To 1

			With lclConnections(n).Con
				ua = .Analysed
			End With

			If ua Then
				ns = ns + 1
			End If

		Next n

		' ns = 1 means the walk has reached this pipe from one side only; the pipe is also removed
		' from Solver.pospipes by name.
		If ns = 1 Then
			Analysed = True
			Solver.AllSeq.Add(Me)
			Solver.pospipes.Remove(lclItemName)

			For n = 0 To 1
				If Not lclConnections(n).Con Is Nothing Then


					With lclConnections(n).Con
						'if the item at the end of the pipe is not a vessel type of unit keep going

						Select Case .ItemType
							Case 3, 7
								'pipe or tie
							Case Else
								.AddToAnalysis(AllowTee)
						End Select

					End With

				End If
			Next n

		End If

	End Sub

	''' <summary>
	''' Sizes Pseg to nodes 0..n and fills every node with a starting pressure, only when CanCalc is
	''' set. The start is the scenario pressure (or atmospheric pressure when that is unset), raised
	''' to Solver.InitPres if that is higher. For example, atmospheric 1.013, no scenario pressure
	''' and InitPres 2 give 2 everywhere.
	''' </summary>
	Public Sub InitPseg(ByRef Pres As Double)

		Dim pres1 As Double
		Dim nElements As Integer

		Dim n As Integer


		pres1 = Solver.AtmosphericPressure
		If Scenarios.Active.Pressure <> -32767 Then pres1 = Scenarios.Active.Pressure
		If Solver.InitPres > pres1 Then pres1 = Solver.InitPres

		If CanCalc Then

			If Elements = -32767 Then
				nElements = Solver.Elements
			Else
				nElements = Elements
			End If

			Pseg = New Double(nElements) {}
			For n = 0 To nElements
				Pseg(n) = pres1
			Next n

		End If

	End Sub

	Public Sub clsUnitOp_AddToAnalysis(ByRef AllowTee As Boolean) Implements IUnitOp.AddToAnalysis
		AddToAnalysis(AllowTee)
	End Sub

	Public Function clsUnitOp_AllPresKnown() As Boolean Implements IUnitOp.AllPresKnown
		clsUnitOp_AllPresKnown = AllPresKnown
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
	''' Always returns -32767.
	''' </summary>
	Private Function IUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
		IUnitOp_FlowKnown = -32767
	End Function

	Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
		clsUnitOp_ItemType = ObjectTypeConstants.ObjPipe
	End Function

	Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
		clsUnitOp_Pressure = Pressure
	End Function

	Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
	End Function

	Public Function clsUnitOp_TestBalanceConvergant() As Boolean Implements IUnitOp.TestBalanceConvergant
		clsUnitOp_TestBalanceConvergant = TestBalanceConvergant
	End Function

	Public Function clsUnitOp_TestBalanceLoop() As Short Implements IUnitOp.TestBalanceLoop
		clsUnitOp_TestBalanceLoop = TestBalanceLoop
	End Function

	Public Sub clsUnitOp_TestPressure() Implements IUnitOp.TestPressure
		TestPressure()
	End Sub

	Public Function clsUnitOp_Ignored() As Short Implements IUnitOp.Ignored
		clsUnitOp_Ignored = Ignored
	End Function

	''' <summary>
	''' Sequential material and energy balance: carries the stream at the inlet end to the outlet
	''' end (see CarryStream). The outlet is BalEnd; with LoopSys it follows the sign of MolarFlow
	''' instead (end 1 when it is not negative) and BalEnd is moved there. MolarFlow is the flow the
	''' upstream node wrote, or the analysed test flow at the inlet end if none has. Returns 1 once
	''' the outlet end is written and 0 while the flow or the inlet composition is still -32767.
	''' </summary>
	Public Function Balance(ByRef LoopSys As Boolean) As Short
		' Any runtime error jumps to NotReady and returns 0, so a failed balance is reported the
		' same way as one that is not ready.
		On Error GoTo NotReady

		Dim InEnd As Integer
		Dim OutEnd As Integer
		Dim Flow As Double

		Balance = 0

		With lclSegres
			Flow = .MolarFlow
			If LoopSys Then
				If Flow = -32767 Then Exit Function
				If Flow >= 0 Then OutEnd = 1 Else OutEnd = 0
			Else
				OutEnd = BalEnd
				' Outside loop mode, an unwritten MolarFlow falls back to the test flow at the
				' inlet end.
				If Flow = -32767 Then Flow = .TestFlow(1 - OutEnd)
				If Flow = -32767 Or Flow = -32768 Then Exit Function
			End If
			InEnd = 1 - OutEnd
			If .Phase(InEnd, 0).Composition(1) = -32767 Then Exit Function
		End With

		Call StatusUpdate(0, "B : " & ViewName)
		' BalEnd moves to the outlet before the stream is carried, so a later Pressure call starts
		' from the end just written.
		BalEnd = OutEnd
		Call CarryStream(InEnd, OutEnd, Flow)
		Call StatusUpdate(0, "")

		Balance = 1
		Exit Function

NotReady:
		Balance = 0
	End Function

	''' <summary>
	''' Loop-mode balance for NewLoopBalance. The pipe is ready once the node at its upstream end
	''' reports BalanceLoopDone; upstream is taken from the sign of the flow that node wrote, or of
	''' TestFlow(0) while it has written none. MolarFlow and both TestFlow entries then take that
	''' flow, BalEnd moves to the downstream end, and the outlet end is written as in Balance.
	''' Returns True only on the call that balances the pipe.
	''' </summary>
	Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop
		On Error GoTo NotReady

		Dim InEnd As Integer
		Dim Flow As Double
		Dim UpNode As IUnitOp

		BalanceLoop = False
		' After a successful balance, later calls return False without work until BalanceLoopDone
		' is written back to 0.
		If BlDone Then Exit Function

		With lclSegres
			Flow = .MolarFlow
			If Flow = -32767 Then Flow = .TestFlow(0)
			If Flow = -32767 Then Exit Function
			' A non-negative flow runs from end 0 to end 1; a negative flow runs the other way.
			If Flow >= 0 Then InEnd = 0 Else InEnd = 1
			UpNode = lclConnections(InEnd).Con
			If UpNode Is Nothing Then Exit Function
			If UpNode.BalanceLoopDone = 0 Then Exit Function
			If .Phase(InEnd, 0).Composition(1) = -32767 Then Exit Function
			' Writing both test flows makes TestBalanceConvergant and TestBalanceLoop treat this
			' pipe as already resolved.
			.TestFlow(0) = Flow
			.TestFlow(1) = Flow
		End With

		Call StatusUpdate(0, "B : " & ViewName)
		BalEnd = 1 - InEnd
		Call CarryStream(InEnd, 1 - InEnd, Flow)
		Call StatusUpdate(0, "")

		BlDone = True
		BalanceLoop = True
		Exit Function

NotReady:
		BalanceLoop = False
	End Function

	''' <summary>
	''' Copies the inlet-end composition to the outlet end, sets MolarFlow to Flow with MolWt,
	''' MassFlow and (if unset) RatedFlow from it, and writes the outlet state: stagnation enthalpy
	''' from the inlet plus any duty, less the kinetic energy at the outlet velocity, PH-flashed at
	''' the outlet PresProp (PT at OutletTemp when that is given). Enths, Stags, Kinetics and Temps
	''' get the element profile from node 0 (inlet) to the last node (outlet), the order Pressure
	''' passes to NewTwoPhaseDp. Heat transfer applies when it is enabled on both the solver and
	''' the pipe: a set OutletTemp, else a nonzero Duty (MW), else exchange with the surroundings
	''' solved element by element through BalanceFunction.
	''' </summary>
	Private Sub CarryStream(ByVal InEnd As Integer, ByVal OutEnd As Integer, ByVal Flow As Double)
		On Error Resume Next

		Dim nElem As Short
		Dim k As Integer
		Dim Frac As Double
		Dim MolWt As Double
		Dim KeIn As Double
		Dim KeOut As Double
		Dim StagIn As Double
		Dim StagOut As Double
		Dim Hout As Double
		Dim PresIn As Double
		Dim PresOut As Double
		Dim TempIn As Double
		Dim TempOut As Double
		Dim Guess As Double
		Dim DutyW As Double
		Dim HeatMode As Short

		If Elements = -32767 Then
			nElem = Solver.Elements
		Else
			nElem = Elements
		End If
		' The profile arrays are rebuilt when missing or when sized for a different element count.
		If Enths Is Nothing Then PreCalculate()
		If UBound(Enths) <> nElem Then PreCalculate()

		With lclSegres
			' MassFlow is molar flow times the inlet molecular weight; for example, Flow 100 and
			' MolWt 18 give 1800.
			MolWt = .Phase(InEnd, 0).Composition.MolWt
			.Phase(OutEnd, 0).Composition.Copy(.Phase(InEnd, 0).Composition)
			.MolarFlow = Flow
			.MolWt = MolWt
			.MassFlow = Flow * MolWt
			' RatedFlow is seeded only once, from the first mass flow carried.
			If .RatedFlow = -32767 Then .RatedFlow = .MassFlow

			If Solver.UseKineticEnergy = 1 Then
				' Kinetic energy per mole is 0.5 v squared times MolWt / 1000. For example, 20 m/s
				' at MolWt 18 gives 3.6; an unset velocity leaves the term at 0.
				If .Velocity(InEnd) <> -32767 Then KeIn = 0.5 * .Velocity(InEnd) ^ 2 * MolWt / 1000
				If .Velocity(OutEnd) <> -32767 Then KeOut = 0.5 * .Velocity(OutEnd) ^ 2 * MolWt / 1000
			End If
			StagIn = .Phase(InEnd, 0).Enthalpy + KeIn
			TempIn = .Temp(InEnd)

			PresIn = .PresProp(InEnd)
			PresOut = .PresProp(OutEnd)
			' A missing pressure at either end falls back to the other end's pressure.
			If PresOut <= 0 Then PresOut = PresIn
			If PresIn <= 0 Then PresIn = PresOut
			' Pseg is all zero when PreCalculate ran after InitPseg; the property pressures fill it.
			For k = 0 To nElem
				' Unset nodes get pressures interpolated linearly from inlet to outlet.
				If Pseg(k) <= 0 Then Pseg(k) = PresIn + (PresOut - PresIn) * k / nElem
			Next k

			' 0 adiabatic, 1 outlet temperature, 2 duty, 3 surroundings
			HeatMode = 0
			' Duty mode also needs a nonzero flow, which is divided by below. Surroundings mode
			' needs a mass flow above 1e-5.
			If Solver.HeatTransfer = Enums.fntYesNo.fntYes And HeatTransfer > 0 Then
				If OutletTemp <> -32767 Then
					HeatMode = 1
				ElseIf Duty <> 0 And Duty <> -32767 Then
					If Flow <> 0 Then HeatMode = 2
				ElseIf Math.Abs(.MassFlow) > 0.00001 Then
					HeatMode = 3
				End If
			End If

			Guess = TempIn
			TempOut = TempIn
			Select Case HeatMode
				Case 1
					TempOut = OutletTemp
					Call PTFlash(ViewName, modIface.VleMethod(Me), Solver.Enthalpy, PresOut, TempOut, .Phase(OutEnd, 0), .Phase(OutEnd, 1), .Phase(OutEnd, 2), .Phase(OutEnd, 3), .Phase(OutEnd, 4))
					Hout = .Phase(OutEnd, 0).Enthalpy
					' Example: a stagnation rise of -500 at Flow 360 gives 1000 x (-500) x 0.1 =
					' -50000 W.
					StagOut = Hout + KeOut
					' kJ/kmol times kmol/s gives kW.
					DutyW = 1000 * (StagOut - StagIn) * Math.Abs(Flow) / 3600
				Case 2
					DutyW = 1000000 * Duty
					' The inverse of the mode 1 conversion: 50000 W at Flow 360 adds 50000 / 0.1 x
					' 0.001 = 500 to the stagnation enthalpy.
					StagOut = StagIn + DutyW / (Math.Abs(Flow) / 3600) * 0.001
				Case 3
					' SurroundingsProfile fills the element arrays itself; the outlet takes the
					' last node, whose temperature also seeds the flash.
					DutyW = SurroundingsProfile(InEnd, nElem, KeIn, StagIn, TempIn)
					StagOut = Stags(nElem)
					If Temps(nElem) <> -32767 Then Guess = Temps(nElem)
				Case Else
					DutyW = 0
					StagOut = StagIn
			End Select

			' Every mode except the fixed outlet temperature gets its outlet state from a PH flash
			' on static enthalpy (stagnation minus outlet kinetic energy).
			If HeatMode <> 1 Then
				Hout = StagOut - KeOut
				.Phase(OutEnd, 0).Enthalpy = Hout
				Call PHFlash(ViewName, modIface.VleMethod(Me), Solver.Enthalpy, PresOut, TempOut, .Phase(OutEnd, 0), .Phase(OutEnd, 1), .Phase(OutEnd, 2), .Phase(OutEnd, 3), .Phase(OutEnd, 4), Guess)
			End If
			.Temp(OutEnd) = TempOut
			.VapourFraction(OutEnd) = .Phase(OutEnd, 1).Fraction
			Call TransportProperties(PresOut, TempOut, .Phase(OutEnd, 0), .Phase(OutEnd, 1), .Phase(OutEnd, 2), .Phase(OutEnd, 3), .Phase(OutEnd, 4))
			' Energies are per-mole values times the molar flow; Duty is stored back in MW.
			.EnthalpyEnergy(OutEnd) = Hout * Flow
			.Energy(OutEnd) = .EnthalpyEnergy(OutEnd) + KeOut * Flow
			.Duty = DutyW / 1000000

			If HeatMode <> 3 Then
				' Linear profile between the ends. For example, 4 elements from 100 to 60 give
				' Temps 100, 90, 80, 70, 60. Surroundings mode is skipped because its profile was
				' built node by node.
				For k = 0 To nElem
					Frac = k / nElem
					Kinetics(k) = KeIn + (KeOut - KeIn) * Frac
					Stags(k) = StagIn + (StagOut - StagIn) * Frac
					Enths(k) = Stags(k) - Kinetics(k)
					Temps(k) = TempIn + (TempOut - TempIn) * Frac
				Next k
			End If
		End With

	End Sub

	''' <summary>
	''' Heat exchange with the surroundings: for each element the duty (W) is found by secant
	''' iteration on the residual of BalanceFunction, marching from node 0 (inlet) to the last
	''' node. Returns the total duty in W and leaves the element profile and the averaged
	''' coefficients on SegRes.
	''' </summary>
	Private Function SurroundingsProfile(ByVal InEnd As Integer, ByVal nElem As Short, ByVal KeIn As Double, ByVal StagIn As Double, ByVal TempIn As Double) As Double
		On Error Resume Next

		Dim Phases(4) As clsPhase
		Dim k As Integer
		Dim prev As Integer
		Dim Iter As Integer
		Dim Q0 As Double, Q1 As Double, Q2 As Double
		Dim R0 As Double, R1 As Double
		Dim Total As Double
		Dim MassFlow As Double
		Dim csa As Double
		Dim Dint As Double, Dpipe As Double, Dext As Double
		Dim SurfAreaInt As Double, SurfAreaExt As Double
		Dim Orient As Short
		Dim Wind As Double
		Dim TairK As Double
		Dim HtcIn As Double, HtcConv As Double, HtcRad As Double, HtcAll As Double
		Dim Tdiff As Double, TextK As Double, tcalc As Double
		Dim SumHtc As Double, SumHtcIn As Double, SumHtcConv As Double, SumHtcRad As Double, SumText As Double

		Call InitPhases(Phases)
		Phases(0).Copy(lclSegres.Phase(InEnd, 0))
		MassFlow = Math.Abs(lclSegres.MassFlow)

		' Diameters in metres: internal, outside of the wall, and outside of the insulation. For
		' example, Internal 303.325 and Thickness 10.312 give Dpipe of about 0.324, and 50 mm of
		' insulation gives Dext of about 0.424. The surface areas are per element.
		csa = Area(Internal)
		Dint = Internal / 1000
		Dpipe = (Internal + 2 * Thickness) / 1000
		Dext = Dpipe + 2 * InsThickness / 1000
		SurfAreaInt = Math.PI * Dint * Length / nElem
		SurfAreaExt = Math.PI * Dext * Length / nElem
		' The same elevation test as Pressure, but mapped straight to 0, 1 and 2.
		If Elevation = 0 Then
			Orient = 0
		ElseIf Math.Abs(Elevation) <> Length Then
			Orient = 1
		Else
			Orient = 2
		End If
		' Unset pipe wind speed and ambient temperature fall back to the solver values; the
		' temperature is converted to kelvin with 273.16.
		If WindSpeed = -32767 Then Wind = Solver.WindSpeed Else Wind = WindSpeed
		If AmbientTemperature = -32767 Then
			TairK = Solver.AmbientTemperature + 273.16
		Else
			TairK = AmbientTemperature + 273.16
		End If

		' Node 0 is evaluated with no duty, which fills its properties and inside coefficient;
		' its stagnation enthalpy is then put back to the inlet value.
		Kinetics(0) = KeIn
		' Kinetics(0) and Stags(0) are set before the call because BalanceFunction reads them for
		' node 0.
		Stags(0) = StagIn
		Temps(0) = TempIn
		Call BalanceFunction(0, 0, 0.0#, -32767.0#, Phases, MassFlow, csa, Dext, Dpipe, Dint, SurfAreaInt, SurfAreaExt, ThermalCond, Orient, Wind, TairK, HtcIn, HtcConv, HtcRad, HtcAll, Tdiff, TextK, tcalc)
		Kinetics(0) = KeIn
		Stags(0) = StagIn
		Enths(0) = StagIn - KeIn

		Total = 0
		For k = 1 To nElem
			prev = k - 1
			Kinetics(k) = Kinetics(prev)
			Q0 = 0
			R0 = BalanceFunction(prev, k, Q0, -32767.0#, Phases, MassFlow, csa, Dext, Dpipe, Dint, SurfAreaInt, SurfAreaExt, ThermalCond, Orient, Wind, TairK, HtcIn, HtcConv, HtcRad, HtcAll, Tdiff, TextK, tcalc)
			' The residual is Q minus the duty the coefficients give, so the first step takes that
			' duty.
			Q1 = Q0 - R0
			' Secant steps on the residual. For example, Q0 = 0 with R0 = -200 gives Q1 = 200; if
			' R1 = 20, the next Q is 200 - 20 x 200 / 220, about 181.8. The loop stops when the
			' residual falls within 0.1 percent of Q plus 0.001 W, when two residuals are equal
			' (avoiding division by zero), or after 20 tries. The last Q1 is kept either way.
			For Iter = 1 To 20
				R1 = BalanceFunction(prev, k, Q1, -32767.0#, Phases, MassFlow, csa, Dext, Dpipe, Dint, SurfAreaInt, SurfAreaExt, ThermalCond, Orient, Wind, TairK, HtcIn, HtcConv, HtcRad, HtcAll, Tdiff, TextK, tcalc)
				If Math.Abs(R1) <= 0.001 * Math.Abs(Q1) + 0.001 Then Exit For
				If R1 = R0 Then Exit For
				Q2 = Q1 - R1 * (Q1 - Q0) / (R1 - R0)
				Q0 = Q1
				R0 = R1
				Q1 = Q2
			Next Iter
			' The element duty is summed, and the coefficients and external temperature from the
			' element's last evaluation are accumulated.
			Total = Total + Q1
			SumHtc = SumHtc + HtcAll
			SumHtcIn = SumHtcIn + HtcIn
			SumHtcConv = SumHtcConv + HtcConv
			SumHtcRad = SumHtcRad + HtcRad
			SumText = SumText + TextK
		Next k

		With lclSegres
			' Element averages; the external temperature is converted back to Celsius.
			.Htc = SumHtc / nElem
			.HtcInt = SumHtcIn / nElem
			.HtcConvExt = SumHtcConv / nElem
			.HtcRadExt = SumHtcRad / nElem
			.ExtTemperature = SumText / nElem - 273.16
		End With

		SurroundingsProfile = Total
	End Function
	Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
		clsUnitOp_Balance = Balance(LoopFlag)
	End Function

	Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL
		Dim BalEnd As Integer
		Dim HoldEnd As Integer ' index for far end when traversing chain
		Dim up As IUnitOp

		' An unset mass flow means nothing can be propagated yet.
		If (SegRes.MassFlow = -32767) Then
			Return False
		End If

		' Find balance end (and also work through the segment in the direction
		' of its mass flow)

		BalEnd = If(SegRes.MassFlow > 0, 0, 1) ' balance from the end with -ve flow.
		' A local BalEnd hides the field here: end 0 when the mass flow is positive, otherwise end
		' 1. HoldEnd is the end that receives the result.
		HoldEnd = 1 - BalEnd

		' If the upstream segment is a feed or equipment then initialise the SPL
		up = ConObject(BalEnd)
		' A relief or control valve at the starting end supplies the starting SPL from its source
		' data.
		If up.ItemType = ObjectTypeConstants.objReliefValve Or up.ItemType = ObjectTypeConstants.objControlValve Then
			SegRes.SPL(BalEnd) = up.SourceData.SPL
		End If

		' The SPL at the balance segment must obviously be known
		If SegRes.SPL(BalEnd) = -32767 Then Return False
		' -255 is passed to the far end unchanged.
		If SegRes.SPL(BalEnd) = -255 Then
			SegRes.SPL(HoldEnd) = -255
		Else
			Dim Attenuation As Double

			If CustomAIVAttenuation = -32767 Then
				' The default loss is 60 times length over internal diameter. For example, SPL
				' 150, Length 30 and Internal 300 give 150 - 6 = 144 at the far end.
				Attenuation = SegRes.SPL(BalEnd) - 60.0# * Me.Length / Me.Internal
			Else
				Attenuation = SegRes.SPL(BalEnd) - CustomAIVAttenuation
			End If

			SegRes.SPL(HoldEnd) = Attenuation
		End If

		Return True
	End Function
	Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef B() As Double) Implements IUnitOp.SetEquationCoefficients
		On Error Resume Next
		SetEquationCoefficients(NZ, a, B)
	End Sub

	''' <summary>
	''' Appends this pipe's row of the sparse linear system at entry NZ, advancing NZ after each
	''' entry, and sets B(Seq).
	''' </summary>
	Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef B() As Double)
		On Error Resume Next

		'*************************************************************************************
		Dim PipeLengthAtMaxDiameter As Double

		Dim FricFactor As Double

		Dim Diameter As Double

		Dim dpbydFlow As Double

		Dim Lmult As Double

		Dim den As Double

		If Lmultiply = -32767 Then
			Lmult = 1
		Else
			Lmult = Lmultiply
		End If
		With lclSegres

			'use the flag ND or not to estimate the flow
			If .Estimate = -32767 Or .Estimate = 0 Or Solver.DumbUser Then
				' With no estimate, the row has +1 and -1 on the Seq variables of the two
				' connected units and dpbydFlow on this pipe's own variable, with a right-hand
				' side of 0.
				With a(NZ)
					.equation = Seq
					.Variable = lclConnections(0).Con.Seq
					.value = 1
				End With
				NZ = NZ + 1
				With a(NZ)
					.equation = Seq
					.Variable = lclConnections(1).Con.Seq
					.value = -1
				End With
				NZ = NZ + 1


				With a(NZ)
					.equation = Seq
					.Variable = Me.Seq
					FricFactor = 0.014
					' A fixed friction factor of 0.014 turns the K terms into an extra length (K /
					' f). The 0.001 keeps the length above zero for an empty pipe.
					PipeLengthAtMaxDiameter = 0.001 + (Length * Lmult) + ((Koffset + (FricFactor * Kmultiply)) / (FricFactor))
					Diameter = Internal
					den = (SegRes.Pguess * GuessMw / 29.099)
					' The slope grows with GuessMw squared and with the absolute GuessFlow, and
					' falls with the fifth power of the diameter and with the density estimate
					' from Pguess and GuessMw.
					dpbydFlow = (-625.3 * FricFactor * PipeLengthAtMaxDiameter * GuessMw * GuessMw * Math.Abs(GuessFlow)) / (Diameter ^ 5 * den)
					.value = dpbydFlow
				End With

				NZ = NZ + 1
				B(Seq) = 0
			Else
				' With an estimate, the row simply fixes this pipe's variable to the estimate.
				With a(NZ)
					.equation = Seq
					.Variable = Me.Seq
					.value = 1
				End With
				NZ = NZ + 1

				B(Seq) = .Estimate
			End If
		End With

	End Sub
	Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef B() As Double)
	End Sub

	Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef B() As Double) Implements IUnitOp.SetMwEquationCoefficients
	End Sub

	''' <summary>
	''' Adds an equation that fixes the SeqNode variable to TestFlow(0), only when that test flow is
	''' known; ne then moves to the next equation.
	''' </summary>
	Public Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef B() As Double) Implements IUnitOp.SetPartialEquationCoefficients
		On Error GoTo DoNothing
		If lclSegres.TestFlow(0) <> -32767 Then

			a(NZ).equation = ne
			a(NZ).Variable = Me.SeqNode
			a(NZ).value = 1
			NZ = NZ + 1
			B(ne) = lclSegres.TestFlow(0)
			ne = ne + 1

		End If
		Exit Sub
DoNothing:
		Resume Next
	End Sub

	''' <summary>
	''' Sizes the node arrays to 0..n, Dp to n entries and mole to the component count. ReDim
	''' without Preserve, so every value starts at zero.
	''' </summary>
	Public Sub PreCalculate()
		On Error Resume Next

		'precalculate Segment profile if we don't have one

		Dim nElem As Short

		If Elements = -32767 Then
			nElem = Solver.Elements
		Else
			nElem = Elements
		End If

		ReDim Enths(nElem)
		ReDim Pseg(nElem)
		ReDim mole(Components.Count - 1)

		ReDim Dp(nElem - 1)
		ReDim Qualities(nElem)

		ReDim Stags(nElem)
		ReDim Temps(nElem)

		ReDim Vels(nElem)
		ReDim Enths(nElem)
		ReDim Kinetics(nElem)
		ReDim Densities(nElem)
		ReDim Viscosities(nElem)
		ReDim ThermConds(nElem)
		ReDim HeatCaps(nElem)

		ReDim HtcInts(nElem)


	End Sub

	''' <summary>
	''' Drops the main profile arrays. The next CarryStream sees Enths as Nothing and calls
	''' PreCalculate again.
	''' </summary>
	Public Sub PostCalculate()
		On Error Resume Next

		Enths = Nothing
		Pseg = Nothing
		Temps = Nothing
		Vels = Nothing
		mole = Nothing
		Dp = Nothing
		Stags = Nothing
		Temps = Nothing
		Vels = Nothing
		Enths = Nothing
		Kinetics = Nothing

	End Sub

	Private Function BalanceFunction(ByRef prev As Integer, ByRef Elem As Integer, ByRef DutySpec As Double, ByRef DutyLimit As Double, _
	ByRef Phases() As clsPhase, ByRef MassFlow As Double, ByRef csa As Double, ByRef Dext As Double, ByRef Dpipe As Double, ByRef Dint As Double, ByRef SurfAreaInt As Double, ByRef SurfAreaExt As Double, ByRef ThermCond As Double, ByRef Orient As Short, ByRef WindSpeed As Double, ByRef TairK As Double, ByRef HtcInt As Double, ByRef HtcConvExt As Double, ByRef HtcRadExt As Double, ByRef Htc As Double, ByRef Tdiff As Double, ByRef TextK As Double, ByRef tcalc As Double) As Double

		'****************************************************************
		'*  Routine: BalanceFunction
		'*  Purpose: Calculates temperature for the NewTwoPhaseDp function.
		'****************************************************************

		On Error Resume Next

		Dim DpDuty As Double

		Dim MolarFlow As Double

		Dim ErrCode As Integer

		Dim Iter As Integer

		Dim s As Double

		Dim Tsurf As Double

		Dim p1 As Double

		Dim p2 As Double

		Dim p3 As Double

		Dim TmpIsConverged As Boolean

		'*****************************************************************
		'Firstly estimate the pressure for the given segment based on
		'the current heat duty input and an estimate on what the heat
		'transfer coefficient will be.
		'*****************************************************************

		MolarFlow = MassFlow / 3600 / Phases(0).MolWt

		' Converts the element duty in W to a change in kJ/kmol. MolarFlow here is in kmol/s; for
		' example, -1000 W at 0.01 kmol/s gives -100.
		DpDuty = DutySpec / MolarFlow * 0.001

		' The element's enthalpy is the previous node's stagnation enthalpy, less this node's
		' kinetic energy, plus the duty.
		Enths(Elem) = Stags(prev) - Kinetics(Elem) + DpDuty
		Phases(0).Enthalpy = Enths(Elem)

		IgnoreError = True

		ErrCode = PHFlash(ViewName, modIface.VleMethod(Me), Solver.Enthalpy, Pseg(Elem), Temps(Elem), Phases(0), Phases(1), Phases(2), Phases(3), Phases(4), -32767)

		If ErrCode = 0 Then
			'try again with Ke=0; if all else fails

			IgnoreError = False

			' A failed flash (ErrCode 0) is retried with the kinetic energy dropped.
			Kinetics(Elem) = 0
			Enths(Elem) = Stags(prev) - Kinetics(Elem) + DpDuty
			Phases(0).Enthalpy = Enths(Elem)

			ErrCode = PHFlash(ViewName, modIface.VleMethod(Me), Solver.Enthalpy, Pseg(Elem), Temps(Elem), Phases(0), Phases(1), Phases(2), Phases(3), Phases(4), -32767)
		End If

		tcalc = Temps(Elem)

		IgnoreError = False

		'*****************************************************************
		'Now make a backward euler estimate on the duty that these physical
		'properties give.
		'*****************************************************************
		ErrCode = TransportProperties(Pseg(Elem), Temps(Elem), Phases(0), Phases(1), Phases(2), Phases(3), Phases(4))

		' Node properties are stored per node; heat capacity is divided by MolWt to give a
		' per-mass value.
		Viscosities(Elem) = Phases(0).Viscosity
		Densities(Elem) = Phases(0).density
		ThermConds(Elem) = Phases(0).ThermCond
		HeatCaps(Elem) = Phases(0).HeatCap / Phases(0).MolWt

		Vels(Elem) = Math.Abs(MassFlow) / (Densities(Elem) * csa * 3600)

		Qualities(Elem) = Phases(1).Fraction

		If Solver.UseKineticEnergy = 1 Then
			Kinetics(Elem) = 0.5 * (Vels(Elem) ^ 2) * Phases(0).MolWt / 1000
		Else
			Kinetics(Elem) = 0
		End If
		Stags(Elem) = Enths(Elem) + Kinetics(Elem)

		' Negative properties fall back to the previous node. At node 0, the Elem - 1 index is out
		' of range, so On Error Resume Next leaves the value unchanged.
		If Viscosities(Elem) < 0 Then Viscosities(Elem) = Viscosities(Elem - 1)
		If Densities(Elem) < 0 Then Densities(Elem) = Densities(Elem - 1)
		If ThermConds(Elem) < 0 Then ThermConds(Elem) = ThermConds(Elem - 1)
		If HeatCaps(Elem) < 0 Then HeatCaps(Elem) = HeatCaps(Elem - 1)


		'************************************************************************
		'Calculate bulk values
		'************************************************************************
		p1 = 0.5 * (Temps(Elem) + Temps(prev))
		' p1 is the mean bulk temperature in Celsius, and p2 the same value in kelvin. A positive
		' Tdiff (air hotter than fluid) gives a positive duty into the fluid.
		p2 = p1 - -273.16
		Tdiff = TairK - p2

		' -1 marks that there is no previous surface temperature yet.
		p3 = -1
		If p2 > TairK Then
			'Starting guess for Text if we have high bulk temperature
			TextK = TairK + 0.01 * Math.Abs(p2 - TairK)
		Else
			'Starting guess for Text if we have low bulk temperature
			TextK = TairK - 0.01 * Math.Abs(p2 - TairK)
		End If

		TmpIsConverged = False



		For Iter = 1 To 50
			'*************************************************************
			'Estimate the inner htc
			'*************************************************************
			ErrCode = HtcExternal(WindSpeed, TairK, TextK, Dext, Orient, HtcConvExt, ExternalMedium)

			' The radiative coefficient applies only when both flags are on and the fluid is
			' hotter than the air. It is the linearised form epsilon x sigma x (T^4 - Ta^4) / (T -
			' Ta), and equal temperatures leave it unset.
			If RadiativeExternal = 1 And Solver.RadiativeExternal = 1 Then
				If p2 > TairK Then
					If TextK <> TairK Then
						HtcRadExt = 0.0000000568 * Emissivity * (TextK ^ 4 - TairK ^ 4) / (TextK - TairK)
					Else ' tdiff = 0
						HtcRadExt = -32767
					End If

				Else
					HtcRadExt = 0
				End If
			Else
				HtcRadExt = -32767
			End If

			If RadiativeExternal = 1 And Solver.RadiativeExternal = 1 And (Not HtcRadExt = -32767) Then
				p1 = HtcConvExt + HtcRadExt
			Else
				p1 = HtcConvExt
			End If

			' The surface temperature needed to pass DutySpec through the outside coefficient. For
			' example, -500 W over 1 square metre at h = 10 gives the air temperature plus 50 K.
			Tsurf = TairK - DutySpec / (SurfAreaExt * p1)

			'*************************************************************
			'Tsurf is now calculated, so introduce a damping function, which
			'restricts changes in the surface temperature to lie within the
			'bulk temperature and the air temperature
			'*************************************************************
			Dim TDELTA As Double = 0.001
			' The surface temperature is kept strictly between the bulk and air temperatures,
			' 0.001 K inside either limit.
			If p2 > TairK Then
				If Tsurf >= p2 Then
					Tsurf = p2 - TDELTA
				ElseIf Tsurf <= TairK Then
					Tsurf = TairK + TDELTA
				End If
			Else
				If Tsurf <= p2 Then
					Tsurf = p2 + TDELTA
				ElseIf Tsurf >= TairK Then
					Tsurf = TairK - TDELTA
				End If
			End If

			' After the first pass, each new estimate is averaged with the previous one. The loop
			' stops when the change is under 0.001 K, or after 50 passes.
			If Not (p3 = -1) Then
				TextK = 0.5 * (p3 + Tsurf)
			Else
				TextK = Tsurf
			End If

			If Math.Abs(TextK - p3) < 0.001 Then
				TmpIsConverged = True
				Exit For
			Else
				p3 = TextK
			End If

		Next Iter

		' The inside coefficient at this node is averaged with the previous node's value.
		ErrCode = HtcInternal(Densities(Elem), Viscosities(Elem), ThermConds(Elem), HeatCaps(Elem), Vels(Elem), TextK, TairK, Dint, Orient, HtcInts(Elem))

		HtcInt = 0.5 * (HtcInts(Elem) + HtcInts(prev))

		'***************************************************
		'Conductance calculation
		'***************************************************
		p3 = 1 / (p1 * Dext)

		' A non-positive insulation conductivity leaves out the insulation term. In the series
		' sum, p1 still holds the outside coefficient; p1, p2 and p3 are reused for the resistance
		' terms.
		If InsConductivity > 0 Then
			s = 0.5 * Math.Log(Dext / Dpipe) / InsConductivity
		Else
			s = 0
		End If

		p2 = 0.5 * Math.Log(Dpipe / Dint) / ThermCond

		p1 = 1 / (HtcInt * Dint)

		' The overall coefficient refers to the inside surface: the outside film, insulation, wall
		' and inside film resistances are summed per unit diameter. Its duty over the element area
		' is compared with DutySpec, and the difference is returned as the residual.
		Htc = 1 / (Dint * (p3 + s + p2 + p1))

		'************************************************************
		'Calculate the heat duty at end segment based on the temperature
		'change in the segment.
		'************************************************************
		DpDuty = Htc * SurfAreaInt * Tdiff

		'*************************************************************
		'Check the calculated duty versus the duty limit due to phase changes
		'*************************************************************

		If Math.Abs(DpDuty) > Math.Abs(DutyLimit) And Not DutyLimit = -32767 Then
			' The cap applies only when DutyLimit is set; every call in this class passes -32767,
			' so it is not applied there.
			DpDuty = DutyLimit
		End If

		'*************************************************************
		'Return the result, that is the difference from the actual duty
		'for use in a Newton-Raphson iteration.
		'*************************************************************

		BalanceFunction = DutySpec - DpDuty

	End Function

	''' <summary>
	''' Hands this pipe to the shared modIface routine as an IUnitOp.
	''' </summary>
	Public Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag

		Dim px As IUnitOp = Me

		Call modIface.PropagatePressureFlag(px)

	End Sub

End Class
