' Wraps flow-bleed nodes for outside callers. IBleed holds one clsBleed and edits its connections,
' name and input data. IBleeds finds, counts, adds and deletes bleeds inside the shared Nodes
' container, which also holds other node types. A connection end counts as free while its index
' reads -32767, and both ends must be free before ConSet joins a bleed to a pipe. Connecting,
' adding and deleting call Scenarios.DirtyAll afterwards.
Option Explicit On
Imports ZenviDex.Enums

Public Class IBleed
    '=================================================================
    ' class Bleed - implements a general level bleed
    '=================================================================
    Dim myBleed As clsBleed
    ''' <summary>
    ''' Gives other classes in the assembly access to the wrapped clsBleed. It must be set before
    ''' the other members are used, since they dereference myBleed.
    ''' </summary>
    Friend Property BleedRef() As clsBleed
        Get
            BleedRef = myBleed
        End Get
        Set(ByVal Value As clsBleed)
            myBleed = Value
        End Set
    End Property
    ''' <summary>
    ''' Looks the pipe up by key in Pipes, then applies the same free-end checks as Connect before
    ''' linking. It reports them under codes 891 and 893.
    ''' </summary>
    Public Sub setConnection(ByRef ConnectionIdx As fntNodeEnd, ByRef Pipekey As String, ByRef PipeConnectionIdx As fntPipeEnd)
        On Error GoTo Errh

        If myBleed.ConIndex(ConnectionIdx) <> -32767 Then Err.Raise(vbObjectError + 891, "Flarenet.Pipe", "Connection Index Not Free") : Exit Sub
        Dim PipeRef As IUnitOp = Pipes.OnKey(Pipekey)
        ' Or evaluates both tests. A pipe end is taken if it already holds an object or if its
        ' index is anything other than -32767.
        If (PipeRef.ConObject(PipeConnectionIdx) IsNot Nothing) Or (PipeRef.ConIndex(PipeConnectionIdx) <> -32767) Then Err.Raise(vbObjectError + 893, "Flarenet.Pipe", "Target Connection Not Free") : Exit Sub
        myBleed.ConSet(ConnectionIdx, PipeRef, PipeConnectionIdx)
        Scenarios.DirtyAll()
        Exit Sub
' Errors raised above land here and are re-raised with their own number, source and description,
' so callers see them unchanged.
Errh:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Sub Connect(ByRef ConnectionIdx As fntNodeEnd, ByRef Pipe As IPipe, ByRef PipeConnectionIdx As fntPipeEnd)
        ' DESCRIPTION:
        '   Connect this Flow bleed to a pipe.

        ' PARAMETERS:
        '   ConnectionIdx:  Connector index at this Bleed.
        '   Pipe:  Pipe object.
        '   PipeConnectionIdx:  Connector index at this Pipe.
        On Error GoTo Errh

        If myBleed.ConIndex(ConnectionIdx) <> -32767 Then Err.Raise(vbObjectError + 1891, "Flarenet.Bleed", "Connection Index Not Free") : Exit Sub
        If Pipe Is Nothing Then Err.Raise(vbObjectError + 1892, "Flarenet.Bleed", "Invalid Connection Object") : Exit Sub
        If (Pipe.PipeRef.ConObject(PipeConnectionIdx) IsNot Nothing) Or (Pipe.PipeRef.ConIndex(PipeConnectionIdx) <> -32767) Then Err.Raise(vbObjectError + 1893, "Flarenet.Bleed", "Target Connection Not Free") : Exit Sub

        ' ConSet receives the inner pipe object from PipeRef, not the IPipe wrapper.
        myBleed.ConSet(ConnectionIdx, Pipe.PipeRef, PipeConnectionIdx)
        Scenarios.DirtyAll()
        Exit Sub
