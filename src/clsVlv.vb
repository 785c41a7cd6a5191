' Models a control valve as a source with a single outlet: one connection slot links it to a pipe
' end, a clsSourceData object carries its flow, pressure, temperature and composition, and up to
' three clsInletPipe objects hold the upstream pipe geometry. Most IUnitOp members are private
' forwarders to public members, and many interface properties keep no state or throw
' NotImplementedException, because geometry is read from the inlet pipes instead. Balancing,
' pressure and convergence tests go through SourceCommon. The valve writes its own rows into the
' solver's flow and molecular-weight equation systems and computes SPL from its source data.
' AddToScenarios ties the valve's SourceData to the entry held by the current scenario.
Partial Public Class clsVlv
    Implements IUnitOp, ISource
    'Handles control valve as an AUO type

    Private Const Ver As Integer = 4
    ''' <summary>
    ''' Upper-cased copy of the item name, kept in step by both itemName setters and exposed as Key.
    ''' </summary>
    Private lclKey As String
    Private lclVersion As Integer
    Private lclItemName As String
    Private lclLocation As String
    ''' <summary>
    ''' The only connection slot (index 0, the outlet): Con is the attached object and Idx is the
    ''' end of that object it connects to; Idx = -32767 marks the slot as free for ConFull, ConUsed
    ''' and ConFirstFree.
    ''' </summary>
    Private lclConnections(0) As tObjConn
    Private lclDiameter As Double
    ''' <summary>
    ''' Upstream pipes, capped at three by AddInletPipe; GetAttachedInternal reads the last one, so
    ''' the list is expected to be non-empty.
    ''' </summary>
    Private lclInletPipes As New List(Of clsInletPipe)
    ''' <summary>
    ''' Current source data; after AddToScenarios it is the same object the current scenario holds,
    ''' so edits through SourceData reach that scenario.
    ''' </summary>
    Private lclSourceData As clsSourceData

    ''' <summary>
    ''' Sets defaults in this order: the IControlValve companion gets a back-reference to this
    ''' valve, the connection slot, diameter and CustomAIVAttenuation take the -32767 marker, and
    ''' one blank inlet pipe is added so the pipe list is never empty after construction.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        ControlValve = New IControlValve()
        ControlValve.VlvRef = Me

        lclVersion = Ver
        lclConnections(0).Con = Nothing
        lclConnections(0).Idx = -32767
        ' Assigned through the property rather than the field so lclKey is set along with the
        ' name.
        itemName = ""
        lclLocation = Nothing
        lclDiameter = -32767
        lclSourceData = New clsSourceData
        lclSourceData.itemName = lclItemName
        BalEnd = 0
        CustomAIVAttenuation = -32767
        AddInletPipe(New clsInletPipe)
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        ' Dispose releases the references; under On Error Resume Next any failure inside it is
        ' swallowed.
        Dispose()
    End Sub

    Public Sub Dispose()
        On Error Resume Next
        Dim k As Short

        ' References are dropped and the ControlValve back-reference is cut on both sides, so the
        ' valve and its companion no longer point at each other.
        lclSourceData = Nothing
        For k = 0 To 0
            If lclConnections(k).Con IsNot Nothing Then lclConnections(k).Con = Nothing
        Next
        If FlowPath IsNot Nothing Then
            ' Clearing before release empties the dictionary for any other holder of the same
            ' instance as well.
            FlowPath.Clear()
            FlowPath = Nothing
        End If
        If ControlValve IsNot Nothing Then
            ControlValve.VlvRef = Nothing
            ControlValve = Nothing
        End If
        If Nodes IsNot Nothing Then
            If Nodes.ControlValves IsNot Nothing Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' At most three pipes are kept; a fourth or later call returns silently without adding and
    ''' without raising an error.
    ''' </summary>
    Public Sub AddInletPipe(ByVal inPipe As clsInletPipe)
        If lclInletPipes.Count >= 3 Then Exit Sub
        lclInletPipes.Add(inPipe)
    End Sub
    Public Sub DeleteInletPipe(ByVal inPipe As clsInletPipe)
        ' List.Remove returns False and changes nothing when the pipe is not in the list, so
        ' deleting an unknown pipe is harmless.
        lclInletPipes.Remove(inPipe)
    End Sub
    Public Sub ClearInletPipes()
        lclInletPipes.Clear()
    End Sub
    Public Function GetInletPipe(ByVal i As Integer) As clsInletPipe Implements ISource.GetInletPipe
        ' No range check here, so an index outside 0 to InletPipesCount - 1 raises
        ' ArgumentOutOfRangeException to the caller.
        Return lclInletPipes(i)
    End Function

    Public Function GetIndex(ByVal inPipe As clsInletPipe) As Integer
        ' Returns -1 when the pipe is not held; matching is by reference unless clsInletPipe
        ' overrides Equals.
        Return lclInletPipes.IndexOf(inPipe)
    End Function

    Public Function InletPipesCount() As Integer Implements ISource.InletPipesCount
        Return lclInletPipes.Count
    End Function

    Public Function GetAttachedInternal() As Double Implements ISource.GetAttachedInternal
        ' Takes the internal value of the last inlet pipe. With three pipes that is index 2; with
        ' an empty list the index would be -1 and List raises.
        Return lclInletPipes(lclInletPipes.Count - 1).Internal
    End Function

    ''' <summary>
    ''' Creates one clsSourceData per scenario. With no ScenData every scenario gets a copy of the
    ''' current SourceData; otherwise scenario ip (1-based) copies ScenData.Item(ip). Each copy
    ''' takes this valve's name.
    ''' </summary>
    Public Sub AddToScenarios(ByRef Flag As Boolean, Optional ByRef ScenData As Object = Nothing)
        On Error Resume Next
        Dim ip As Integer
        Dim Src As clsSourceData
        Dim IsBaseCase As Boolean
        Dim ZScen As clsScenario

        ip = 0
        ' ip counts from 1, matching both ScenData.Item and the Scenarios.Current index.
        For Each ZScen In Scenarios
            ip = ip + 1
            Src = New clsSourceData
            IsBaseCase = False
            If IsNothing(ScenData) = True Then IsBaseCase = True
            If ScenData Is Nothing Then IsBaseCase = True
            If IsBaseCase = True Then
                Src.Copy(SourceData)
                Src.itemName = itemName
            Else
                Src.Copy(ScenData.Item(ip))
                Src.itemName = itemName
            End If
            ZScen.SourceData.Add(Src)
            ' The copy made for the current scenario replaces lclSourceData, so the valve and that
            ' scenario share one object from here on; for example, with three scenarios and
            ' Current = 2, the second copy becomes SourceData.
            If ip = Scenarios.Current Then
                lclSourceData = Nothing
                lclSourceData = Src
            End If
        Next
    End Sub

    ''' <summary>
    ''' True unless a connected pipe still shows -32767 for the pressure at the end this valve is
    ''' attached to; an empty slot is skipped and so counts as known.
    ''' </summary>
    Public Function AllPresKnown() As Boolean
        On Error Resume Next
        Dim i As Integer
        Dim Pipe As clsPipe

        AllPresKnown = True
        For i = 0 To ConCount() - 1
            Pipe = lclConnections(i).Con
            If Pipe IsNot Nothing Then
                ' PresProp is indexed by the pipe end stored in Idx, so the check reads the
                ' pressure at the joined end, not the pipe's other end.
                If Pipe.SegRes.PresProp(lclConnections(i).Idx) = -32767 Then
                    AllPresKnown = False
                    Exit For
                End If
            End If
        Next
    End Function

    Public Function TestBalanceLoop() As Short
        On Error Resume Next
        TestBalanceLoop = SourceCommon.SourceTestBalanceLoop(Me)
    End Function

    Public Function Balance(ByRef LoopSys As Boolean) As Short
        Return SourceCommon.SourceBalance(Me, LoopSys)
    End Function

    ''' <summary>
    ''' Removes this valve's entry from every scenario by name, trying the upper-cased name when the
    ''' first removal raises an error.
    ''' </summary>
    Public Sub DeleteFromScenarios()
        On Error Resume Next
        Dim ZScen As clsScenario
        Dim localItemName As String
        localItemName = lclItemName
        For Each ZScen In Scenarios
            ZScen.SourceRemove(localItemName)
            ' Err is still set from the first attempt here because On Error Resume Next is in
            ' force.
            If Err.Number <> 0 Then ZScen.SourceRemove(UCase(localItemName))
        Next
    End Sub

    ''' <summary>
    ''' Frees the first used slot whose attached object's name matches ObjectName, ignoring case
    ''' (CompareMethod.Text), and resets Idx to the free marker so ConFull and ConFirstFree report
    ''' the slot as open again.
    ''' </summary>
    Public Sub ConClear(ByRef ObjectName As String)
        On Error Resume Next
        Dim k As Integer

        For k = 0 To ConCount() - 1
            If lclConnections(k).Idx <> -32767 Then
                If StrComp(lclConnections(k).Con.itemName, ObjectName, CompareMethod.Text) = 0 Then
                    lclConnections(k).Idx = -32767
                    lclConnections(k).Con = Nothing
                    Exit For
                End If
            End If
        Next
    End Sub

    Public ReadOnly Property ConCount() As Integer
        Get
            On Error Resume Next
            ' Fixed at one: the valve has only the outlet slot, and every loop over connections in
            ' this class runs for index 0 only.
            ConCount = 1
        End Get
    End Property

    Public ReadOnly Property ConFull() As Boolean
        Get
            On Error Resume Next
            ConFull = True
            If lclConnections(0).Idx = -32767 Then ConFull = False
        End Get
    End Property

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
            ' Indexes other than 0 leave the property at its String default, Nothing.
            If Index <> 0 Then Exit Property
            ConName = "Outlet"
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
            ConFirstFree = -32767
            ' 0 when the outlet slot is free, otherwise -32767, meaning there is no free slot.
            If lclConnections(0).Idx = -32767 Then ConFirstFree = 0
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

    Public Property Diameter() As Double
        Get
            On Error Resume Next
            Diameter = lclDiameter
        End Get
        Set(ByVal Value As Double)
            On Error Resume Next
            lclDiameter = Value
        End Set
    End Property

    Public ReadOnly Property ItemDescription() As String
        Get
            On Error Resume Next
            ItemDescription = "Control Valve"
        End Get
    End Property

    Public Property itemName() As String
        Get
            On Error Resume Next
            itemName = lclItemName
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            ' The name and the upper-cased key are always written together; the interface setter
            ' repeats the same pair.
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

    Public Property SourceData() As clsSourceData
        Get
            On Error Resume Next
            SourceData = lclSourceData
        End Get
        Set(ByVal Value As clsSourceData)
            On Error Resume Next
            lclSourceData = Value
        End Set
    End Property

    Public ReadOnly Property ViewName() As String
        Get
            On Error Resume Next
            ' Display name is derived from the item name by TrimKey.
            ViewName = TrimKey(lclItemName)
        End Get
    End Property

    Private Property clsUnitOp_Analysed() As Boolean Implements IUnitOp.Analysed
        Get
            Return Analysed
        End Get
        Set(ByVal Value As Boolean)
            Analysed = Value
        End Set
    End Property

    ''' <summary>
    ''' The private members from here on map IUnitOp onto the public members; some interface setters
    ''' write lclConnections directly and so run without the On Error handler the public setters
    ''' use.
    ''' </summary>
    Private ReadOnly Property clsUnitOp_ConCount() As Integer Implements IUnitOp.ConCount
        Get
            Return ConCount
        End Get
    End Property

    Private Property clsUnitOp_Item(ByVal Index As Integer) As Integer Implements IUnitOp.ConIndex
        Get
            Return ConIndex(Index)
        End Get
        Set(ByVal Value As Integer)
            lclConnections(Index).Idx = Value
        End Set
    End Property

    Private ReadOnly Property clsUnitOp_ConFirstFree() As Short Implements IUnitOp.ConFirstFree
        Get
            Return ConFirstFree
        End Get
    End Property

    Private ReadOnly Property clsUnitOp_ConFull() As Boolean Implements IUnitOp.ConFull
        Get
            Return ConFull
        End Get
    End Property

    Private Property clsUnitOp_ConObject(ByVal Index As Integer) As IUnitOp Implements IUnitOp.ConObject
        Get
            Return ConObject(Index)
        End Get
        Set(ByVal Value As IUnitOp)
            lclConnections(Index).Con = Value
        End Set
    End Property

    Private ReadOnly Property clsUnitOp_ItemDescription() As String Implements IUnitOp.ItemDescription
        Get
            Return ItemDescription
        End Get
    End Property

    Private Property clsUnitOp_itemName() As String Implements IUnitOp.itemName
        Get
            Return itemName
        End Get
        Set(ByVal Value As String)
            lclItemName = Value
            lclKey = UCase(Value)
        End Set
    End Property

    Private Property clsUnitOp_Location() As String Implements IUnitOp.Location
        Get
            Return Location
        End Get
        Set(ByVal Value As String)
            lclLocation = Value
        End Set
    End Property

    Private ReadOnly Property clsUnitOp_ViewName() As String Implements IUnitOp.ViewName
        Get
            Return ViewName
        End Get
    End Property

    Public TestDone As Boolean

    Private Property clsUnitOp_TestDone() As Boolean Implements IUnitOp.TestDone
        Get
            Return TestDone
        End Get
        Set(ByVal Value As Boolean)
            TestDone = Value
        End Set
    End Property

    Public CanCalc As Boolean

    Private Property clsUnitOp_CanCalc() As Boolean Implements IUnitOp.CanCalc
        Get
            Return CanCalc
        End Get
        Set(ByVal Value As Boolean)
            CanCalc = Value
        End Set
    End Property

    ''' <summary>
    ''' These interface properties keep no state: getters return the type default (False, 0 or
    ''' Nothing) and setters discard the value.
    ''' </summary>
    Public Property IsTear() As Boolean Implements IUnitOp.IsTear
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Property DoneIter() As Boolean Implements IUnitOp.DoneIter
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Property TearIndex() As Integer Implements IUnitOp.TearIndex
        Get
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Set to 0 at construction; the IUnitOp.BalEnd property below neither reads nor writes this
    ''' field.
    ''' </summary>
    Public BalEnd As Integer

    Private Property clsUnitOp_BalEnd() As Integer Implements IUnitOp.BalEnd
        Get
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Property InEnd() As Integer Implements IUnitOp.InEnd
        Get
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Property TearEnd() As Integer Implements IUnitOp.TearEnd
        Get
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Property Error_Renamed() As Double Implements IUnitOp.Error_Renamed
        Get
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    Public Property TearFactor() As Double Implements IUnitOp.TearFactor
        Get
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    Public Property PresBody() As Double Implements IUnitOp.PresBody
        Get
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    Public Property DenBody() As Double Implements IUnitOp.DenBody
        Get
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    Public Property VelBody() As Double Implements IUnitOp.VelBody
        Get
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    Public Property SonicBody() As Double Implements IUnitOp.SonicBody
        Get
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    Public AnalysisDir As Short

    Private Property clsUnitOp_AnalysisDir() As Short Implements IUnitOp.AnalysisDir
        Get
            Return AnalysisDir
        End Get
        Set(ByVal Value As Short)
            AnalysisDir = Value
        End Set
    End Property

    Public Property CannotTear() As Short Implements IUnitOp.CannotTear
        Get
        End Get
        Set(ByVal Value As Short)
        End Set
    End Property

    ''' <summary>
    ''' Upper-cased name, as kept in lclKey by the itemName setters.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Return lclKey
        End Get
    End Property

    Private ReadOnly Property KeyIface() As String Implements IUnitOp.Key
        Get
            On Error Resume Next
            KeyIface = lclKey
        End Get
    End Property

    Public HasPressure As Boolean

    Private Property clsUnitOp_HasPressure() As Boolean Implements IUnitOp.HasPressure
        Get
            On Error Resume Next
            clsUnitOp_HasPressure = HasPressure
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next
            HasPressure = Value
        End Set
    End Property

    Public Seq As Integer

    Private Property clsUnitOp_Seq() As Integer Implements IUnitOp.Seq
        Get
            On Error Resume Next
            clsUnitOp_Seq = Seq
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            Seq = Value
        End Set
    End Property

    ''' <summary>
    ''' TempName is stored per connection slot; index 0 is the only valid slot.
    ''' </summary>
    Public Overloads Property TempConName(ByVal Index As Integer) As String
        Get
            TempConName = lclConnections(Index).TempName
        End Get
        Set(ByVal Value As String)
            lclConnections(Index).TempName = Value
        End Set
    End Property

    Private Property clsUnitOp_TempConName(ByVal Index As Integer) As String Implements IUnitOp.TempConName
        Get
            Return lclConnections(Index).TempName
        End Get
        Set(ByVal Value As String)
            lclConnections(Index).TempName = Value
        End Set
    End Property

    Public Property SegRes() As clsSegRes Implements IUnitOp.SegRes
        Get
        End Get
        Set(ByVal Value As clsSegRes)
        End Set
    End Property

    Public SeqNode As Integer

    Private Property clsUnitOp_SeqNode() As Integer Implements IUnitOp.SeqNode
        Get
            On Error Resume Next
            clsUnitOp_SeqNode = SeqNode
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            SeqNode = Value
        End Set
    End Property

    ''' <summary>
    ''' Read from the current SourceData, so the value follows scenario switches; the setter ignores
    ''' its value.
    ''' </summary>
    Public Property VleMethod() As Integer Implements IUnitOp.VleMethod
        Get
            Return SourceData.VleMethod
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Shared with the solver through IUnitOp.FlowPath; Dispose clears and releases it.
    ''' </summary>
    Public FlowPath As Dictionary(Of String, IUnitOp)

    Private Property clsUnitOp_FlowPath() As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath
        Get
            Return FlowPath
        End Get
        Set(ByVal Value As Dictionary(Of String, IUnitOp))
            FlowPath = Value
        End Set
    End Property

    Private Property clsUnitOp_SourceData() As clsSourceData Implements IUnitOp.SourceData
        Get
            Return SourceData
        End Get
        Set(ByVal Value As clsSourceData)
            SourceData = Value
        End Set
    End Property

    ''' <summary>
    ''' Pipe geometry is not kept on the valve: every read or write of this and the following
    ''' geometry properties throws NotImplementedException. Geometry is held on the clsInletPipe
    ''' objects returned by GetInletPipe.
    ''' </summary>
    Public Property UseClass() As Short Implements IUnitOp.UseClass
        Get
            Throw New NotImplementedException("Control Valve do not implement UseClass Property")
        End Get
        Set(ByVal Value As Short)
            Throw New NotImplementedException("Control Valve do not implement UseClass Property")
        End Set
    End Property

    Public Property Elevation() As Double Implements IUnitOp.Elevation
        Get
            Throw New NotImplementedException("Control Valve do not implement Elevation Property")
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException("Control Valve do not implement Elevation Property")
        End Set
    End Property

    Public Property Internal() As Double Implements IUnitOp.Internal
        Get
            Throw New NotImplementedException("Control Valve do not implement Internal Property")
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException("Control Valve do not implement Internal Property")
        End Set
    End Property

    Public Property Thickness() As Double Implements IUnitOp.Thickness
        Get
            Throw New NotImplementedException("Control Valve do not implement Thickness Property")
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException("Control Valve do not implement Thickness Property")
        End Set
    End Property

    Public Property Kmultiply() As Double Implements IUnitOp.Kmultiply
        Get
            Throw New NotImplementedException("Control Valve do not implement Kmultiply Property")
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException("Control Valve do not implement Kmultiply Property")
        End Set
    End Property

    Public Property Koffset() As Double Implements IUnitOp.Koffset
        Get
            Throw New NotImplementedException("Control Valve do not implement Koffset Property")
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException("Control Valve do not implement Koffset Property")
        End Set
    End Property

    Public Property Length() As Double Implements IUnitOp.Length
        Get
            Throw New NotImplementedException("Control Valve do not implement Length Property")
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException("Control Valve do not implement Length Property")
        End Set
    End Property

    Public Property Roughness() As Double Implements IUnitOp.Roughness
        Get
            Throw New NotImplementedException("Control Valve do not implement Roughness Property")
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException("Control Valve do not implement Roughness Property")
        End Set
    End Property

    Public Property Material() As Short Implements IUnitOp.Material
        Get
            Throw New NotImplementedException("Control Valve do not implement Material Property")
        End Get
        Set(ByVal Value As Short)
            Throw New NotImplementedException("Control Valve do not implement Material Property")
        End Set
    End Property

    Public Property Nominal() As String Implements IUnitOp.Nominal
        Get
            Throw New NotImplementedException("Control Valve do not implement Nominal Property")
        End Get
        Set(ByVal Value As String)
            Throw New NotImplementedException("Control Valve do not implement Nominal Property")
        End Set
    End Property

    Public Property Schedule() As String Implements IUnitOp.Schedule
        Get
            Throw New NotImplementedException("Control Valve do not implement Schedule Property")
        End Get
        Set(ByVal Value As String)
            Throw New NotImplementedException("Control Valve do not implement Schedule Property")
        End Set
    End Property

    Private Property clsUnitOp_Diameter() As Double Implements IUnitOp.Diameter
        Get
            Return Diameter
        End Get
        Set(ByVal Value As Double)
            Diameter = Value
        End Set
    End Property

    ''' <summary>
    ''' Valve-sizing properties report the fixed -32767 marker (or Nothing for Orifice) and drop any
    ''' value written.
    ''' </summary>
    Public Property ValveArea() As Double Implements IUnitOp.ValveArea
        Get
            ValveArea = -32767
        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    Public Property ValveCount() As Short Implements IUnitOp.ValveCount
        Get
            ValveCount = -32767
        End Get
        Set(ByVal Value As Short)

        End Set
    End Property

    Public Property Orifice() As String Implements IUnitOp.Orifice
        Get
            Orifice = Nothing
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public Property MechPres() As Double Implements IUnitOp.MechPres
        Get
            MechPres = -32767
        End Get
        Set(ByVal Value As Double)

        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbours, the getter returns 0.0 rather than the -32767 marker.
    ''' </summary>
    Public Property MAWP() As Double Implements IUnitOp.MAWP
        Get
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    Public Property ValveType() As Short Implements IUnitOp.ValveType
        Get
            ValveType = -32767
        End Get
        Set(ByVal Value As Short)

        End Set
    End Property

    Public SeqList As Short

    Private Property clsUnitOp_SeqList() As Short Implements IUnitOp.SeqList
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
    Private lclSPLDone As Boolean

    Private BlDone As Boolean
    ''' <summary>
    ''' BlDone is Boolean but exposed as Short: reading gives -1 for True and 0 for False, and
    ''' writing any nonzero value stores True.
    ''' </summary>
    Public Property BalanceLoopDone() As Short Implements IUnitOp.BalanceLoopDone
        Get
            Return BlDone
        End Get
        Set(ByVal Value As Short)
            BlDone = Value
        End Set
    End Property

    Public CanSize As Boolean

    Private Property clsUnitOp_CanSize() As Boolean Implements IUnitOp.CanSize
        Get
            Return CanSize
        End Get
        Set(ByVal Value As Boolean)
            CanSize = Value
        End Set
    End Property

    Public Analysed As Boolean

    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        ' Connection bookkeeping is delegated to modIface, which receives this valve and its slot
        ' array.
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    Public Sub ConKill(ByRef Name As String)
        On Error Resume Next
        ' Connection removal by name is delegated to modIface with the fixed slot count of one.
        modIface.ConKill(Name, ConCount(), lclConnections)
    End Sub

    Public Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)
        On Error Resume Next
        If obj Is Nothing Then
            lclConnections(idx).Con = Nothing
        Else
            lclConnections(idx).Con = obj
        End If
    End Sub

    ''' <summary>
    ''' Copies name (through the property, so the key follows), location, diameter and the source
    ''' data values into this instance's own clsSourceData. The connection slot ends up pointing at
    ''' the same attached object as From, not a copy of it.
    ''' </summary>
    Public Sub Copy(ByRef From As clsVlv)
        On Error Resume Next
        'Called to copy one object into a new instance

        Dim j As Integer
        Dim Pipe As clsInletPipe
        With From
            itemName = .itemName
            lclLocation = .Location
            lclSourceData.Copy(From.SourceData)
            lclDiameter = .Diameter
            ' Only slot 0 is copied, which is all ConCount allows.
            lclConnections(0).Con = .ConObject(0)
            lclConnections(0).Idx = .ConIndex(0)

            ' Pipes already held (a new instance already holds one) are cleared first, so the
            ' copy holds exactly the pipes of From. AddInletPipe drops anything beyond the third.
            ClearInletPipes()
            For j = 0 To From.InletPipesCount - 1
                ' Each pipe is rebuilt field by field into a new clsInletPipe, so later edits to
                ' From's pipes do not reach this copy.
                Pipe = New clsInletPipe
                Pipe.Length = From.GetInletPipe(j).Length
                Pipe.Elevation = From.GetInletPipe(j).Elevation
                Pipe.Material = From.GetInletPipe(j).Material
                Pipe.Roughness = From.GetInletPipe(j).Roughness
                Pipe.Nominal = From.GetInletPipe(j).Nominal
                Pipe.Schedule = From.GetInletPipe(j).Schedule
                Pipe.Internal = From.GetInletPipe(j).Internal
                Pipe.Thickness = From.GetInletPipe(j).Thickness
                Pipe.Koffset = From.GetInletPipe(j).Koffset
                Pipe.Kmultiply = From.GetInletPipe(j).Kmultiply
                AddInletPipe(Pipe)
            Next

        End With
    End Sub

    Public Sub Destroy()
        On Error Resume Next
        DestroyObject(Me)
    End Sub

    Public Function ItemType() As Integer
        On Error Resume Next
        ItemType = ObjectTypeConstants.objControlValve
    End Function

    ''' <summary>
    ''' Resets the choke flag kept for this valve's view name before SourcePressure runs with mode
    ''' 1, so a flag left from an earlier pass does not persist.
    ''' </summary>
    Public Function Pressure() As Boolean
        Solver.GetChokeStatusTracker().SetChoke(ViewName, False)
        Pressure = SourceCommon.SourcePressure(Me, 1)
    End Function

    Public Function TestBalanceConvergant() As Boolean
        On Error Resume Next
        TestBalanceConvergant = SourceCommon.SourceTestBalanceConvergant(Me)

    End Function

    Public Sub TestPressure()
        On Error Resume Next
    End Sub

    ''' <summary>
    ''' Joins the valve to the solver's sequence and then walks on through the attached pipe, which
    ''' in turn calls its other neighbours.
    ''' </summary>
    Public Sub AddToAnalysis(ByRef AllowTee As Boolean)
        On Error Resume Next
        'Called when a node is added to a analysis.  It
        'also calls the node to which it is connected so
        'that the entire network is traversed

        Dim PipeObj As clsPipe

        ' Analysed is set before the pipe is called, so when the traversal returns to this valve
        ' the guard stops the recursion.
        If Analysed Then Exit Sub
        PipeObj = lclConnections(0).Con
        Analysed = True
        Solver.AllSeq.Add(Me)
        ' Removing by name takes the valve out of the solver's pending-node set so it is not used
        ' as a new starting point.
        Solver.posnodes.Remove(itemName)
        PipeObj.AddToAnalysis(AllowTee)

    End Sub

    Public Sub SetNoTouch()
        ' does nothing
    End Sub

    Public Sub clsUnitOp_AddToAnalysis(ByRef AllowTee As Boolean) Implements IUnitOp.AddToAnalysis
        AddToAnalysis(AllowTee)
    End Sub

    Public Function clsUnitOp_AllPresKnown() As Boolean Implements IUnitOp.AllPresKnown
        Return AllPresKnown()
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
        ' Always reports -32767 to the solver's flow-known check.
        Return -32767
    End Function

    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        Return ItemType()
    End Function

    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        Return Pressure()
    End Function

    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
        Return False
    End Function

    Public Function clsUnitOp_TestBalanceConvergant() As Boolean Implements IUnitOp.TestBalanceConvergant
        Return TestBalanceConvergant()
    End Function

    Public Function clsUnitOp_TestBalanceLoop() As Short Implements IUnitOp.TestBalanceLoop
        Return TestBalanceLoop()
    End Function

    Public Sub clsUnitOp_TestPressure() Implements IUnitOp.TestPressure
        TestPressure()
    End Sub

    Public Function Ignored() As Short Implements IUnitOp.Ignored
        ' Short flag from the current SourceData; CalculateSPL treats any nonzero value as
        ' ignored, while SetEquationCoefficients tests for exactly 1.
        Return SourceData.Ignored
    End Function

    ''' <summary>
    ''' A source has no inputs: the first call after BalanceLoopDone is reset writes the attached
    ''' pipe end as Balance does and returns True. Later calls return False.
    ''' </summary>
    Public Function BalanceLoop(Optional ByVal Mode As Short = 0) As Boolean Implements IUnitOp.BalanceLoop
        If BlDone Then Return False
        If SourceCommon.SourceBalance(Me, True) <> 1 Then Return False
        BlDone = True
        Return True
    End Function
    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        Return Balance(LoopFlag)
    End Function

    ''' <summary>
    ''' Writes SourceData.SPL and returns whether the outcome is settled: False leaves SPL at -32767
    ''' when an input is missing, and True with SPL = -255 marks a source left out of the
    ''' calculation by the ignore or phase options.
    ''' </summary>
    Public Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL
        Dim sc As Double
        Dim flo As Double
        Dim p1, p2 As Double
        Dim mwt As Double
        Dim tg As Double
        Dim t2 As Double
        Dim detr As Double
        Dim detr2 As Double
        Dim pobyv2 As Double
        Dim dinu2 As Double
        Dim x1 As Double
        Dim x2 As Double
        Dim x3 As Double

        ' Reset first, so every early False return leaves the marker rather than a stale result.
        SourceData.SPL = -32767

        If SourceData.Ignored Then ' source ignored
            SourceData.SPL = -255
            Return True
        End If

        ' The solver option picks rated or actual mass flow; both are converted from per-hour to
        ' per-second at the scaling step below.
        If Solver.AIVFlowBasis = AIVFlowBasisType.Rated Then
            flo = SourceData.RatedFlow 'kg/h
        Else
            flo = SourceData.MassFlow
        End If

        If flo = -32767 Then Return False
        If SourceData.PresIn = -32767 Then Return False
        If SourceData.PresCalc = -32767 Then Return False
        If SourceData.TempIn = -32767 Then Return False
        If SourceData.QualityMass = -32767 Then Return False
        ' IgnoreAll excludes any source that is not all vapour (mass quality below 1), whereas
        ' VaporPhaseOnly below excludes only a source with mass quality 0.
        If SourceData.QualityMass < 1 AndAlso Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.IgnoreAll Then
            SourceData.SPL = -255
            Return True
        End If

        If SourceData.QualityMass = 0 AndAlso Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then
            SourceData.SPL = -255
            Return True
        End If

        'here ignore by vapor fraction options
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.IgnoreByVaporFraction Then
            ' The limit is compared against mass quality, mole quality or vapour volume fraction,
            ' depending on the solver's chosen basis; any other basis returns False.
            Select Case Solver.AIVVaporFractionOption
                Case clsSolver.AIVVaporFractionEnum.Mass
                    If SourceData.QualityMass < Solver.AIVVaporFractionLimit Then
                        SourceData.SPL = -255
                        Return True
                    End If
                    'vapor fraction available
                Case clsSolver.AIVVaporFractionEnum.Mole
                    If SourceData.Quality = -32767 Then Return False
                    If SourceData.Quality < Solver.AIVVaporFractionLimit Then
                        SourceData.SPL = -255
                        Return True
                    End If
                Case clsSolver.AIVVaporFractionEnum.Volume
                    If SourceData.InletDensity = -32767 OrElse SourceData.VapDens = -32767 Then Return False
                    ' Volume fraction = vapour specific volume share over mixture specific volume.
                    ' Example: InletDensity 20 gives x1 = 0.05; QualityMass 0.2 and VapDens 10
                    ' give x2 = 0.02; x3 = 0.4, so a limit of 0.5 excludes the source.
                    x1 = 1 / SourceData.InletDensity ' m3 /kg
                    x2 = SourceData.QualityMass / SourceData.VapDens '  m3 /kg
                    x3 = x2 / x1
                    If x3 < Solver.AIVVaporFractionLimit Then
                        SourceData.SPL = -255
                        Return True
                    End If
                Case Else
                    Return False
            End Select
        End If
        'CONTINUE WITH SPL CALC
        sc = flo / 3600 ' kg/s
        ' With VaporPhaseOnly only the vapour mass counts: 7200 kg/h at quality 0.25 gives 2 kg/s
        ' × 0.25 = 0.5 kg/s.
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then
            sc *= SourceData.QualityMass
        End If
        ' Both pressures use the same factor of 100, so it cancels in the ratio (p1 - p2) / p1.
        p1 = SourceData.PresIn * 100.0# ' kPa
        p2 = SourceData.PresCalc * 100.0# 'kpa
        tg = SourceData.tempincalc + 273.15 'K
        mwt = -32767
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then
            ' Recalculates the source data before reading vapour molecular weight, so that value
            ' reflects the current conditions.
            SourceData.Calculate(False, True, True)
            If SourceData.Vapour Is Nothing Then Return False
            If SourceData.Vapour.MolWt = -32767 Then Return False
            mwt = SourceData.Vapour.MolWt
        Else
            If SourceData.Composition Is Nothing Then Return False
            If SourceData.Composition.MolWt() = -32767 Then Return False
            mwt = SourceData.Composition.MolWt()
        End If
        ' Worked example: flow 3600 kg/h gives sc = 1; p1 = 1000, p2 = 500 gives detr = 0.5 and
        ' detr^3.6 ≈ 0.0825; 300 K over molecular weight 30 gives t2 = 10 and t2^1.2 ≈ 15.85; the
        ' product ≈ 1.307, and SPL ≈ 10 × 0.116 + 126 ≈ 127.2.
        t2 = tg / mwt 'K/kg mol
        ' p1 equal to p2 gives detr = 0, and Log10 of the resulting zero is left to
        ' modIface.Log10.
        detr = (p1 - p2) / p1
        detr2 = detr ^ 3.6
        pobyv2 = sc ^ 2.0# * detr2 * t2 ^ 1.2
        dinu2 = pobyv2
        SourceData.SPL = 10.0# * modIface.Log10(dinu2) + 126.0#
        If Solver.IsEnergyInstituteAIV Then SourceData.SPL += 0.1
        ' -32767 means no custom attenuation; any other value is subtracted directly from SPL.
        If Not CustomAIVAttenuation = -32767 Then SourceData.SPL -= CustomAIVAttenuation
        Return True

    End Function

    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double()) Implements IUnitOp.SetEquationCoefficients
        On Error Resume Next
        SetEquationCoefficients(NZ, a, b)
    End Sub

    '   NOW CALCULATES ITS OWN EQN
    Public Sub SetEquationCoefficients(ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double())
        On Error Resume Next
        ' Writes one coefficient into row Seq, in the column of the attached pipe's Seq: +1 when
        ' the valve joins the pipe at end 0, -1 at any other end, so the sign follows the pipe's
        ' direction.
        Dim z As Double
        'set coefs for source flow eqn.
        If lclConnections(0).Idx = 0 Then
            z = 1
        Else
            z = -1
        End If
        With a(NZ)

            .equation = Seq
            .Variable = lclConnections(0).Con.Seq
            .value = z
        End With
        ' NZ is passed ByRef, so the caller's count of filled entries advances by one.
        NZ = NZ + 1
        ' Ignored sources contribute only Solver.ZeroSourceKludge when the solver is set to
        ' calculate them.
        If Solver.CalcIgnoredSources = 1 And SourceData.Ignored = 1 Then
            b(Seq) = Solver.ZeroSourceKludge
        Else
            ' The right-hand side is mass flow over molecular weight, optionally scaled by the
            ' header vapour fraction: 1800 / 18 = 100, or 50 with a fraction of 0.5, plus
            ' ZeroSourceKludge in both cases.
            If SourceData.HeaderVapourFraction = -32767 Or Solver.vle = 0 Then
                b(Seq) = SourceData.MassFlow / SourceData.MolWt + Solver.ZeroSourceKludge
            Else
                b(Seq) = SourceData.HeaderVapourFraction * SourceData.MassFlow / SourceData.MolWt + Solver.ZeroSourceKludge
            End If
        End If

    End Sub

    'SETS COEFFICIENTS FOR MOLECULAR WEIGHT EQUATIONS
    Public Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double())
        ' Writes one row ne with coefficient 1 on the attached pipe's SeqNode column and the
        ' valve's molecular weight as right-hand side, then advances both ne and NZ for the
        ' caller. The L0 handler resumes at the statement after any failure.
        On Error GoTo L0
        a(NZ).equation = ne
        a(NZ).Variable = lclConnections(0).Con.SeqNode
        a(NZ).value = 1
        NZ = NZ + 1
        ' The header vapour molecular weight is used only when it is set and Solver.vle is
        ' nonzero.
        If SourceData.HeaderVapourMolWt = -32767 Or Solver.vle = 0 Then
            b(ne) = SourceData.MolWt
        Else
            b(ne) = SourceData.HeaderVapourMolWt
        End If
        ne = ne + 1
        Exit Sub
L0:
        Resume Next
    End Sub

    Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double()) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next
        SetMwEquationCoefficients(ne, NZ, a, b)
    End Sub

    ''' <summary>
    ''' Adds no rows and leaves ne and NZ unchanged.
    ''' </summary>
    Public Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double()) Implements IUnitOp.SetPartialEquationCoefficients
        'no parial flows at a source !!!!
        Exit Sub
    End Sub

    Public Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        modIface.PropagatePressureFlag(Me)
    End Sub

    ''' <summary>
    ''' -32767 means no custom attenuation; any other value is subtracted from SPL in CalculateSPL.
    ''' </summary>
    Public CustomAIVAttenuation As Double
    ''' <summary>
    ''' Companion object created with a back-reference to this valve; Dispose cuts the link on both
    ''' sides.
    ''' </summary>
    Public ControlValve As IControlValve

End Class

''' <summary>
''' Holds a molecular weight, which starts at the -32767 marker, and a collection of points, which
''' starts empty.
''' </summary>
Public Class clsDpCurve
    Public MolWt As Double
    Public Points As Collection
    Private Sub Class_Initialize_Renamed()
        MolWt = -32767
        Points = New Collection
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

End Class
