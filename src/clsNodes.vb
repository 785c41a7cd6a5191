' Keeps every unit operation of a network in one keyed master collection. Typed collections
' (bleeds, connectors, control valves, separators, orifice plates, relief valves, tees, tips) hold
' each item's inner object under the same key, and a separate source list holds clsSource wrappers
' for relief and control valves. Add writes to the master list, then the source list when it
' applies, then the typed list. Remove clears the same lists, so items should come and go only
' through these two methods to keep the lists in step. Lookups work by key, by trimmed
' case-insensitive name, or by 1-based position. The class is compiled only when the Mini constant
' is not 1.
Imports System.Windows.Forms

#If Mini <> 1 Then
Public Class clsNodes
    Implements System.Collections.IEnumerable
    Private Const Ver As Integer = 1
    Private lclVersion As Integer
    ''' <summary>
    ''' Master list in insertion order, keyed by each item's Key; Index and IndexOnKey count
    ''' positions in it from 1.
    ''' </summary>
    Private lclCol As Collection
    ''' <summary>
    ''' Source wrappers are added without a key, so they are found by position or by scanning names.
    ''' </summary>
    Private lclSrc As Collection
    Public Bleeds As Collection
    Public Connectors As Collection
    Public ControlValves As Collection
    Public HorizontalSeparators As Collection
    Public OrificePlates As Collection
    Public ReliefValves As Collection
    Public Tees As Collection
    Public Tips As Collection
    Public VerticalSeparators As Collection

    ''' <summary>
    ''' -32767 marks Before or After as not given, e.g. Before = 3 with After left out inserts the
    ''' item at position 3 of the master list.
    ''' </summary>
    Public Overloads Function Add(ByRef NewItem As Object, Optional ByRef Before As Integer = -32767, Optional ByRef After As Integer = -32767, Optional ByRef SourceIndex As Object = Nothing, Optional ByRef NoSource As Object = Nothing) As IUnitOp
        On Error Resume Next
        Dim objSrc As clsSource, Key As String, SrcDone As Boolean
        Key = NewItem.Key
        If Before = -32767 And After = -32767 Then
            ' A duplicate key makes Collection.Add raise an error, which On Error Resume Next
            ' passes over, so the rest of Add still runs.
            lclCol.Add(Item:=NewItem, Key:=Key)
        Else
            If Before <> -32767 And After = -32767 Then
                lclCol.Add(Item:=NewItem, Key:=Key, before:=Before)
            Else
                If Before = -32767 And After <> -32767 Then
                    lclCol.Add(Item:=NewItem, Key:=Key, after:=After)
                End If
            End If
        End If
        'Add item to source collection if suitable (default)
        If IsNothing(NoSource) = True Then
            ' NoSource left out, or given as 0, lets the item join the source list; any other
            ' value leaves SrcDone False.
            SrcDone = True
        Else
            If NoSource = 0 Then
                SrcDone = True
            End If
        End If
        If (NewItem.ItemType = ObjectTypeConstants.objReliefValve Or NewItem.ItemType = ObjectTypeConstants.objControlValve) And SrcDone Then
            objSrc = New clsSource
            objSrc.itemName = NewItem.itemName
            objSrc.NodeObject = NewItem
            ' The count is read from the global Nodes object. A SourceIndex one past that count
            ' appends, and any other value inserts before that position, e.g. with 4 sources, 5
            ' appends and 2 goes ahead of the current second entry.
            If CInt(SourceIndex) = Nodes.Sources.Count + 1 Then
                lclSrc.Add(Item:=objSrc, Key:=Nothing)
            Else
                lclSrc.Add(Item:=objSrc, Key:=Nothing, before:=SourceIndex)
            End If
        End If
        'Add to relevant collection
        Dim objItem As IUnitOp
        ' The caller gets the item itself, while the typed collections below get its inner object,
        ' such as NewItem.Tee.
        objItem = NewItem
        ' Item types outside these nine cases go only into the master list and, for valves, the
        ' source list.
        Select Case NewItem.ItemType
            Case ObjectTypeConstants.objFlowBleed
                Bleeds.Add(Item:=NewItem.Bleed, Key:=NewItem.Key)
            Case ObjectTypeConstants.objConnector
                Connectors.Add(Item:=NewItem.Connector, Key:=NewItem.Key)
            Case ObjectTypeConstants.objControlValve
                ControlValves.Add(Item:=NewItem.ControlValve, Key:=NewItem.Key)
            Case ObjectTypeConstants.objHsep
                HorizontalSeparators.Add(Item:=NewItem.Hsep, Key:=NewItem.Key)
            Case ObjectTypeConstants.objOrificePlate
                OrificePlates.Add(Item:=NewItem.Orifice, Key:=NewItem.Key)
            Case ObjectTypeConstants.objReliefValve
                ReliefValves.Add(Item:=NewItem.ReliefValve, Key:=NewItem.Key)
            Case ObjectTypeConstants.objTee
                Tees.Add(Item:=NewItem.Tee, Key:=NewItem.Key)
            Case ObjectTypeConstants.objTip
                Tips.Add(Item:=NewItem.Tip, Key:=NewItem.Key)
            Case ObjectTypeConstants.objVsep
                VerticalSeparators.Add(Item:=NewItem.Vsep, Key:=NewItem.Key)
        End Select
        Add = objItem
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            On Error Resume Next
            Count = lclCol.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As Object) As IUnitOp
        Get
            On Error Resume Next
            ' String keys look up by key and numbers by 1-based position. -32767, an unknown key
            ' or an out-of-range position all leave the result as Nothing.
            If VarType(Key) = VariantType.String Then
                Item = lclCol.Item(Key)
            Else
                If Key = -32767 Then
                    Key = Nothing
                Else
                    Item = lclCol.Item(Key)
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property OnKey(ByVal Key As String) As IUnitOp
        Get
            On Error Resume Next
            OnKey = lclCol.Item(Key)
        End Get
    End Property

    Public ReadOnly Property Sources() As Collection
        Get
            ' The live collection is returned, so changes a caller makes to it change this
            ' object's source list.
            Sources = lclSrc
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = lclCol.GetEnumerator
    End Function
    Public Sub Remove(ByRef Key As Object, Optional ByRef SrcKey As String = "")
        On Error Resume Next
        Dim i As Integer, strSRCKEY As String
        Dim objCol As Collection
        If VarType(Key) = VariantType.String Then Key = UCase(Key)

        If Not IsNothing(SrcKey) Then
            'Remove from sources list
            strSRCKEY = Trim(SrcKey)
            With lclSrc
                ' The scan runs from the end and stops at the first hit, so only the last entry
                ' whose trimmed name matches, ignoring case, is removed.
                For i = .Count To 1 Step -1
                    If StrComp(Trim(.Item(i).itemName), strSRCKEY, CompareMethod.Text) = 0 Then
                        .Remove(i)
                        Exit For
                    End If
                Next i
            End With
        End If

        ' The item's type picks which typed collection must lose its entry.
        Select Case lclCol.Item(Key).ItemType
            Case ObjectTypeConstants.objFlowBleed
                objCol = Bleeds
            Case ObjectTypeConstants.objConnector
                objCol = Connectors
            Case ObjectTypeConstants.objControlValve
                objCol = ControlValves
            Case ObjectTypeConstants.objHsep
                objCol = HorizontalSeparators
            Case ObjectTypeConstants.objOrificePlate
                objCol = OrificePlates
            Case ObjectTypeConstants.objReliefValve
                objCol = ReliefValves
            Case ObjectTypeConstants.objTee
                objCol = Tees
            Case ObjectTypeConstants.objTip
                objCol = Tips
            Case ObjectTypeConstants.objVsep
                objCol = VerticalSeparators
        End Select

        ' A numeric position is first turned into the item's key through the master list. This
        ' must happen before lclCol.Remove, which would shift the positions.
        If IsNumeric(Key) = True Then
            objCol.Remove(lclCol.Item(Key).Key)
        Else
            objCol.Remove(Key)
        End If
        lclCol.Remove(Key)
        ' Lets pending window messages run after each removal.
        System.Windows.Forms.Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Returns the 1-based position of the first item whose trimmed name matches, ignoring case, or
    ''' -1, e.g. " Tee1 " matches "tee1".
    ''' </summary>
    Public Function Index(ByRef Name As String) As Integer
        Dim i As Integer
        Dim strName As String
        Dim ObjItem As IUnitOp
        Index = -1
        strName = Trim(Name)
        i = 0
        For Each ObjItem In lclCol
            i = i + 1
            If StrComp(Trim(ObjItem.itemName), strName, CompareMethod.Text) = 0 Then
                Index = i
                Exit Function
            End If
        Next ObjItem


    End Function
    Public Function IndexOnKey(ByRef [Key] As String) As Integer

        Dim i As Integer
        Dim ObjItem As IUnitOp
        IndexOnKey = -1
        i = 0
        For Each ObjItem In lclCol
            i = i + 1
            ' Keys are compared with = here, without the trimming and text comparison that Index
            ' uses.
            If ObjItem.Key = Key Then
                IndexOnKey = i
                Exit Function
            End If
        Next ObjItem


    End Function
    ''' <summary>
    ''' Same name match as Index, but over the source list.
    ''' </summary>
    Public Function SourceIndex(ByRef Name As String) As Integer
        On Error Resume Next
        Dim i As Integer
        Dim strName As String
        SourceIndex = -1
        strName = Trim(Name)
        With lclSrc
            For i = 1 To .Count
                If StrComp(Trim(.Item(i).itemName), strName, CompareMethod.Text) = 0 Then
                    SourceIndex = i
                    Exit Function
                End If
            Next
        End With
    End Function
    Public Function SourceIndexOnKey(ByRef [Key] As String) As Integer
        On Error Resume Next
        Dim i As Integer
        SourceIndexOnKey = -1
        For i = 1 To lclSrc.Count
            If lclSrc.Item(i).Key = Key Then
                SourceIndexOnKey = i
                Exit Function
            End If
        Next
    End Function
    ''' <summary>
    ''' Add, Remove and the lookups all rely on these collections already existing.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        lclVersion = Ver
        lclCol = New Collection
        lclSrc = New Collection
        Bleeds = New Collection
        Connectors = New Collection
        ControlValves = New Collection
        HorizontalSeparators = New Collection
        OrificePlates = New Collection
        ReliefValves = New Collection
        Tees = New Collection
        Tips = New Collection
        VerticalSeparators = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        Dispose()
    End Sub
    ''' <summary>
    ''' Entries are removed from the end so the positions still to visit do not shift. Each master
    ''' item is disposed before removal, while the typed collections are only released.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        Dim i, n As Short
        If Not lclSrc Is Nothing Then
            n = lclSrc.Count
            For i = n To 1 Step -1
                lclSrc.Remove(i)
            Next i
            lclSrc = Nothing
        End If
        If Not lclCol Is Nothing Then
            n = lclCol.Count
            For i = n To 1 Step -1
                lclCol.Item(i).Dispose()
                lclCol.Remove(i)
            Next i
            lclCol = Nothing
        End If
        If Not Bleeds Is Nothing Then Bleeds = Nothing
        If Not Connectors Is Nothing Then Connectors = Nothing
        If Not ControlValves Is Nothing Then ControlValves = Nothing
        If Not HorizontalSeparators Is Nothing Then HorizontalSeparators = Nothing
        If Not OrificePlates Is Nothing Then OrificePlates = Nothing
        If Not ReliefValves Is Nothing Then ReliefValves = Nothing
        If Not Tees Is Nothing Then Tees = Nothing
        If Not Tips Is Nothing Then Tips = Nothing
        If Not VerticalSeparators Is Nothing Then VerticalSeparators = Nothing
    End Sub
End Class
#End If
