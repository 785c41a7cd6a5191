''' <summary>
''' Declares the members a network element offers the solver: a numbered connection table, balance,
''' pressure and sizing steps, flags for flow testing, tearing and loop analysis, values stored
''' between loop iterations, hooks that fill linear equation rows, and geometry, valve and source
''' inputs. In SourceCommon, ConObject(0) is read as the pipe a source is attached to, and
''' ConIndex(0) as the end of that pipe's segment results the source feeds; an end of 1 reverses the
''' sign of the flow written there. The same routines read SourceData for the source record,
''' Diameter with -32767 meaning unset, and ViewName for status text and flash calls.
''' </summary>
Public Interface IUnitOp
    Property Analysed() As Boolean
    Function AllPresKnown() As Boolean
    Function Balance(ByRef LoopFlag As Boolean) As Short
    Function CalculateSPL() As Boolean
    Sub ConClear(ByRef ObjectName As String)
    ReadOnly Property ConCount() As Integer
    ReadOnly Property ConFull() As Boolean
    ''' <summary>
    ''' As the Default property, obj(i) reads obj.ConIndex(i); SourceCommon uses the value for index
    ''' 0 both as a segment index and to choose the flow sign.
    ''' </summary>
    Default Property ConIndex(ByVal Index As Integer) As Integer

    Sub ConKill(ByRef Name As String)

    Property ConObject(ByVal Index As Integer) As IUnitOp
    Sub ConSet(ByVal Index As Integer, ByRef item As IUnitOp, ByVal ItemIndex As Integer)

    Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)
    ReadOnly Property ConFirstFree() As Short
    Function FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer
    ReadOnly Property ItemDescription() As String
    Property itemName() As String
    Function ItemType() As Integer
    Function Ignored() As Short
    Property Location() As String

    Function Pressure() As Boolean
    Sub Destroy()
    Function TestBalanceConvergant() As Boolean
    Sub TestPressure()
    ReadOnly Property ViewName() As String
    Function TestBalanceLoop() As Short
    Sub AddToAnalysis(ByRef AllowTee As Boolean)

    'Mark a pipe as a tear.
    Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean
    ''' <summary>
    ''' SourceTestBalanceConvergant returns False at once while this is True, so a source already
    ''' tested is not seeded again.
    ''' </summary>
    Property TestDone() As Boolean
    ''' <summary>
    ''' SourceTestBalanceConvergant sets this False for an ignored pipe or source, and True once it
    ''' has seeded a test flow.
    ''' </summary>
    Property CanCalc() As Boolean
    '''''''''''''''
    ' New for V7
    Property IsTear() As Boolean
    Property DoneIter() As Boolean
    '' new for 7.10
    Property TearIndex() As Integer
    ''---------------
    Property BalEnd() As Integer
    Property InEnd() As Integer
    Property TearEnd() As Integer
    Property Error_Renamed() As Double
    Property TearFactor() As Double
    'storage locations during loop calculations
    Property PresBody() As Double
    Property VelBody() As Double
    Property DenBody() As Double
    Property SonicBody() As Double
    Property AnalysisDir() As Short
    Property CannotTear() As Short
    ReadOnly Property Key() As String
    '::::::::::::::::::::::::::::::::::::::::::::::::::::::::
    Property HasPressure() As Boolean
    Property Seq() As Integer

    Sub SetEquationCoefficients(ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
    Property TempConName(ByVal Index As Integer) As String
    Property SegRes() As clsSegRes
    Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
    Property SeqNode() As Integer
    Property VleMethod() As Integer
    Property FlowPath() As Dictionary(Of String, IUnitOp)
    Property SourceData() As clsSourceData
    Property UseClass() As Short 'allow write to classes read from database
    Property Elevation() As Double
    Property Internal() As Double
    Property Thickness() As Double
    Property Kmultiply() As Double
    Property Koffset() As Double
    Property Length() As Double
    Property Roughness() As Double
    Property Material() As Short
    Property Nominal() As String
    Property Schedule() As String
    Property Diameter() As Double
    Property ValveArea() As Double
    Property ValveCount() As Short
    Property Orifice() As String
    Property MechPres() As Double
    Property MAWP() As Double
    Property ValveType() As Short
    Property SeqList() As Short
    Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean
    Property BalanceLoopDone() As Short 'in simultaneous solution, this distinguishes  bcu's to be solved.
    Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
    Property CanSize() As Boolean
    Sub PropagatePressureFlag()
    ' new for V2003
    Property SPLDone() As Boolean

End Interface
