Public Class clsScenario
'------------------------------------------------------------------------------------------------------
'CLASS    : ZenviDex.clsScenario
'PURPOSE  : Contain source data
'COMMENTS : Clases DO NOT implement a destructor, they are therefore not
'           bound to a properties window in Visual Basic 6. Instead
'           there is a Dispose method which attepmts to destroy the
'           class internals and the class should therefore be set to
'           nothing for memory recovery
'------------------------------------------------------------------------------------------------------
Const Ver As Integer = 3
Private lclVersion As Integer
'' local variable(s) to hold property value(s)
Private lclDirty As Boolean 'local copy to indicate if this scenario has changed
Private lclDone As Boolean 'local copy to indicate if this scenario has been calculated
Public HeadMach As Double 'Local copy
Public HeadVapVelocity As Double
Public HeadLiqVelocity As Double
Public HeadRv2 As Double
Public HeadNoise As Double

Private lclItemName As String 'Local copy to hold it's position in List
Public Pressure As Double 'Local copy
Public TailMach As Double 'Local copy
Public TailVapVelocity As Double
Public TailLiqVelocity As Double
Public TailRv2 As Double
Public TailNoise As Double
Public CalculateMe As Short

' Collections
Public SourceData As Collection
' Collections
Public SegRes As Collection
Public Scenario As IScenario

Public Property Done() As Boolean
    Get
        'used when retrieving if a scenario has been calculated
        Done = lclDone
    End Get
    Set(ByVal Value As Boolean)

        lclDone = Value
    End Set
End Property

Public Property Dirty() As Boolean
    Get
        'used when retrieving if a scenario has changed
        Dirty = lclDirty
    End Get
    Set(ByVal Value As Boolean)


        Dim litem_loopVariable As clsSegRes
        Dim lclData As clsSourceData
        'used to set if a scenario has changed

        ' throw away results already existing
        If Value Then
            ' Marking a scenario dirty discards its calculated results and source data and resets
            ' Done. Clearing the flag only stores it.
            Done = False
            If Not SegRes Is Nothing Then
                For Each litem_loopVariable In SegRes
                    ' Results that already hold nothing are skipped.
                    If Not litem_loopVariable.IsClear Then litem_loopVariable.Clear()
                Next
            End If

            If Not SourceData Is Nothing Then
                For Each lclData In SourceData
                    lclData.Clear()
                Next
            End If

        End If

        lclDirty = Value

    End Set
End Property

Public Property itemName() As String
    Get
        itemName = lclItemName
    End Get
    Set(ByVal Value As String)


        lclItemName = Value
    End Set
End Property

Default Public ReadOnly Property SegResOnKey(ByVal Key As String) As clsSegRes
    'used when retrieving a key for a Segment collection item
    Get
        Dim litem_loopVariable As clsSegRes

        For Each litem_loopVariable In SegRes
            ' Keys compare case-sensitively. The first match is returned, or Nothing when there is
            ' none.
            If Key = litem_loopVariable.Key Then
                SegResOnKey = litem_loopVariable
                Exit For
            End If
        Next

    End Get
End Property
Public ReadOnly Property SourceDataOnKey(ByVal Key As String) As clsSourceData
    'used when retrieving a key for a Segment collection item
    Get
        Dim litem_loopVariable As clsSourceData

        For Each litem_loopVariable In SourceData
            ' Keys compare case-sensitively. The first match is returned, or Nothing when there is
            ' none.
            If Key = litem_loopVariable.Key Then
                SourceDataOnKey = litem_loopVariable
                Exit Property
            End If
        Next

        litem_loopVariable = Nothing

    End Get
End Property
Public ReadOnly Property ViewName() As String
    'used when retrieving the name of the view item used ultimately in menu sheets, view
    'lists and so forth
    Get
        ' Trimmed so that padded names display without surrounding spaces.
        ViewName = Trim(lclItemName)
    End Get
End Property