Errh:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Sub Disconnect(ByRef ConnectionIdx As fntNodeEnd)
        ' DESCRIPTION:
        '   Disconnects the connection at the given End.

        ' PARAMETERS:
        '   ConnectionIdx:  Connector index at this Bleed.

        On Error Resume Next
        ' Because of On Error Resume Next, this step is silent: an unconnected end or a failure
        ' inside ConKill raises nothing. The link is removed by the connected object's upper-cased
        ' name.
        If myBleed.ConObject(ConnectionIdx) IsNot Nothing Then
            myBleed.ConKill(UCase(myBleed.ConObject(ConnectionIdx).itemName))
        End If
    End Sub

    Private Sub Class_Terminate_Renamed()
        '=================================================================
        ' class: Bleed
        ' method:  Terminate_Renamed
        '=================================================================
        myBleed = Nothing
    End Sub

    ''' <summary>
    ''' Renames the bleed and then copies the input fields. The upper-cased name is keyed to test
    ''' for a clash. A match counts as a clash only if it belongs to another node, so passing the
    ''' bleed's current name again is allowed. The bleed is then removed from Nodes under its old
    ''' key and put back at the same position after itemName has changed. A clash raises 1804 before
    ''' anything is modified.
    ''' </summary>
    Public Sub SetInputData(ByRef bleedData As FNetActXBleedInputData)
        Dim bleedIdx As Integer
        Dim Key As String
        Dim Name As String

        Name = UCase(bleedData.Name)
        Key = AddKey(Name)
        bleedIdx = Nodes.IndexOnKey(Key)
        If (bleedIdx <> -1) And (Key <> myBleed.Key) Then
            Err.Raise(vbObjectError + 1804, "Flarenet.FlowBleed", "Name Already Exists")
        Else
            Key = myBleed.Key
            ' Disconnect from Nodes container
            bleedIdx = Nodes.IndexOnKey(Key)
            myBleed.itemName = AddKey(bleedData.Name)
            Nodes.Remove(Key)
            ' After removal the count has dropped by one, so an old position equal to Count + 1
            ' means the bleed was last and is appended. For example, with five nodes and the bleed
            ' at 5, Count becomes 4 and 5 = 4 + 1. Any other position, such as 3, is passed back
            ' to Add.
            If bleedIdx = (Nodes.Count + 1) Then
                Nodes.Add(myBleed)
            Else
                Nodes.Add(myBleed, bleedIdx)
            End If
            myBleed.Location = bleedData.Location
            myBleed.Ignored = bleedData.Ignored
            myBleed.FlowMultiplier = bleedData.OfftakeMultiplier
            myBleed.FlowOffset = bleedData.OfftakeOffset
            myBleed.FlowMinimum = bleedData.OfftakeMinimum
            myBleed.FlowMaximum = bleedData.OfftakeMaximum
            myBleed.PresDrop = bleedData.BleedPressureDrop
            myBleed.CustomAIVAttenuation = bleedData.CustomAIVAttenuation
        End If
    End Sub

    ''' <summary>
    ''' Uses the same clash test and remove-and-reinsert as SetInputData but changes only the name.
    ''' </summary>
    Public Sub SetName(ByRef myName As String)
        Dim bleedIdx As Integer
        Dim Key As String
        Dim Name As String

        Name = UCase(myName)
        Key = AddKey(Name)
        bleedIdx = Nodes.IndexOnKey(Key)
        If (bleedIdx <> -1) And (Key <> myBleed.Key) Then
            Err.Raise(vbObjectError + 1804, "Flarenet.FlowBleed", "Name Already Exists")
        Else
            Key = myBleed.Key
            ' Disconnect from Nodes container
            bleedIdx = Nodes.IndexOnKey(Key)
            myBleed.itemName = AddKey(myName)
            Nodes.Remove(Key)
            If bleedIdx = (Nodes.Count + 1) Then
                Nodes.Add(myBleed)
            Else
                Nodes.Add(myBleed, bleedIdx)
            End If
        End If
    End Sub


End Class

