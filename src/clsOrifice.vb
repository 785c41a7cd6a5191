Option Strict Off
Option Explicit On

Imports Fnet.Update
Imports FnetMaths

Partial Public Class clsOrifice
    Implements IUnitOp

    Const Ver As Integer = 2
    Private lclVersion As Integer
    Private lclKey As String

    'Orifice Results
    Public PresBody As Double 'Pressure in the orifice
    Public VelBody As Double
    Public DenBody As Double
    Public SonicBody As Double
    Public TempBody As Double

    Private lclChokeMethod As Integer
    Private lclConnections(1) As modGlobal.tObjConn

    Dim lclDiameter As Double
    Dim lclDratioIn As Double
    Dim lclDratioOut As Double
    Dim lclIgnored As Short
    Dim lclLossMethod As Short
    Dim lclItemName As String
    Dim lclLocation As String

    Public TwoPhase As Short
    Public Incomp As Short
    Public IncompTran As Double
    Public Isothermal As Short

    Public BalEnd As Integer

    Public Seq As Integer ' equation sequence if required
    Public SeqNode As Integer 'equation sequence for the flow nodes

    Public CanCalc As Boolean 'can we calc ?
    Public CanSize As Boolean 'Can we size this item (Do we know enough up and down stream)

    Public Analysed As Boolean 'Has been added to analysis ?
    Public TestDone As Boolean 'Test done to see if we can calculate this
    Public AnalysisDir As Short
    Public HasPressure As Boolean

    Public SeqList As Short


    Private BlDone As Boolean 'boolean for Balance
    Private lclSPLDone As Boolean ' boolean for SPL
    Public CustomAIVAttenuation As Double
    Public Orifice As IOrificePlate

    Private Sub Class_Initialize_Renamed()


        On Error Resume Next

        lclVersion = Ver

        Orifice = New IOrificePlate
        Orifice.OrificeRef = Me

        lclConnections(0).Con = Nothing
        lclConnections(0).Idx = -32767

        lclConnections(1).Con = Nothing
        lclConnections(1).Idx = -32767

        itemName = ""
        lclLocation = Nothing
        ' -32767 means unset throughout this class. Diameter starts unset and DratioIn starts
        ' at 0.9, so a new orifice is sized by ratio from its pipe.
        lclDiameter = -32767
        lclDratioIn = 0.9
        lclDratioOut = -32767
        CustomAIVAttenuation = -32767


        lclChokeMethod = 0
        lclIgnored = 0
        ' LossMethod 1, the fixed-loss correlation, is the default.
        lclLossMethod = 1


        TwoPhase = 1
        Incomp = 1
        IncompTran = 10
        Isothermal = 0
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        Orifice = Nothing
    End Sub

    Public Sub Dispose()


        On Error Resume Next


        For i As Short = 0 To 1
            If lclConnections(i).Con IsNot Nothing Then lclConnections(i).Con = Nothing
        Next


        If Orifice IsNot Nothing Then
            Orifice.OrificeRef = Nothing
            Orifice = Nothing
        End If

        ' The orifice is removed from Nodes.OrificePlates by Key. A name changed after the
        ' orifice was added leaves the key out of step with that collection.
        If Nodes Is Nothing = False Then
            If Nodes.OrificePlates Is Nothing = False Then
                Nodes.OrificePlates.Remove(Key)
            End If
        End If


    End Sub


    Sub SetNoTouch()
        ' Every input is set to -32768, a value distinct from the -32767 unset marker that the
        ' calculations test for.
        lclDiameter = -32768
        lclDratioIn = -32768
        lclDratioOut = -32768
        lclChokeMethod = -32768
        lclLossMethod = -32768

        lclLocation = "*"
        TwoPhase = -32768
        Incomp = -32768
        IncompTran = -32768
        Isothermal = -32768

    End Sub


    Function AllPresKnown() As Boolean
        Dim i As Integer
        Dim p As clsPipe


        ' Ends with no pipe are skipped. An orifice with no connections therefore reports
        ' every pressure as known.
        AllPresKnown = True
        For i = 0 To ConCount - 1
            p = lclConnections(i).Con
            If p Is Nothing = False Then
                If p.SegRes.PresProp(lclConnections(i).Idx) = -32767 Then
                    AllPresKnown = False
                    Exit For
                End If
            End If
        Next

    End Function

    Property ChokeMethod() As Integer
        'DESCRIPTION:   Choke Method to be used. Same as Valve
        'RESULT:        Sets or returns the Choke Method

        Get
            On Error Resume Next


            ChokeMethod = lclChokeMethod
        End Get

        Set(value As Integer)
            On Error Resume Next

            lclChokeMethod = value
        End Set
    End Property

    ReadOnly Property ConCount() As Integer
        Get
            On Error Resume Next


            ConCount = 2

        End Get
    End Property

    ReadOnly Property ConFull() As Boolean
        Get
            On Error Resume Next

            Dim count As Integer = ConCount
            ConFull = modIface.ConFull(count, lclConnections)
        End Get
    End Property

    Default Property ConIndex(ByVal Index As Integer) As Integer
        'DESCRIPTION:   Connection index of the item at the given connection
        'INDEX:         Index of item to be set

        Get
            ' The connection array holds indices 0 and 1 only. Here an index outside that
            ' range raises an error, while the setter ignores it.
            ConIndex = lclConnections(Index).Idx
        End Get

        Set(ByVal value As Integer)
            On Error Resume Next

            lclConnections(Index).Idx = value
        End Set
    End Property

    ReadOnly Property ConName(ByVal Index As Integer) As String
        'DESCRIPTION:   Name of default connection point

        Get


            ' Any index other than 0 or 1 returns Nothing.
            Select Case Index
                Case 0
                    ConName = "Upstream"
                Case 1
                    ConName = "Downstream"
            End Select
        End Get
    End Property

    Property ConObject(ByVal Index As Integer) As IUnitOp
        'DESCRIPTION:   Set or returns the Item at the desired index
        'COMMENTS:      Index can be either 0 or 1
        'INDEX:         Index of Object to be got/set
        'RESULT:        Set or return the item

        Get
            On Error Resume Next

            ConObject = lclConnections(Index).Con
        End Get
        Set(ByVal value As IUnitOp)
            On Error Resume Next


            lclConnections(Index).Con = value
        End Set
    End Property


    ReadOnly Property ConFirstFree() As Short
        'DESCRIPTION:   First Free connection
        'RESULT:        Returns the first position (first index) free

        Get
            On Error Resume Next
            Dim count As Integer = ConCount

            ConFirstFree = modIface.ConFirstFree(count, lclConnections)
        End Get
    End Property

    ReadOnly Property ConUsed(ByVal Index As Integer) As Boolean
        'DESCRIPTION:   Tests the Item Usage marker
        'RESULT:        Returns the Item Usage marker
        Get
            On Error Resume Next

            ConUsed = modIface.ConUsed(Index, lclConnections)
        End Get
    End Property

    Property Diameter() As Double
        'DESCRIPTION:   Orifice Diameter
        Get
            On Error Resume Next
            Diameter = lclDiameter
        End Get
        Set(value As Double)
            On Error Resume Next
            lclDiameter = value

        End Set
    End Property


    Property DratioIn() As Double
        'DESCRIPTION:   input upstream diameter ratio
        Get
            On Error Resume Next
            DratioIn = lclDratioIn
        End Get
        Set(value As Double)
            On Error Resume Next
            lclDratioIn = value
        End Set
    End Property
    Property DratioOut() As Double
        'DESCRIPTION:   input downstream diameter ratio
        Get
            On Error Resume Next
            DratioOut = lclDratioOut
        End Get
        Set(value As Double)
            On Error Resume Next
            lclDratioOut = value
        End Set
    End Property


    Private Function clsUnitOp_Ignored() As Short Implements IUnitOp.Ignored
        Return Ignored
    End Function
    Property Ignored() As Short
        'DESCRIPTION:   Set and get the Ignore flag (which indicates the item
        '               should not be used in analysis.)

        Get
            On Error Resume Next
            Ignored = lclIgnored
        End Get
        Set(value As Short)
            On Error Resume Next

            lclIgnored = value
        End Set
    End Property

    ReadOnly Property ItemDescription() As String

        Get
            On Error Resume Next
            ItemDescription = "Orifice Plate"
        End Get
    End Property
    Property itemName() As String

        Get
            On Error Resume Next
            itemName = lclItemName
        End Get
        Set(value As String)
            On Error Resume Next
            lclItemName = value
            ' The key is the upper-case name. Collection lookups, including the removal in
            ' Dispose, depend on it, so the name must be set through this property or the
            ' IUnitOp setter.
            lclKey = UCase(value)
        End Set
    End Property

    Property Location() As String
        Get
            On Error Resume Next
            Location = lclLocation
        End Get
        Set(value As String)
            On Error Resume Next
            lclLocation = value
        End Set
    End Property

    Property LossMethod() As Short
        'DESCRIPTION:   use pressure loss factor

        Get
            On Error Resume Next
            LossMethod = lclLossMethod
        End Get
        Set(value As Short)
            On Error Resume Next
            lclLossMethod = value
        End Set
    End Property

    ReadOnly Property ViewName() As String
        Get
            'DESCRIPTION:   Trimmed Item Name
            'COMMENTS:      Items are stored internally as upper case with no spaces.
            'RESULT:        Returns the Trimmed variant of Item Name

            ViewName = TrimKey(lclItemName)
        End Get
    End Property

    Private Property IUnitOp_Analysed() As Boolean Implements IUnitOp.Analysed
        Get
            IUnitOp_Analysed = Analysed
        End Get
        Set(value As Boolean)
            Analysed = value
        End Set
    End Property

    Private ReadOnly Property IUnitOp_ConCount() As Integer Implements IUnitOp.ConCount
        Get
            IUnitOp_ConCount = ConCount
        End Get
    End Property


    Private Property IUnitOp_ConIndex(ByVal Index As Integer) As Integer Implements IUnitOp.ConIndex
        Get
            IUnitOp_ConIndex = ConIndex(Index)
        End Get

        Set(value As Integer)
            lclConnections(Index).Idx = value
        End Set
    End Property


    Private ReadOnly Property IUnitOp_ConFirstFree() As Short Implements IUnitOp.ConFirstFree
        Get
            IUnitOp_ConFirstFree = ConFirstFree
        End Get
    End Property

    Private ReadOnly Property IUnitOp_ConFull() As Boolean Implements IUnitOp.ConFull
        Get
            IUnitOp_ConFull = ConFull
        End Get
    End Property

    Private ReadOnly Property IUnitOp_ConName(ByVal Index As Integer) As String
        Get
            IUnitOp_ConName = ConName(Index)
        End Get
    End Property

    Private Property IUnitOp_ConObject(ByVal Index As Integer) As IUnitOp Implements IUnitOp.ConObject
        Get
            IUnitOp_ConObject = ConObject(Index)
        End Get
        Set(value As IUnitOp)
            lclConnections(Index).Con = value
        End Set
    End Property

    Private ReadOnly Property IUnitOp_ConUsed(ByVal Index As Integer) As Boolean
        Get
            IUnitOp_ConUsed = ConUsed(Index)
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
        Set(value As String)
            lclItemName = value
            lclKey = UCase(value)
        End Set
    End Property

    Private Property IUnitOp_Location() As String Implements IUnitOp.Location
        Get
            IUnitOp_Location = Location
        End Get
        Set(value As String)
            lclLocation = value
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
        Set(value As Boolean)
            TestDone = value
        End Set
    End Property

    Private Property IUnitOp_CanCalc() As Boolean Implements IUnitOp.CanCalc
        Get
            IUnitOp_CanCalc = CanCalc
        End Get
        Set(value As Boolean)
            CanCalc = value
        End Set
    End Property

    Property IsTear() As Boolean Implements IUnitOp.IsTear
        Get

        End Get
        Set(value As Boolean)

        End Set
    End Property

    Property DoneIter() As Boolean Implements IUnitOp.DoneIter
        Get

        End Get
        Set(value As Boolean)

        End Set
    End Property

    Property TearIndex() As Integer Implements IUnitOp.TearIndex
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Private Property IUnitOp_BalEnd() As Integer Implements IUnitOp.BalEnd
        Get
            IUnitOp_BalEnd = BalEnd
        End Get
        Set(value As Integer)
            BalEnd = value
        End Set
    End Property

    Property InEnd() As Integer Implements IUnitOp.InEnd
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Property TearEnd() As Integer Implements IUnitOp.TearEnd
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Property Error_Renamed() As Double Implements IUnitOp.Error_Renamed
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property TearFactor() As Double Implements IUnitOp.TearFactor
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Private Property IUnitOp_PresBody() As Double Implements IUnitOp.PresBody
        Get
            IUnitOp_PresBody = PresBody
        End Get
        Set(value As Double)
            PresBody = value
        End Set
    End Property

    Private Property IUnitOp_DenBody() As Double Implements IUnitOp.DenBody
        'DESCRIPTION:   Density in the orifice

        Get
            IUnitOp_DenBody = DenBody
        End Get
        Set(value As Double)
            DenBody = value
        End Set
    End Property

    Private Property IUnitOp_VelBody() As Double Implements IUnitOp.VelBody
        Get
            IUnitOp_VelBody = VelBody
        End Get
        Set(value As Double)
            VelBody = value
        End Set
    End Property
    Private Property IUnitOp_SonicBody() As Double Implements IUnitOp.SonicBody
        Get
            IUnitOp_SonicBody = SonicBody
        End Get
        Set(value As Double)
            SonicBody = value
        End Set
    End Property


    Private Property IUnitOp_AnalysisDir() As Short Implements IUnitOp.AnalysisDir
        Get
            IUnitOp_AnalysisDir = AnalysisDir
        End Get
        Set(value As Short)
            AnalysisDir = value
        End Set
    End Property

    Property CannotTear() As Short Implements IUnitOp.CannotTear
        Get

        End Get
        Set(value As Short)

        End Set
    End Property

    ReadOnly Property Key() As String
        Get
            Key = lclKey
        End Get
    End Property

    Private ReadOnly Property IUnitOp_Key() As String Implements IUnitOp.Key
        'DESCRIPTION:   The Key is the uppercase form of the Item
        'COMMENTS:      Key is the internal reference and thus is used to look up
        '               the Item in the various collections and objects
        'RESULT:        Returns the key - the uppercase item name

        Get
            On Error Resume Next

            IUnitOp_Key = lclKey
        End Get
    End Property

    Private Property IUnitOp_HasPressure() As Boolean Implements IUnitOp.HasPressure
        'DESCRIPTION:   Note if the item has a specified pressure
        Get
            On Error Resume Next
            IUnitOp_HasPressure = HasPressure
        End Get
        Set(value As Boolean)
            On Error Resume Next
            HasPressure = value
        End Set
    End Property


    Private Property IUnitOp_Seq() As Integer Implements IUnitOp.Seq
        'DESCRIPTION:   Sequence number in equation solving master matrix
        Get
            On Error Resume Next
            IUnitOp_Seq = Seq
        End Get
        Set(value As Integer)
            On Error Resume Next
            Seq = value
        End Set
    End Property

    Property TempConName(Index As Integer) As String
        Get
            TempConName = lclConnections(Index).TempName
        End Get
        Set(value As String)
            lclConnections(Index).TempName = value
        End Set
    End Property

    Private Property IUnitOp_TempConName(Index As Integer) As String Implements IUnitOp.TempConName
        Get
            IUnitOp_TempConName = lclConnections(Index).TempName
        End Get
        Set(value As String)
            lclConnections(Index).TempName = value
        End Set
    End Property

    Property SegRes As clsSegRes Implements IUnitOp.SegRes


        Get

        End Get
        Set(value As clsSegRes)

        End Set
    End Property


    Private Property IUnitOp_SeqNode() As Integer Implements IUnitOp.SeqNode
        'DESCRIPTION:   Sequence number in equation solving master matrix for flows
        Get
            On Error Resume Next
            IUnitOp_SeqNode = SeqNode
        End Get
        Set(value As Integer)
            On Error Resume Next
            SeqNode = value
        End Set
    End Property

    Property VleMethod As Integer Implements IUnitOp.VleMethod
        Get
            Return -1
        End Get
        Set(value As Integer)

        End Set
    End Property

    Property FlowPath As Dictionary(Of String, IUnitOp) Implements IUnitOp.FlowPath
        Get

        End Get
        Set(value As Dictionary(Of String, IUnitOp))

        End Set
    End Property

    Property SourceData As clsSourceData Implements IUnitOp.SourceData
        Get

        End Get
        Set(value As clsSourceData)

        End Set
    End Property


    Property UseClass As Short Implements IUnitOp.UseClass
        Get

        End Get
        Set(value As Short)

        End Set
    End Property

    Property Elevation As Double Implements IUnitOp.Elevation
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property Internal As Double Implements IUnitOp.Internal
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property Thickness As Double Implements IUnitOp.Thickness
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property Kmultiply As Double Implements IUnitOp.Kmultiply
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property Koffset As Double Implements IUnitOp.Koffset
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property Length As Double Implements IUnitOp.Length
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property Roughness As Double Implements IUnitOp.Roughness
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property Material As Short Implements IUnitOp.Material
        Get

        End Get
        Set(value As Short)

        End Set
    End Property

    Property Nominal As String Implements IUnitOp.Nominal
        Get

        End Get
        Set(value As String)

        End Set
    End Property

    Property Schedule As String Implements IUnitOp.Schedule
        Get

        End Get
        Set(value As String)

        End Set
    End Property

    Private Property IUnitOp_Diameter() As Double Implements IUnitOp.Diameter
        Get
            IUnitOp_Diameter = Diameter
        End Get
        Set(value As Double)
            Diameter = value
        End Set
    End Property

    Property ValveArea As Double Implements IUnitOp.ValveArea
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property ValveCount As Short Implements IUnitOp.ValveCount
        Get

        End Get
        Set(value As Short)

        End Set
    End Property

    Private Property IUnitOp_Orifice As String Implements IUnitOp.Orifice
        Get

        End Get
        Set(value As String)

        End Set
    End Property

    Property MechPres As Double Implements IUnitOp.MechPres
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property MAWP As Double Implements IUnitOp.MAWP
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Property ValveType As Short Implements IUnitOp.ValveType
        Get

        End Get
        Set(value As Short)

        End Set
    End Property

    Private Property IUnitOp_SeqList() As Short Implements IUnitOp.SeqList
        Get
            IUnitOp_SeqList = SeqList
        End Get
        Set(value As Short)
            SeqList = value
        End Set
    End Property

    Property SPLDone() As Boolean Implements IUnitOp.SPLDone
        Get
            SPLDone = lclSPLDone
        End Get
        Set(value As Boolean)
            lclSPLDone = value
        End Set
    End Property

    Property BalanceLoopDone() As Short Implements IUnitOp.BalanceLoopDone
        'DESCRIPTION:   Item on top of loop already done ?
        Get
            BalanceLoopDone = BlDone
        End Get
        Set(value As Short)
            BlDone = value
        End Set
    End Property

    Private Property IUnitOp_CanSize() As Boolean Implements IUnitOp.CanSize
        'DESCRIPTION:   Can we size this device i.e do we know
        '               enough downstream pressures ?
        Get
            IUnitOp_CanSize = CanSize
        End Get
        Set(value As Boolean)
            CanSize = value
        End Set
    End Property


    Sub ConClear(ByRef ObjectName As String)


        On Error Resume Next
        Dim count As Integer = ConCount
        modIface.ConClear(ObjectName, count, lclConnections)

    End Sub

    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer)
        modIface.ConSet(Index, Item, ItemIndex, Me, lclConnections)
    End Sub
    Sub ConKill(ByRef Name As String)
        Dim count As Integer = ConCount
        modIface.ConKill(Name, count, lclConnections)
    End Sub

    Sub ConSetObject(ByVal idx As Integer, ByRef obj As IUnitOp)
        'DESCRIPTION:   Set the connection at the index to the supplied Item
        'INPUT:         Var and Item
        'RESULT:        Sets the Item


        On Error Resume Next

        If obj Is Nothing Then
            lclConnections(idx).Con = Nothing
        Else


            lclConnections(idx).Con = obj

        End If

    End Sub

    ''' <summary>
    ''' Connections are copied as references to the same pipe objects. Results,
    ''' CustomAIVAttenuation and the Orifice object are not copied. itemName is assigned through
    ''' its property so the key follows.
    ''' </summary>
    Sub Copy(ByRef From As clsOrifice)

        On Error Resume Next
        Dim i As Integer

        With From
            lclDiameter = .Diameter
            lclDratioIn = .DratioIn
            lclDratioOut = .DratioOut
            lclChokeMethod = .ChokeMethod

            For i = 0 To ConCount - 1
                lclConnections(i).Con = .ConObject(i)
                lclConnections(i).Idx = .ConIndex(i)
            Next i

            itemName = .itemName
            lclIgnored = .Ignored


            lclLossMethod = .LossMethod
            lclLocation = .Location

            TwoPhase = .TwoPhase
            Incomp = .Incomp
            IncompTran = .IncompTran
            Isothermal = .Isothermal

        End With

    End Sub

    Sub Destroy()
        'DESCRIPTION:   Disassociate the Item from its connections


        On Error Resume Next

        DestroyObject(Me)

    End Sub

    Function ItemType() As Integer
        'DESCRIPTION:    Itemtype using enumerated item type
        'RESULT:         The Base Item type

        On Error Resume Next


        ItemType = ObjectTypeConstants.objOrificePlate

    End Function


    Function Pressure() As Boolean
        'DESCRIPTION:   perform orifice calcs and set the pressure on the far connection if calculated

        On Error Resume Next

        Dim flgOK As Boolean

        Dim diaPipe As Double 'Diameter of pipe
        Dim diaPipeInside As Double
        Dim diaOrifice As Double   'Orifice diameter- calculated
        Dim areaOrifice As Double

        Dim theta As Double

        Dim inPIdx As Integer
        Dim outPIdx As Integer

        Dim pressureOutlet As Double
        Dim pressureInlet As Double
        Dim flowRate As Double
        Dim speedOfSoundInlet As Double
        Dim speedOfSoundOutlet As Double
        Dim temperatureInlet As Double
        Dim temperatureOutlet As Double
        Dim bulkphase As clsPhase
        Dim IOutletPhase As clsPhase

        Dim pipeInside As clsPipe
        Dim pipeOutside As clsPipe

        Dim pRot As clsSegRes
        Dim PConn As clsSegRes
        Dim Density As Double
        Dim choked As Double
        Dim flowTmp As Double

        Dim flowRated As Double

        StatusUpdate(0, "P : " & ViewName)

        ' The choke flag for this item is cleared before any calculation, so a flag from an
        ' earlier evaluation does not carry over.
        Solver.GetChokeStatusTracker().SetChoke(ViewName, False)

        ' BalEnd marks the connection whose pressure is already known, and 1 - BalEnd is the
        ' connection solved for. This means pressureInlet below belongs to the unknown side
        ' and pressureOutlet to the known side. The calculation runs from the known pressure
        ' back to the other end.
        pipeOutside = ConObject(1 - BalEnd) 'tube with pressure to be calculated
        outPIdx = ConIndex(1 - BalEnd)

        pipeInside = ConObject(BalEnd) 'tube with known pressure
        inPIdx = ConIndex(BalEnd)

        pRot = pipeOutside.SegRes
        PConn = pipeInside.SegRes

        'Get the two pipes of this Orifice
        diaPipe = pipeOutside.Internal
        diaPipeInside = pipeInside.Internal

        diaOrifice = Diameter
        flowTmp = Math.Abs(pRot.MassFlow)

        flowRate = Math.Abs(PConn.MassFlow)

        pressureInlet = pRot.Pres(outPIdx)

        pressureOutlet = PConn.Pres(inPIdx)

        speedOfSoundInlet = pRot.SpeedOfSound(outPIdx)

        speedOfSoundOutlet = PConn.SpeedOfSound(inPIdx)

        temperatureInlet = pRot.Temp(outPIdx)

        temperatureOutlet = PConn.Temp(inPIdx)


        bulkphase = pRot.Phase(outPIdx, 0)

        IOutletPhase = PConn.Phase(inPIdx, 0)

        ' The rated flow of the unknown-side pipe is used only in rated-flow mode when flow
        ' comes from the tail pipe. Otherwise the signed mass flow of that pipe is used.
        If Solver.RatedFlowNodes = 1 And FlowFromTailPipe(Me, pipeOutside) Then
            flowRated = pRot.RatedFlow
        Else
            flowRated = pRot.MassFlow
        End If

        flgOK = True

        ' With no pressure on the known side, nothing on either pipe is changed and False is
        ' returned. The caller can retry once that pressure exists.
        If pressureOutlet = -32767 Then

            flgOK = False

        Else

            diaPipe = pipeOutside.Internal
            diaPipeInside = pipeInside.Internal

            ' An explicit Diameter takes precedence over DratioIn, and DratioIn over
            ' DratioOut. DratioIn scales diaPipe, the internal diameter of the pipe on the
            ' unknown side, and DratioOut scales the downstream pipe on connection 1. With
            ' Diameter unset, DratioIn at its 0.9 default and diaPipe 100,
            ' the orifice is 90. DratioOut is reached only when DratioIn has been set to
            ' -32767.
            If Not (Diameter = -32767) Then
                diaOrifice = Diameter
            Else
                If Not (DratioIn = -32767) Then
                    diaOrifice = DratioIn * diaPipe
                Else
                    diaOrifice = DratioOut * ConObject(1).Internal
                End If
            End If


            ' LossMethod 0 applies only the choke calculation. LossMethod 1 uses the
            ' fixed-loss correlation, but only while the unknown side's current pressure is
            ' below 1.2 times the known pressure. Every other case falls to the two-step
            ' size-change method. The 1.2 test reads the value left by the previous pass, so
            ' the method can switch between iterations. With a known 10, a previous 11.9
            ' selects fixed loss and a previous 12.1 selects size change.
            If LossMethod = 0 Then

                pressureInlet = modFittings.InletPressureChokeOnly(ViewName, pipeOutside.ViewName, diaPipe, flowRated, bulkphase, temperatureInlet, modIface.VleMethod(pipeOutside), pressureOutlet, Solver.CheckChoke, choked, speedOfSoundInlet, Density)

            ElseIf LossMethod = 1 And pRot.Pres(outPIdx) < 1.2 * PConn.Pres(inPIdx) Then

                'Only use this method if the pressure ratio is not too high

                'Check inconsistencies in dimension of orifice
                If diaOrifice > diaPipe Or diaOrifice > diaPipeInside Then

                    TraceUpdate("Inconsistent Orifice DiameterFor '" & ViewName & "'")

                End If

                ' set orifice body results to null

                Me.PresBody = -32767
                ' The fixed-loss path produces no orifice body conditions, so they are set to
                ' -32767 and later readers treat them as unknown. On the choke-only path the
                ' body results keep whatever an earlier pass left.
                Me.VelBody = -32767
                Me.SonicBody = -32767
                Me.TempBody = -32767

                'diameter ratio
                theta = diaOrifice / diaPipe

                Dim discharge As Double

                ' Loss factor from the diameter ratio. For theta 0.5: 2.825 / 0.0625 = 45.2,
                ' and the exponent is 1.5082 * 0.5 ^ 0.08596 ≈ 1.421. That gives 0.75 ^ 1.421
                ' ≈ 0.664, so discharge ≈ 30. Theta must be above zero because it is a
                ' divisor. At theta 1 the factor and the loss are zero.
                discharge = 2.825 / theta ^ 4 * (1.0# - theta ^ 2) ^ (1.5082 * theta ^ 0.08596)

                pressureInlet = modFittings.InletPressureFixedK(ViewName, pipeOutside.ViewName, ViewName, diaPipe, diaOrifice, discharge, 1, flowRated, bulkphase, temperatureInlet,
                                                                modIface.VleMethod(pipeOutside), pressureOutlet, Solver.CheckChoke, choked, speedOfSoundInlet, Density, Isothermal, -32767)

            Else


                ' The body pressure must be computed first, because it is passed on as the
                ' known outlet pressure for the second step that gives the upstream pressure.
                ' This first step spans the orifice and the pipe on the known side (diaOrifice
                ' to diaPipeInside) with the outlet phase. The second step spans the
                ' unknown-side pipe and the orifice with the bulk phase.
                If Incomp = 4 Then
                    ' calculate orifice body pressure without flash calculation


                    Me.PresBody = modFittings.InletPressureIdeal(ViewName, ViewName, pipeInside.ViewName, diaOrifice, diaPipeInside, flowRated, IOutletPhase, TempBody,
                                        modIface.VleMethod(pipeInside), pressureOutlet, Solver.CheckChoke, VelBody, SonicBody, DenBody, Isothermal, -32767)

                Else


                    ' Use more general size change code for all other cases
                    Me.PresBody = modFittings.InletPressureSizeChange(ViewName,
                                                                        ViewName,
                                                                        pipeInside.ViewName,
                                                                        diaOrifice, diaPipeInside, 3.141592654,
                                                                        flowRated,
                                                                        IOutletPhase,
                                                                        TempBody,
                                                                        modIface.VleMethod(pipeInside),
                                                                        pressureOutlet, Solver.CheckChoke,
                                                                        VelBody, SonicBody, DenBody,
                                                                        TwoPhase, Incomp, IncompTran, Isothermal,
                                                                        PresBody, False, 0)


                End If


                ' As an incompressible liquid calculate inlet pressure
                If Incomp = 4 Then

                    'convert outlet phase to equivalent incompressible phase at exit temp

                    Dim zz As New clsPhase
                    zz.Copy(IOutletPhase)

                    ' den holds a velocity: mass flow / 3600 / outlet density / pipe area on
                    ' the known side. The next line lowers zz's enthalpy by 0.0005 * MolWt *
                    ' (VelBody² - den²), which is half the velocity-square difference scaled
                    ' by 1/1000. For MolWt 18, VelBody 30 and den 10: 0.0005 * 18 * (900 -
                    ' 100) = 7.2. This correction is applied only on the Incomp = 4 path
                    ' before the ideal inlet calculation.
                    Dim den As Double = flowRated / 3600.0# / IOutletPhase.Density / modFittings.Area(diaPipeInside)


                    'convert the outlet enthalpy
                    zz.Enthalpy = IOutletPhase.Enthalpy - 0.0005 * IOutletPhase.MolWt * (Me.VelBody ^ 2 - den ^ 2)


                    pressureInlet = modFittings.InletPressureIdeal(ViewName, pipeOutside.ViewName, ViewName, diaPipe, diaOrifice, flowRated, zz, temperatureInlet,
                                     modIface.VleMethod(pipeOutside), Me.PresBody, Solver.CheckChoke, choked, speedOfSoundInlet, Density, Isothermal, -32767)
                Else

                    pressureInlet = modFittings.InletPressureSizeChange(ViewName,
                                         pipeOutside.ViewName,
                                         ViewName,
                                         diaPipe, diaOrifice, 3.141592654,
                                         flowRated,
                                         bulkphase,
                                         temperatureInlet,
                                         modIface.VleMethod(pipeOutside),
                                         Me.PresBody, Solver.CheckChoke,
                                         choked, speedOfSoundInlet, Density,
                                         TwoPhase, Incomp, IncompTran, Isothermal,
                                         pressureInlet, True, 0)


                End If
            End If


            ' This is the area of the unknown-side pipe. The velocities below are pipe
            ' velocities at that connection, using the density returned by the pressure
            ' calculation.
            areaOrifice = modFittings.Area((pipeOutside.Internal))
            'Update the computed conditions for the orifice connection
            With pRot
                .Phase(outPIdx, 0).Density = Density
                ' re-calculate pipe velocity
                .Velocity(outPIdx) = Math.Abs(.MassFlow) / (areaOrifice * 3600.0# * Density)
                ' Velocity uses the actual mass flow and VelocityUsed uses flowRated. The two
                ' differ only when the rated flow was selected above.
                .VelocityUsed(outPIdx) = Math.Abs(flowRated) / (areaOrifice * 3600.0# * Density)

                .SpeedOfSound(outPIdx) = speedOfSoundInlet

                ' Writing the new pressure onto the unknown-side connection is the step that
                ' advances the pressure front through the orifice.
                .Pres(outPIdx) = pressureInlet
            End With

        End If

        Pressure = flgOK

    End Function

    Public Function TestBalanceConvergant() As Boolean
        'DESCRIPTION: Performs a test of convergence at the end of each iteration
        'RESULT:      Boolean convergant flag

        On Error Resume Next

        ' Convergence is judged from the known end, BalEnd.
        TestBalanceConvergant = MultiTestBalance(Me, BalEnd, 0)

    End Function


    Sub TestPressure()

        'DESCRIPTION: Advances the pressure at the known node to the unknown node
        'INPUT:       None
        'RESULT:      None

        On Error Resume Next

        Dim i As Integer

        With lclConnections(0)

            ' Only connection 0 is tested. If it has no pressure it receives connection 1's
            ' value; otherwise its value is copied onto connection 1, replacing any value
            ' already there.
            If Pipes.OnKey(.Con.Key).SegRes.PresProp(.Idx) = -32767 Then

                ' there is no pressure at this connection so take it from the far end pipe
                i = 0
            Else
                ' there is a pressure at this connection, so pass it to the far end pipe
                i = 1
            End If

            Pipes.OnKey(lclConnections(i).Con.Key).SegRes.PresProp(lclConnections(i).Idx) = Pipes.OnKey(lclConnections(1 - i).Con.Key).SegRes.PresProp(lclConnections(1 - i).Idx)

        End With
    End Sub

    Function TestBalanceLoop() As Short
        'DESCRIPTION: Passes a known test flow from one connected pipe to the other
        'RESULT:      0 nothing done or 1 success

        Dim sign As Double
        Dim i As Integer
        Dim conPipes(1) As clsPipe
        Dim target As Integer
        Dim idx(1) As Integer
        Dim res(1) As clsSegRes

        On Error Resume Next

        For i = 0 To 1
            conPipes(i) = ConObject(i)
            idx(i) = ConIndex(i)
            res(i) = conPipes(i).SegRes
        Next

        TestBalanceLoop = 0

        If res(0) Is Nothing Or res(1) Is Nothing Then Exit Function

        ' The flow is passed on only when exactly one side has a test flow. If neither has one
        ' there is nothing to pass. If both have one, neither is overwritten.
        If res(0).TestFlow(idx(0)) = -32767 And res(1).TestFlow(idx(1)) = -32767 Then Exit Function

        If Not res(0).TestFlow(idx(0)) = -32767 And Not res(1).TestFlow(idx(1)) = -32767 Then Exit Function

        If Not res(0).TestFlow(idx(0)) = -32767 Then
            target = 1
        Else
            target = 0
        End If

        TestBalanceLoop = 1

        sign = 1.0#
        ' When both pipes meet the orifice at the same end index, their flow directions are
        ' opposed, so the sign flips. With ends 1 and 0, a test flow of 500 passes as 500.
        ' With ends 1 and 1, it passes as -500.
        If idx(0) = idx(1) Then sign = -1.0#

        With res(target)
            .TestFlow(idx(target)) = sign * res(1 - target).TestFlow(idx(1 - target))
        End With

    End Function


    Sub AddToAnalysis(ByRef AllowTee As Boolean)

        'DESCRIPTION: Adds Item to Analysis if not already on it
        'COMMENTS:    Algorithm : If not added then
        '                           Check all connection items If connected
        '                               enumerate added
        '                               enumerate not added
        '                           if added count >0 and not added count >0 then add to analysis
        '                           now add all connected items to analysis
        'INPUT:       Var Item
        'RESULT:      None


        On Error Resume Next
        Dim addedCnt As Integer
        Dim NotAddedCnt As Integer
        Dim i As Integer

        If Analysed Then Exit Sub

        addedCnt = 0
        NotAddedCnt = 0

        For i = 0 To ConCount - 1
            If Not lclConnections(i).Con Is Nothing Then
                If lclConnections(i).Con.Analysed Then addedCnt = addedCnt + 1
                If Not lclConnections(i).Con.Analysed Then NotAddedCnt = NotAddedCnt + 1
            End If
        Next

        ' The orifice joins the analysis only at the frontier, when at least one neighbour is
        ' already analysed and at least one is not. An orifice with no neighbours, or with all
        ' of them on the same side of that test, is not added.
        If addedCnt > 0 And NotAddedCnt > 0 Then
            ' Analysed is set before the neighbours are visited. A recursive call that reaches
            ' this orifice again therefore stops at the first check instead of looping.
            Analysed = True
            Solver.AllSeq.Add(Me, Nothing, Nothing, Nothing)
            ' The orifice is taken out of posnodes once it is added to AllSeq, so it is
            ' sequenced only once.
            Solver.posnodes.Remove((itemName))

            'go to connected branches
            For i = 0 To 1
                If Not lclConnections(i).Con Is Nothing Then
                    lclConnections(i).Con.AddToAnalysis(AllowTee)
                End If
            Next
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
    Private Function IUnitOp_FlowKnown(ByRef UnknownPipe As Integer, ByRef KnownPipe As Integer) As Integer Implements IUnitOp.FlowKnown
        ' The orifice never reports a known flow.
        IUnitOp_FlowKnown = -32767
    End Function
    Public Function clsUnitOp_ItemType() As Integer Implements IUnitOp.ItemType
        clsUnitOp_ItemType = ItemType()
    End Function
    Public Function clsUnitOp_Pressure() As Boolean Implements IUnitOp.Pressure
        clsUnitOp_Pressure = Pressure()
    End Function
    Public Function TearStatus(ByRef IdxK As Integer, ByRef IdxU1 As Integer, ByRef IdxU2 As Integer) As Boolean Implements IUnitOp.TearStatus
        ' An orifice is never a tear.
        TearStatus = False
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
    ''' Sequential balance. With LoopSys the inlet is the end whose flow runs into the orifice
    ''' (end 1 with flow >= 0, end 0 with flow <= 0) and whose composition is set; otherwise the
    ''' outlet is BalEnd. Returns 1 once the outlet end is written and 0 while the inlet is unknown.
    ''' </summary>
    Public Function Balance(ByRef LoopSys As Boolean) As Short
        On Error GoTo L0
        Dim iIn As Integer

        Balance = 0
        iIn = BalanceInlet(lclConnections, BalEnd, LoopSys)
        If iIn = -1 Then Exit Function

        StatusUpdate(0, "B : " & ViewName)
        If PassStream(iIn) Then Balance = 1
        StatusUpdate(0, "")
        Exit Function
L0:
        Balance = 0
    End Function

    ''' <summary>
    ''' Loop-mode balance for NewLoopBalance. The orifice is ready when its inlet pipe (flow into
    ''' the orifice) has balanced and its outlet pipe (trial flow out of it) has not. The stream is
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
        If Not PassStream(iIn) Then Exit Function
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

    ''' <summary>
    ''' Passes the stream entering at slot InSlot on to the other slot (modIface.PassStream). TempBody
    ''' then comes from a flash at PresBody with the body kinetic energy, or is the outlet
    ''' temperature while PresBody is unset (the fixed-loss path of Pressure leaves it so).
    ''' </summary>
    Private Function PassStream(ByVal InSlot As Integer) As Boolean
        On Error Resume Next
        Dim SrIn As clsSegRes
        Dim eIn As Integer
        Dim KinIn, KinBody, Vel As Double
        Dim Ph(4) As clsPhase

        PassStream = modIface.PassStream(lclConnections, InSlot, 1.0#, ViewName)
        If Not PassStream Then Exit Function
        If PresBody = -32767.0# Then
            TempBody = lclConnections(1 - InSlot).Con.SegRes.Temp(lclConnections(1 - InSlot).Idx)
            Exit Function
        End If
        SrIn = lclConnections(InSlot).Con.SegRes
        eIn = lclConnections(InSlot).Idx
        ' Kinetic energy per kmol is 0.5·v²·MolWt/1000; an unset velocity counts as rest.
        If Solver.UseKineticEnergy = 1 Then
            Vel = SrIn.Velocity(eIn)
            If Vel = -32767.0# Then Vel = 0.0#
            KinIn = 0.5 * Vel ^ 2 * SrIn.MolWt / 1000
            Vel = VelBody
            If Vel = -32767.0# Then Vel = 0.0#
            KinBody = 0.5 * Vel ^ 2 * SrIn.MolWt / 1000
        End If
        InitPhases(Ph)
        Ph(0).Copy(SrIn.Phase(eIn, 0))
        Ph(0).Enthalpy = SrIn.Phase(eIn, PhaseConstants.phsFluid).Enthalpy + KinIn - KinBody
        PHFlash(ViewName, modIface.VleMethod(lclConnections(1 - InSlot).Con), Solver.Enthalpy, PresBody, TempBody, Ph(0), Ph(1), Ph(2), Ph(3), Ph(4), SrIn.Temp(eIn))
    End Function
    Public Function clsUnitOp_Balance(ByRef LoopFlag As Boolean) As Short Implements IUnitOp.Balance
        clsUnitOp_Balance = Balance(LoopFlag)
    End Function
    Private Function CalculateGeneratedSPL(ByVal Inlet As clsSegRes, InletIdx As Integer, Outlet As clsSegRes, OutletIdx As Integer, ByRef GenSPL As Double) As Boolean
        'DESCRIPTION:   Calculate Generated SPL
        '               Assuming that DispersionRate is the prevailing factor.

        Dim massFraction As Double
        Dim MassInMilli As Double
        Dim PrIn As Double
        Dim PrOut As Double
        Dim TIn As Double
        Dim DispersionRate As Double
        Dim MwIn As Double

        ' GenSPL has three kinds of result. A False return means the data is incomplete and
        ' GenSPL stays -32767. True with -255 means the flow is excluded as a noise source.
        ' True with any other value is a computed level.
        GenSPL = -32767

        If Inlet.VapourFraction(InletIdx) = -32767 Then Return False

        If Inlet.Phase(InletIdx, 0) Is Nothing Then Return False
        If Inlet.Phase(InletIdx, 1) Is Nothing Then Return False

        massFraction = PhaseMassFraction(Inlet.Phase(InletIdx, 0), Inlet.Phase(InletIdx, 1))

        ' Phase 1 is treated as vapour and massFraction as its mass share. Any liquid present
        ' excludes the source under IgnoreAll, and pure liquid excludes it under
        ' VaporPhaseOnly.
        If massFraction < 1.0 AndAlso Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.IgnoreAll Then

            ' not a pure vapour flow in, mixture or pure liquid
            GenSPL = -255

            Return True

        End If

        If massFraction = 0 AndAlso Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then

            GenSPL = -255

            Return True

        End If

        ' Under IgnoreByVaporFraction the source is dropped when the chosen mass, mole or
        ' volume measure is below AIVVaporFractionLimit. An unrecognised measure returns False
        ' instead of -255.
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.IgnoreByVaporFraction Then

            Select Case Solver.AIVVaporFractionOption

                Case clsSolver.AIVVaporFractionEnum.Mass
                    If massFraction < Solver.AIVVaporFractionLimit Then

                        ' A zero value can be retrieved with solver in this state,
                        ' so we need to indicate something else.
                        ' -255 relates to NoiseFree.
                        GenSPL = -255

                        Return True

                    End If

                Case clsSolver.AIVVaporFractionEnum.Mole
                    If Inlet.VapourFraction(InletIdx) < Solver.AIVVaporFractionLimit Then

                        GenSPL = -255

                        Return True

                    End If

                Case clsSolver.AIVVaporFractionEnum.Volume
                    Dim VVap As Double
                    Dim VLiq As Double
                    Dim VolumeFrac As Double

                    If Inlet.Phase(InletIdx, 0).Density = -32767 Then Return False
                    If Inlet.Phase(InletIdx, 1).Density = -32767 Then Return False

                    ' VolumeFrac is the vapour volume per unit mass of flow divided by 1 /
                    ' phase 0 density. Both densities must be known before this division.
                    VLiq = 1.0 / Inlet.Phase(InletIdx, 0).Density
                    VVap = massFraction / Inlet.Phase(InletIdx, 1).Density
                    VolumeFrac = VVap / VLiq

                    If VolumeFrac < Solver.AIVVaporFractionLimit Then

                        GenSPL = -255

                        Return True

                    End If

                Case Else
                    Return False

            End Select

        End If


        If Inlet.MassFlow = -32767 Then Return False
        If Inlet.PresTotalUsed(InletIdx) = -32767 Then Return False
        If Outlet.PresTotalUsed(OutletIdx) = -32767 Then Return False
        If Inlet.Temp(InletIdx) = -32767 Then Return False

        'Massflow in Kg/s
        MassInMilli = Inlet.MassFlow / 3600.0#

        ' Under VaporPhaseOnly only the vapour share of the mass flow counts, and the vapour
        ' molecular weight is used. Otherwise the whole flow is used with the phase 0
        ' molecular weight.
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then
            MassInMilli = MassInMilli * massFraction
        End If

        'Inlet Pressure in Pa
        PrIn = Inlet.PresTotalUsed(InletIdx) * 100.0#

        'Outlet Pressure in Pa
        PrOut = Outlet.PresTotalUsed(OutletIdx) * 100.0#

        'Inlet Temperature in Kelvin
        TIn = Inlet.Temp(InletIdx) + 273.15
        MwIn = -32767
        If Solver.AIVMixedPhaseSourceOption = clsSolver.AIVMixedPhaseSourceEnum.VaporPhaseOnly Then

            MwIn = Inlet.Phase(InletIdx, 1).MolWt
        Else
            MwIn = Inlet.Phase(InletIdx, 0).MolWt
        End If

        If MwIn = -32767 Then Return False


        ' Worked example: 10 kg/s, half the inlet pressure dropped, and TIn / MwIn = 10. That
        ' gives 100 * 0.5 ^ 3.6 * 10 ^ 1.2 ≈ 100 * 0.0825 * 15.85 ≈ 130.7, and 10 *
        ' Log10(130.7) + 126 ≈ 147.2. PrIn must not be zero. If PrOut exceeds PrIn the base is
        ' negative, and ^ 3.6 gives NaN.
        DispersionRate = (MassInMilli ^ 2) * ((PrIn - PrOut) / PrIn) ^ 3.6 * (TIn / MwIn) ^ 1.2

        GenSPL = 10 * Log10(DispersionRate) + 126

        'Energy Institute default adjustment
        If Solver.IsEnergyInstituteAIV Then
            ' The Energy Institute option raises the level by exactly 0.1.
            GenSPL = GenSPL + 0.1
        End If

        Return True


    End Function

    Function CalculateSPL() As Boolean Implements IUnitOp.CalculateSPL
        Dim PCon(1) As clsSegRes
        Dim i As Integer
        Dim InBranch As Integer
        Dim OutBranch As Integer
        Dim InIdx As Integer
        Dim OutIdx As Integer
        Dim Inlet As clsSegRes
        Dim Outlet As clsSegRes
        Dim NeighbourSPl As Double
        Dim GeneratedSPL As Double

        'DESCRIPTION:   Calculate SPL Source outlet from an Orifice Plate
        '               The branch with positive mass flow is taken as the inlet.

        For i = 0 To 1
            PCon(i) = Me.ConObject(i).SegRes
        Next i

        'Check mass flows are known, return false if not calculated yet

        If PCon(0).MassFlow = -32767 Or PCon(1).MassFlow = -32767 Then
            Return False
        End If

        'Find inlet branch
        If PCon(0).MassFlow > 0 Then
            ' Zero or negative flow on connection 0 makes connection 1 the inlet. No check is
            ' made that the two flows agree.
            InBranch = 0
        Else
            InBranch = 1
        End If

        InIdx = Me.ConIndex(InBranch)

        OutBranch = 1 - InBranch

        OutIdx = Me.ConIndex(OutBranch)

        'Set Inlet and outlet SegRes Classes

        Inlet = PCon(InBranch)
        Outlet = PCon(OutBranch)

        NeighbourSPl = Inlet.SPL(InIdx)

        'Return false unless the SPL is known
        If NeighbourSPl = -32767 Then
            Return False
        End If

        GeneratedSPL = -32767

        'Return False if not enough information is available to calculate source SPL

        If Not CalculateGeneratedSPL(Inlet, InIdx, Outlet, OutIdx, GeneratedSPL) Then
            Return False
        End If

        ' -255 on either side means no noise from that source. When both are -255, the outlet
        ' receives -255.
        If NeighbourSPl = -255 Then
            ' no noise from the neighbour, pass on the generated noise
            Outlet.SPL(OutIdx) = GeneratedSPL
        Else
            If GeneratedSPL = -255 Then
                ' Neighbour has generated noise, we do not, so we pass on this information.
                Outlet.SPL(OutIdx) = NeighbourSPl
            Else
                'The SPL level at the outlet of this Orifice plate is the sum of
                'the generated and neighbouring noises
                Dim Intensity As Double
                Dim SPL As Double

                ' Use Intensities not dB numbers to add two sources.
                Intensity = 10 ^ (NeighbourSPl / 10) + 10 ^ (GeneratedSPL / 10)
                ' Decibel levels are added as intensities. For example, 140 and 140 give 10 *
                ' Log10(2 * 10 ^ 14) ≈ 143.0, not 280.
                SPL = 10 * Log10(Intensity)
                Outlet.SPL(OutIdx) = SPL
            End If
        End If

        ' The attenuation is subtracted after the two sources are combined. It is not applied
        ' when the outlet holds -255, so that marker is kept.
        If Not CustomAIVAttenuation = -32767 AndAlso Not Outlet.SPL(OutIdx) = -255 Then

            Outlet.SPL(OutIdx) -= CustomAIVAttenuation

        End If

        Return True


    End Function

    Public Sub clsUnitOp_SetEquationCoefficients(ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double()) Implements IUnitOp.SetEquationCoefficients
        On Error Resume Next
        SetEquationCoefficients(NZ, a, b)
    End Sub

    Sub SetEquationCoefficients(ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double())
        ' DESCRIPTION:  Sets up a matrix for solving pressures in clsPipes joined by an
        '               Orifice.
        '               Two connected pipes can have their equal pressure values merged into one.
        ' INPUT:        Pointer for usage in array a()
        ' RESULT:       Values are added to a() for the pressures at both connections


        Dim sign As Double


        On Error GoTo ErrHnd

        ' When the end indices differ, this row reads P0 - P1 = 0, so both connections carry
        ' one pressure.
        If lclConnections(0).Idx = lclConnections(1).Idx Then
            sign = 1.0#
        Else
            sign = -1.0#
        End If

        'give the first pipe connected to the orifice a coefficient of 1

        a(NZ).equation = Seq
        ' Each entry takes one slot in a and advances NZ. The caller must leave two free slots
        ' per orifice and reads NZ back for the next item.
        a(NZ).Variable = lclConnections(0).Con.Seq
        a(NZ).value = 1.0#

        NZ = NZ + 1

        'give the other node a coefficient of -1 or +1

        a(NZ).equation = Seq
        a(NZ).Variable = lclConnections(1).Con.Seq
        a(NZ).value = sign

        NZ = NZ + 1
        b(Seq) = 0.0#

        Exit Sub

' Any failing step, such as an unconnected pipe, is skipped and the next line runs. NZ still
' advances, so the slot count stays fixed even when an entry is left incomplete.
ErrHnd:
        Resume Next

    End Sub

    Sub SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a() As tLinearEquationEntry, ByRef b() As Double)
        'DESCRIPTION:   Impose that the flows in both connections are equal
        'INPUT:         An array a() and the equation number
        'RESULT:       An array (a), which codifies the relationships
        'GLOBALS:      Modified: ne,a()


        On Error GoTo ErrHnd

        Dim t As clsPipe

        'Take the pipe at lclConnections(0) and link it to its relevant flow node

        t = lclConnections(0).Con


        a(NZ).equation = ne
        a(NZ).Variable = t.SeqNode
        ' Test flow 0 is read on each pipe whatever the connection index. The row is |F0| * x0
        ' - |F1| * x1 = 0, so with test flows 100 and 100 the coefficients are 100 and -100.
        a(NZ).value = Math.Abs(t.SegRes.TestFlow(0))

        NZ = NZ + 1

        t = lclConnections(1).Con

        a(NZ).equation = ne
        a(NZ).Variable = t.SeqNode
        a(NZ).value = -Math.Abs(t.SegRes.TestFlow(0))
        NZ = NZ + 1
        b(ne) = 0.0#
        ' ne advances by exactly one equation per call. b(ne) is zeroed before ne moves on.
        ne = ne + 1

        Exit Sub

ErrHnd:
        Resume Next

    End Sub

    Public Sub clsUnitOp_SetMwEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double()) Implements IUnitOp.SetMwEquationCoefficients
        On Error Resume Next
        SetMwEquationCoefficients(ne, NZ, a, b)
    End Sub

    Sub SetPartialEquationCoefficients(ByRef ne As Short, ByRef NZ As Short, ByRef a As tLinearEquationEntry(), ByRef b As Double()) Implements IUnitOp.SetPartialEquationCoefficients
        'DESCRIPTION:   Sets up a matrix for solving flows in clsPipes joined by an
        '               Orifice.
        'INPUT:         Pointer for usage in array a(), and the equation output number
        'RESULT:        A matrix problem in array a

        Dim DirSign As Double

        On Error GoTo ErrHnd


        ' When both pipes already have a test flow, no row is added and ne and NZ stay
        ' unchanged. The caller must not count an equation for this orifice in that case.
        If lclConnections(0).Con.SegRes.TestFlow(0) <> -32767 And
            lclConnections(1).Con.SegRes.TestFlow(0) <> -32767 Then
            Exit Sub
        End If

        ' This is the same sign rule as TestBalanceLoop. Equal end indices give F0 + F1 = 0
        ' and different ones give F0 - F1 = 0.
        If lclConnections(0).Idx = lclConnections(1).Idx Then
            DirSign = 1.0#
        Else
            DirSign = -1.0#
        End If

        'give the first pipe connected to the orifice a coefficient of 1
        a(NZ).equation = ne
        a(NZ).Variable = lclConnections(0).Con.SeqNode
        a(NZ).value = 1.0#

        NZ = NZ + 1

        'give the other node a coefficient of -1 or +1

        a(NZ).equation = ne
        a(NZ).Variable = lclConnections(1).Con.SeqNode
        a(NZ).value = DirSign


        NZ = NZ + 1
        b(ne) = 0.0

        ne = ne + 1

        Exit Sub

ErrHnd:
        Resume Next

    End Sub


    Sub PropagatePressureFlag() Implements IUnitOp.PropagatePressureFlag
        'DESCRIPTION:       Propagate the pressure flag from this item

        Dim item As IUnitOp

        item = Me
        modIface.PropagatePressureFlag(item)

    End Sub

    Function isValidOrifice() As Boolean
        'DESCRIPTION:   Checks if orifice input is within size bounds

        isValidOrifice = False

        Dim DMax As Double = -32767
        Dim IPTube As clsPipe = Me.ConObject(0)
        Dim OPTube As clsPipe = Me.ConObject(1)

        ' This check takes its diameter in a different order from Pressure: DratioIn on
        ' connection 0, then DratioOut on connection 1, and only then Diameter. Each ratio is
        ' used only when its pipe diameter is known.
        If Not lclDratioIn = -32767 AndAlso Not IPTube.Internal = -32767 Then
            DMax = lclDratioIn * IPTube.Internal
        ElseIf Not lclDratioOut = -32767 AndAlso Not OPTube.Internal = -32767 Then
            DMax = lclDratioOut * OPTube.Internal
        Else
            DMax = lclDiameter
        End If

        If Not DMax = -32767 Then
            ' The orifice must be strictly smaller than both pipes. With DratioIn 0.9, pipe 0
            ' at 100 and pipe 1 at 80, the orifice is 90, which is not below 80, so the result
            ' is False. If no size can be derived, the result is also False.
            If DMax < IPTube.Internal AndAlso DMax < OPTube.Internal Then isValidOrifice = True

        End If


    End Function

End Class