Private Sub Class_Initialize_Renamed()
    Dim i As Integer
    Dim lclSegRes As clsSegRes
    Dim YSegmentData As clsSourceData

    Dim SourceDataCount As Integer
    Dim SegResCount As Integer


    ' set up the interface object
    Scenario = New IScenario
    Scenario.ScenarioRef = Me
    ' end interface object


    'intialise class
    lclVersion = Ver
    lclItemName = vbNullString
    lclDone = False
    Pressure = VBNULLVALUE
    ' This runs through the Dirty setter while SegRes and SourceData are still Nothing, so only
    ' Done and the flag are set here.
    Dirty = True
    CalculateMe = 0

    HeadMach = 0.3
    HeadVapVelocity = VBNULLVALUE
    HeadLiqVelocity = VBNULLVALUE
    HeadRv2 = VBNULLVALUE
    HeadNoise = 100

    TailMach = 0.5
    TailVapVelocity = VBNULLVALUE
    TailLiqVelocity = VBNULLVALUE
    TailRv2 = VBNULLVALUE
    TailNoise = 100

    'create a source data collection for each segment of the graph

    If Scenarios.Count > 0 Then
        SourceDataCount = Scenarios(1).SourceData.Count
    Else
        SourceDataCount = 0
    End If


    SourceData = New Collection
    For i = 1 To SourceDataCount
        YSegmentData = New clsSourceData
        SourceData.Add(YSegmentData)
    Next


    If Scenarios.Count > 0 Then
        SegResCount = Scenarios(1).SegRes.Count
    Else
        SegResCount = 0
    End If

    SegRes = New Collection
    For i = 1 To SegResCount
        lclSegRes = New clsSegRes
        SegRes.Add(lclSegRes)
    Next

    mDisposed = False

End Sub
Public Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
End Sub

Private Sub Class_Terminate_Renamed()

    On Error Resume Next
    Dispose()

End Sub
Protected Overloads Overrides Sub Finalize()
    Class_Terminate_Renamed()
    MyBase.Finalize()
End Sub
Private mDisposed As Boolean
Public Sub Dispose()

    Dim i As Short

    Dim j As Short


    On Error Resume Next

    ' The flag makes the teardown run once, whether Dispose is called directly or from Finalize.
    If Not mDisposed Then


        ' remove all results
        j = CShort(SegRes.Count)

        ' Removing from the end keeps the remaining positions valid while each entry is disposed.
        For i = j To 1 Step -1

            SegRes(i).Dispose()
            SegRes.Remove(i)

        Next

        ' clear out collection
        For Each lclSegRes As clsSegRes In SegRes
            lclSegRes.Dispose()
        Next

        SegRes = Nothing

        j = CShort(SourceData.Count)
        For i = j To 1 Step -1
            SourceData(i).Dispose()
            SourceData.Remove(i)
        Next

        For Each lclSourceData As clsSourceData In SourceData
            lclSourceData.Dispose()
        Next

        SourceData = Nothing

        ' Breaks the interface object's reference back to this scenario.
        Scenario.ScenarioRef = Nothing
        Scenario = Nothing

        mDisposed = True
        Cooperate()

    End If

End Sub
Public Sub Copy(ByRef From As clsScenario)

    Dim lclSegRes As clsSegRes
    Dim lclSourceData As clsSourceData
    Dim i As Integer

    With From

        lclItemName = .itemName
        Pressure = .Pressure
        ' Dirty is copied before the entries, so the clearing done by the setter does not wipe the
        ' values copied below.
        Dirty = .Dirty
        Done = .Done

        HeadNoise = .HeadNoise
        HeadMach = .HeadMach
        HeadVapVelocity = .HeadVapVelocity
        HeadLiqVelocity = .HeadLiqVelocity
        HeadRv2 = .HeadRv2

        TailNoise = .TailNoise
        TailMach = .TailMach
        TailVapVelocity = .TailVapVelocity
        TailLiqVelocity = .TailLiqVelocity
        TailRv2 = .TailRv2


        ' Entries are paired by position with From, so From needs at least as many entries, in the
        ' same order.
        i = 0
        For Each lclSourceData In SourceData
            i = i + 1
            lclSourceData.Copy(CType(From.SourceData(i), clsSourceData))
        Next

        i = 0
        For Each lclSegRes In SegRes
            i = i + 1
            lclSegRes.Copy(CType(From.SegRes(i), clsSegRes))
        Next

    End With