Public Class IBleeds
    Implements System.Collections.IEnumerable
    '=================================================================
    ' class Bleeds - a collection of Flow Bleeds
    '=================================================================
    Public ReadOnly Property Count() As Short
        Get
            ' Counts by scanning every node and keeping only objFlowBleed items, so the result is
            ' the number of bleeds, not the size of Nodes.
            Dim o As IUnitOp
            Count = 0
            For Each o In Nodes
                '> See if we are collecting array of Bleeds
                If o.ItemType = ObjectTypeConstants.objFlowBleed Then
                    Count = CShort(Count + 1)
                End If
            Next o
        End Get
    End Property
    ''' <summary>
    ''' Searches linearly by key and item type. A name that matches no bleed, or matches a node of
    ''' another type, leaves the result Nothing without raising an error.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Name As String) As IBleed
        Get
            Dim myO As IUnitOp
            Dim myBleed As clsBleed
            Dim Name2 As String
            Dim Key As String
            Name2 = UCase(Name)
            Key = AddKey(Name2)
            '> Find Bleed By Name
            For Each myO In Nodes
                If Key = myO.Key AndAlso myO.ItemType = ObjectTypeConstants.objFlowBleed Then
                    myBleed = CType(myO, clsBleed)
                    Item = myBleed.Bleed
                    Exit For
                End If
            Next myO
        End Get
    End Property

    ''' <summary>
    ''' indx is 1-based and counts bleeds only. With Nodes holding a pipe, bleed A, a tee and bleed
    ''' B, indx 2 counts A as 1 and B as 2 and stops on B. For indx 0 the loop stops on the first
    ''' node while Count is still 0, and the Count &lt;&gt; 0 test turns that into Nothing. An indx
    ''' beyond the last bleed also gives Nothing.
    ''' </summary>
    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As IBleed
        Get
            Dim myO As IUnitOp
            Dim myBleed As clsBleed
            Dim Count As Short
            Count = 0
            For Each myO In Nodes
                '> See if are collecting array of Bleeds
                If myO.ItemType = ObjectTypeConstants.objFlowBleed Then
                    Count = CShort(Count + 1)
                End If
                If Count = indx Then Exit For
            Next myO
            If Count <> 0 And Count = indx Then
                myBleed = CType(myO, clsBleed)
                ItemByIndex = myBleed.Bleed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Enumeration comes from Nodes.Bleeds rather than from the type filtering that Count and
    ''' ItemByIndex do.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Nodes.Bleeds.GetEnumerator()
    End Function

    ''' <summary>
    ''' Name defaults to an empty string, so the duplicate check and key assignment run unless
    ''' Nothing is passed explicitly. The new bleed is appended to Nodes and its IBleed wrapper is
    ''' returned.
    ''' </summary>
    Public Function Add(Optional ByVal Name As String = "") As IBleed
        Dim Key As String
        On Error GoTo Errh
        Dim myBleed As clsBleed
        If Not IsNothing(Name) Then
            Dim tempname As String
            tempname = Name
            Key = AddKey(tempname)
            ' Any result other than -1 is treated as an existing node with this key and raises
            ' 2362.
            If Nodes.Index(Key) <> -1 Then
                Err.Raise(vbObjectError + 2362, "Flarenet.Bleeds", "Name already exists")
                Exit Function
            End If
        End If
        myBleed = New clsBleed
        If Not IsNothing(Name) Then myBleed.itemName = CStr(Key)
        Nodes.Add(myBleed)
        Scenarios.DirtyAll()
        Add = myBleed.Bleed
        Exit Function
Errh:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function

    Public Sub Delete(ByRef Name As String)
        '=================================================================
        ' class: Bleeds
        ' method: Delete
        ' Description: Removes the bleed from both the container and the
        '   objects it knows about.
        '=================================================================
        On Error GoTo Errh
        Dim myBleed As clsBleed
        Dim ic As Short
        Dim iconn As Short
        Dim Key As String
        ' The key is built here as "#" plus the upper-cased name, not through AddKey.
        Key = "#" & UCase(Name)
        myBleed = CType(Nodes.OnKey(Key), clsBleed)
        ' The Nodes position is taken before any connection is removed and is used afterwards to
        ' remove the bleed by position.
        iconn = CShort(Nodes.IndexOnKey(Key))
        If myBleed Is Nothing Then
            Err.Raise(vbObjectError + 2364, "Flarenet.Bleeds", "Invalid Index")
            Exit Sub
        End If
        '> First get rid of any connections this Bleed has
        For ic = 0 To myBleed.ConCount - 1
            ' Each connected end is released by its partner's upper-cased name before Destroy
            ' runs.
            If Not myBleed.ConObject(ic) Is Nothing Then
                myBleed.ConKill(UCase(myBleed.ConObject(ic).itemName))
            End If
        Next ic
        '> Destroy this Bleed
        myBleed.Destroy()
        Nodes.Remove(iconn)
        Scenarios.DirtyAll()
        Exit Sub
Errh:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Sub DeleteByIndex(ByRef indx As Short)
        Dim ic As Short
        Dim iconn As Short
        On Error GoTo Errh
        ' indx counts bleeds only, as in ItemByIndex. iconn is that bleed's position in Nodes.
        Dim myBleed As clsBleed = ItemByIndex(indx)?.BleedRef
        iconn = Nodes.IndexOnKey(myBleed?.Key)
        If myBleed Is Nothing Then
            Err.Raise(vbObjectError + 2364, "Flarenet.Bleeds", "Invalid Index")
            Exit Sub
        End If
        '> First get rid of any connections this Bleed has
        For ic = 0 To myBleed.ConCount - 1
            If Not myBleed.ConObject(ic) Is Nothing Then
                myBleed.ConKill(UCase(myBleed.ConObject(ic).itemName))
            End If
        Next ic
        '> Destroy this Bleed
        myBleed.Destroy()
        Nodes.Remove(iconn)
        Scenarios.DirtyAll()
        Exit Sub
Errh:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub


End Class
