Public Class clsScenarios
    Implements System.Collections.IEnumerable
'------------------------------------------------------------------------------------------------------
'CLASS    : ZenviDex.clsScenarios
'PURPOSE  : Hold the current and past calculation scenarios
'COMMENTS : Clases DO NOT implement a destructor, they are therefore not
'           bound to a properties window in Visual Basic 6. Instead
'           there is a Dispose method which attepmts to destroy the
'           class internals and the class should therefore be set to
'           nothing for memory recovery
'------------------------------------------------------------------------------------------------------
Const Ver As Integer = 1
'local variable to hold collection
Private lclCol As Collection
Private lclVersion As Integer
Private lclCurrent As Integer
Private lclActive As clsScenario

Public ResultsList As Collection ' collection of pipes for reading results
Public Scenarios As Collection ' used solely when passing a compute list to the iface object
'

Public Function Add(ByRef NewItem As clsScenario, Optional ByRef sKey As String = "", Optional ByRef Before As Integer = VBNULLVALUE, Optional ByRef After As Integer = VBNULLVALUE) As clsScenario

    ' Errors from the collection, such as a duplicate key, are ignored here, so the item is
    ' returned whether or not it was stored.
    On Error Resume Next

    ' VBNULLVALUE marks an omitted position. String keys are stored upper-cased so that Item and
    ' Remove, which also upper-case string keys, find them regardless of case.
    If Len(sKey) = 0 And Before = VBNULLVALUE And After = VBNULLVALUE Then
        lclCol.Add(NewItem)
    ElseIf Len(sKey) = 0 And Before <> VBNULLVALUE And After = VBNULLVALUE Then
        lclCol.Add(NewItem, Before:=Before)
    ElseIf Len(sKey) = 0 And Before = VBNULLVALUE And After <> VBNULLVALUE Then
        lclCol.Add(NewItem, After:=After)
    ElseIf Len(sKey) > 0 And Before = VBNULLVALUE And After = VBNULLVALUE Then
        lclCol.Add(NewItem, UCase(sKey))
    ElseIf Len(sKey) > 0 And Before <> VBNULLVALUE And After = VBNULLVALUE Then
        lclCol.Add(NewItem, UCase(sKey), Before:=Before)
    ElseIf Len(sKey) > 0 And Before = VBNULLVALUE And After <> VBNULLVALUE Then
        lclCol.Add(NewItem, UCase(sKey), After:=After)
    End If


    Add = NewItem

    ' 2010 added keyed access to scenarios
    Scenarios.Add(NewItem.Scenario, UCase(NewItem.itemName))

End Function
Public ReadOnly Property Count() As Integer
    Get
        Return lclCol.Count
    End Get
End Property
Public Property Current() As Integer
    Get
        'used when retrieving the current scenario number
        Return lclCurrent
    End Get
    Set(ByVal Value As Integer)

        Dim lclScen As clsScenario
        Dim lclPipe As clsPipe

        ' Value is a 1-based position in the collection, not a key. There is no error trap here,
        ' so an out-of-range value raises after lclCurrent is stored but before the active
        ' scenario changes.
        lclCurrent = Value

        lclScen = lclCol(lclCurrent)

        lclActive = lclScen

        Dim lclSource As Object
        Dim lclNodeObject As Object

        ' Each network source and pipe is pointed at this scenario's entry with the same key. A
        ' key without a matching entry gets Nothing.
        For Each lclSource In Nodes.Sources
            lclNodeObject = lclSource.NodeObject
            lclNodeObject.SourceData = lclScen.SourceDataOnKey(lclNodeObject.Key)
            lclNodeObject = Nothing
        Next lclSource

        For Each lclPipe In Pipes
            With lclPipe
                .SegRes = lclScen(.Key)
            End With
        Next lclPipe

        ' This must run after the pipes receive the new segment results, because the list is built
        ' from them.
        SetWoodForTrees()

    End Set
End Property
Default Public ReadOnly Property Item(ByVal Key As Object) As clsScenario
    Get
        ' this simply gets the scenario object using a key rather than an index
        ' returns nothing in the event that the expected index is not found
        Dim lclScen As clsScenario
        Dim lclPtr As clsScenario
        Dim Ptr As Object
        ' if key is ucase string, get on that key, if that fails try again on formal item name
        On Error Resume Next

        ' String keys are upper-cased to match the keys stored by Add. Any other key is passed
        ' through unchanged, so a number acts as a position.
        If VarType(Key) = vbString Then
            Ptr = UCase(Key)
        Else
            Ptr = Key
        End If

        lclScen = lclCol.Item((Ptr))

        ' A failed keyed lookup leaves lclScen as Nothing, so fall back to a trimmed,
        ' case-insensitive match on itemName. Nothing is returned when neither matches.
        If lclScen Is Nothing Then
            If VarType(Key) = vbString Then
                For Each lclPtr In lclCol
                    If UCase(Trim(lclPtr.itemName)) = Trim(Ptr) Then
                        lclScen = lclPtr
                        Exit For
                    End If
                Next lclPtr

            End If
        End If

        Return lclScen

    End Get