End Sub
''' <summary>
''' Unlike Copy, this copies only the source status and result estimates of each entry. The scalar
''' fields are still copied in full.
''' </summary>
Public Sub CopyBasic(ByRef From As clsScenario)

    ' copy to this instance those details (such as status) that may have been transferred
    ' from a pipeline analysis

    Dim lclSegRes As clsSegRes
    Dim lclSourceData As clsSourceData
    Dim i As Integer

    With From

        lclItemName = .itemName
        Pressure = .Pressure
        Dirty = .Dirty
        Done = .Done

        HeadNoise = .HeadNoise
        HeadMach = .HeadMach
        HeadVapVelocity = .HeadVapVelocity
        HeadLiqVelocity = .HeadLiqVelocity
        HeadRv2 = .HeadRv2


        TailNoise = .TailNoise
        TailMach = .TailMach
        TailVapVelocity = .TailVapVelocity
        TailLiqVelocity = .TailLiqVelocity
        TailRv2 = .TailRv2

        i = 0
        For Each lclSourceData In SourceData
            i = i + 1 ' copy the source
            lclSourceData.CopyStatus(CType(From.SourceData(i), clsSourceData))
        Next

        i = 0
        For Each lclSegRes In SegRes
            i = i + 1 ' copy the estimated initial results
            lclSegRes.CopyEstimates(CType(From.SegRes(i), clsSegRes))
        Next

    End With


End Sub
Public Sub ResultRemove(ByRef itemName As String)
    Dim C, i As Integer

    C = SegRes.Count

    For i = 1 To C
        ' Only the first case-insensitive match is removed. A name with no match leaves the
        ' collection unchanged.
        If UCase(SegRes(i).itemName) = UCase(itemName) Then
            SegRes.Remove(i)
            Exit For
        End If
    Next

End Sub
Public Sub SourceRemove(ByRef itemName As String)
    Dim C, i As Integer

    C = SourceData.Count

    For i = 1 To C
        If UCase(SourceData(i).itemName) = UCase(itemName) Then
            SourceData.Remove(i)
            Exit For
        End If
    Next


End Sub

Public Function DoMe() As Boolean
    On Error Resume Next

    ' AllScenarios 0 calculates only the active scenario, 1 every scenario, and 2 only those with
    ' a nonzero CalculateMe. Any other value gives False.
    If Solver.AllScenarios = 0 And Scenarios.Active Is Me Then
        DoMe = True
    Else
        If Solver.AllScenarios = 1 Then
            DoMe = True
        Else
            If (Solver.AllScenarios = 2) And (CalculateMe <> 0) Then
                DoMe = True
            Else
                DoMe = False
            End If
        End If
    End If

End Function
Private Function WorthStarting() As Boolean

    ' ignores leakers and SeriesBlockCheck
    On Error Resume Next

    Dim lclSource As clsSourceData
    Dim lclCanCalc As Boolean
    WorthStarting = False
    For Each lclSource In SourceData
        ' A source counts only when it is not ignored, has a positive mass flow, and its node can
        ' calculate. An empty SourceData gives False.
        If lclSource.Ignored = 0 And lclSource.MassFlow > 0 Then
            lclCanCalc = False
            lclCanCalc = Nodes.OnKey(lclSource.Key).CanCalc
            If lclCanCalc Then
                WorthStarting = True
                Exit For
            End If
        End If
    Next lclSource

End Function

Public Sub EraseResults()
    ' Should never need to be called, must clear the variable rather than try this
    ' it doesn't provide the correct re-calc functionality

    Dim litem_loopVariable As clsSegRes

    Cooperate()
    For Each litem_loopVariable In SegRes
        litem_loopVariable.Clear()
    Next
    Cooperate()

End Sub
End Class