End Property
Public ReadOnly Property Active() As clsScenario
    Get
        'used when retrieving a reference to the current scenario
        Return lclActive
    End Get
End Property
Public Sub DirtyAll(Optional ByRef DataFlag As Boolean = True, Optional ByRef ExcludeThis As Object = Nothing)
    On Error Resume Next
    'set all scenarios to dirty and clear the flow paths of the sources

    Dim lclTGather As clsScenario
    Dim i As Integer
    Dim C As Integer

    ' Setting Dirty also clears each scenario's results and source data and resets Done.
    For Each lclTGather In lclCol
        lclTGather.Dirty = True
    Next

    C = Nodes.Sources.Count

    For i = 1 To C
        Nodes.Sources(i).NodeObject.FlowPath = Nothing
    Next i

    ' The global flag is raised only for data changes. Invalidating results alone leaves it
    ' unchanged.
    If DataFlag Then gblDirty = True

End Sub
Public Function Index(ByRef Name As String) As Integer
    'used when adding a scenario
    Dim m As Integer
    Dim I As Integer
    ' -1 means no match, and found positions are 1-based. Names are compared trimmed and
    ' case-insensitive.
    Index = -1

    m = lclCol.Count
    For I = 1 To m
        If Trim(CStr(UCase(lclCol.Item(I).itemName))) = Trim(UCase(Name)) Then
            Index = I
            Exit For
        End If
    Next I
End Function
Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    GetEnumerator = lclCol.GetEnumerator
End Function
Public Sub Remove(ByRef Key As Object)
    ' Key is passed by reference, so a string key is upper-cased in the caller's variable too.
    If VarType(Key) = vbString Then
        Key = UCase(Key)
    End If
    Scenarios.Remove(UCase(lclCol(Key).itemName))
    lclCol.Remove(Key)
End Sub

Private Sub Class_Initialize_Renamed()
    'creates the collection object when this class is created
    lclVersion = 1
    lclCurrent = 0
    lclCol = New Collection
    ResultsList = Nothing
    Scenarios = New Collection

End Sub
Public Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
End Sub
Private Sub Class_Terminate_Renamed()
    'destroys the collection object when this class is destroyed

    On Error Resume Next
    Dispose()

End Sub
Protected Overloads Overrides Sub Finalize()
    Class_Terminate_Renamed()
    MyBase.Finalize()
End Sub
Public Sub Dispose()

    Dim i As Short
    Dim C As Short

    On Error Resume Next

    lclActive = Nothing
    ' Each collection is checked for Nothing, so a second call, such as from Finalize after an
    ' explicit Dispose, does nothing more.
    If Not lclCol Is Nothing Then

        C = lclCol.Count
        ' Removing from the end keeps the positions of the remaining items unchanged while each
        ' one is disposed.
        For i = C To 1 Step -1
            lclCol.Item(i).dispose()
            lclCol.Remove(i)
        Next i
        lclCol = Nothing

    End If

    If Not ResultsList Is Nothing Then

        C = ResultsList.Count
        For i = C To 1 Step -1
            ResultsList.Item(i).dispose()
            ResultsList.Remove(i)
        Next i
        ResultsList = Nothing

    End If

    Scenarios = Nothing

End Sub
Public Sub SetWoodForTrees()

    ' as running results can employ much ram, disable if WoodForTrees is False
    On Error Resume Next
    ' The list is rebuilt only when WoodForTrees is 1, and otherwise the existing list is kept. It
    ' holds only pipes whose segment result has a MolarFlow other than VBNULLVALUE.
    If Preferences.WoodForTrees = 1 Then
        ResultsList = Nothing
        ResultsList = New Collection
        Dim lclPipe As clsPipe
        For Each lclPipe In Pipes
            If Not lclPipe.SegRes Is Nothing Then
                If lclPipe.SegRes.MolarFlow <> VBNULLVALUE Then
                    ResultsList.Add(CObj(lclPipe))
                End If
            End If
        Next lclPipe
    End If

End Sub
End Class
