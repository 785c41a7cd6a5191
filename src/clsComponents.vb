''' <summary>
''' Keeps the set of fluid components, plus four slot lists of clsKij matrices, and keeps every
''' dependent composition in step with the component count. Add and Remove update two parallel
''' collections and resize the global component work arrays. They then walk each scenario's source
''' data, the segment phase results when those are shown, and each vertical or horizontal separator,
''' so every composition gains or loses the fraction at the same position. Remove also calls
''' KijDelete to shrink the interaction matrices, and RemoveAll empties everything and calls
''' AllocAllKij(0). Compositions are indexed by position, so component order in these collections
''' must match fraction order everywhere.
''' </summary>
Public Class clsComponents
    Implements IEnumerable
    Private Const Ver As Integer = 3
    Public Enum PcEstimateType
        PceApi
        PceCavett
        PceLeeKelser
    End Enum
    Public Enum TcEstimateType
        TceApi
        TceCavett
    End Enum
    Public Enum VcEstimateType
        VcePitzer
    End Enum
    Public PcEstimate As PcEstimateType
    Public TcEstimate As TcEstimateType
    Public VcEstimate As VcEstimateType
    ''' <summary>
    ''' lclCol is keyed by upper-cased name and Components holds the same items without keys. Both
    ''' must keep the same order, because Remove indexes both by one position.
    ''' </summary>
    Private lclCol As Collection
    ''' <summary>
    ''' mBips(0 To 3) holds four collections, each seeded with one clsKij whose Prop equals its
    ''' slot. Slots 1 and 2 are bipKij matrices sized to the component count; slots 0 and 3 are
    ''' bipNone, which KijDelete skips.
    ''' </summary>
    Private mBips(3) As Collection
    Private mLastBips As Integer
    Public AutoEstimateBIP As Integer
    Public Components As Collection
    Public AllowAutoFlash As Boolean
    Private Sub Class_Initialize_Renamed()
        PcEstimate = PcEstimateType.PceCavett
        TcEstimate = TcEstimateType.TceCavett
        VcEstimate = VcEstimateType.VcePitzer
        lclCol = New Collection
        Components = New Collection
        mLastBips = 0
        mBips(0) = New Collection
        Dim Kij As New clsKij
        Kij.Prop = 0
        Kij.SubType = clsKij.bipType.bipNone
        Kij.Size = 0
        mBips(0).Add(Kij)
        mBips(1) = New Collection
        Kij = New clsKij
        Kij.Prop = 1
        Kij.SubType = clsKij.bipType.bipKij
        ' lclCol is still empty at this point, so both bipKij matrices start at size 0.
        Kij.Size = lclCol.Count
        mBips(1).Add(Kij)
        mBips(2) = New Collection
        Kij = New clsKij
        Kij.Prop = 2
        Kij.SubType = clsKij.bipType.bipKij
        Kij.Size = lclCol.Count
        mBips(2).Add(Kij)
        mBips(3) = New Collection
        Kij = New clsKij
        Kij.Prop = 3
        Kij.SubType = clsKij.bipType.bipNone
        Kij.Size = 0
        mBips(3).Add(Kij)
        AutoEstimateBIP = 1
        AllowAutoFlash = True
    End Sub
    Public Sub New()
        Call Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        ' Errors from Dispose are swallowed, so teardown does not raise.
        On Error Resume Next
        Call Dispose()
    End Sub
    ''' <summary>
    ''' The item goes into both lists first, so NoComps includes it. lclCol keys it by its upper-case
    ''' name, which Item looks up for a string key. Then each source composition, separator
    ''' no-vapour composition and, when phase properties are shown, each segment phase composition
    ''' gains one trailing fraction.
    ''' </summary>
    Public Function Add(ByRef Item As clsComponent) As clsComponent
        lclCol.Add(Item, UCase(Item.itemName))
        Components.Add(Item)
        Add = Item
        Dim NoComps As Integer = lclCol.Count
        If NoComps > 0 Then
            ' ReDim without Preserve drops the old contents of the global work arrays. For
            ' example, adding a third component gives NoComps = 3 and arrays indexed 0 to 2.
            ReDim gblFluidComps(NoComps - 1)
            ReDim gblHeavyComps(NoComps - 1)
            ReDim gblLightComps(NoComps - 1)
            ReDim gblMixedComps(NoComps - 1)
            ReDim gblVapourComps(NoComps - 1)
        End If
        Dim P As Integer, phs As Integer
        For Each Scen As clsScenario In Scenarios
            For Each SrcD As clsSourceData In Scen.SourceData
                With SrcD
                    Call .Composition.AddComponent()
                    ' With only one component, AddComponent has just set that composition to a
                    ' single fraction of 1.0, so the source takes its molecular weight from it.
                    If NoComps = 1 Then
                        .MolWt = .Composition.MolWt()
                    End If
                End With
            Next
            If Preferences.ViewPhaseProperties = 1 Then
                For Each Sr As clsSegRes In Scen.SegRes
                    With Sr
                        For P = 0 To 1
                            For phs = 0 To 4
                                ' Phase slots can be empty, so missing ones are skipped rather
                                ' than dereferenced.
                                If Sr.Phase(P, phs) Is Nothing Then Continue For
                                Sr.Phase(P, phs).Composition.AddComponent()
                            Next
                        Next
                    End With
                Next
            End If
        Next
        ' Separators keep their own no-vapour composition, which must also grow by one fraction to
        ' stay aligned.
        For Each Nd As IUnitOp In Nodes
            If Nd.ItemType() = ObjectTypeConstants.objVsep Then
                Dim VS As clsVSep = CType(Nd, clsVSep)
                Call VS.NoVapourComposition.AddComponent()
            ElseIf Nd.ItemType() = ObjectTypeConstants.objHsep Then
                Dim HS As clsHSep = CType(Nd, clsHSep)
                Call HS.NoVapourComposition.AddComponent()
            End If
        Next
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Count = lclCol.Count
        End Get
    End Property
    ''' <summary>
    ''' String keys are upper-cased to match the key Add stored, so name lookup ignores case.
    ''' Numeric keys pass straight through as 1-based positions.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As Object) As clsComponent
        Get
            If VarType(Key) = VariantType.String Then
                Key = UCase(Key)
            End If
            Item = lclCol.Item(Key)
        End Get
    End Property
    ''' <summary>
    ''' Valid indexes are 0 to 3, the four mBips slots.
    ''' </summary>
    Public ReadOnly Property kijs(ByVal Index As Short) As Collection
        Get
            kijs = mBips(Index)
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates lclCol, so items come back in insertion order.
        GetEnumerator = lclCol.GetEnumerator
    End Function
    Public Property LastBips() As Integer
        Get
            LastBips = mLastBips
        End Get
        Set(ByVal Value As Integer)
            mLastBips = Value
        End Set
    End Property
    ''' <summary>
    ''' Key is a 1-based position, not a name. The same position is removed from both collections,
    ''' every interaction matrix and every composition. Errors are ignored, so a failing step does
    ''' not stop the later ones.
    ''' </summary>
    Public Sub Remove(ByRef Key As Integer)
        On Error Resume Next
        lclCol.Remove(Key)
        Components.Remove(Key)
        ' remove the kij
        Call KijDelete(Key)
        Dim NoComps As Integer = lclCol.Count
        If NoComps > 0 Then
            ReDim gblFluidComps(NoComps - 1)
            ReDim gblHeavyComps(NoComps - 1)
            ReDim gblLightComps(NoComps - 1)
            ReDim gblMixedComps(NoComps - 1)
            ReDim gblVapourComps(NoComps - 1)
        End If
        Dim P As Integer, phs As Integer
        Dim tMolWt As Double, nSrcData As Boolean = False
        For Each Scen As clsScenario In Scenarios
            For Each SrcD As clsSourceData In Scen.SourceData
                With SrcD
                    tMolWt = .MolWt
                    Call .Composition.DeleteComponent(Key)
                    ' Molecular weight is recomputed because DeleteComponent renormalises the
                    ' remaining fractions.
                    .MolWt = .Composition.MolWt()
                End With
            Next
            If Preferences.ViewPhaseProperties = 1 Then
                For Each Sr As clsSegRes In Scen.SegRes
                    With Sr
                        For P = 0 To 1
                            For phs = 0 To 4
                                Call Sr.Phase(P, phs).Composition.DeleteComponent(Key)
                            Next
                        Next
                    End With
                Next
            End If
        Next
        For Each Nd As IUnitOp In Nodes
            If Nd.ItemType() = ObjectTypeConstants.objVsep Then
                Dim VS As clsVSep = CType(Nd, clsVSep)
                Call VS.NoVapourComposition.DeleteComponent(Key)
            ElseIf Nd.ItemType() = ObjectTypeConstants.objHsep Then
                Dim HS As clsHSep = CType(Nd, clsHSep)
                Call HS.NoVapourComposition.DeleteComponent(Key)
            End If
        Next
    End Sub
    Public Sub RemoveAll()
        On Error Resume Next
        lclCol.Clear()
        Components.Clear()
        Dim P As Integer, phs As Integer
        Dim tMolWt As Double, nSrcData As Boolean = False
        ' Rebuilds slots 0 to 2 of mBips with zero-size matrices; slot 3 keeps whatever it holds.
        Call AllocAllKij(0)
        Dim NoComps As Integer = lclCol.Count
        ' The global arrays shrink to one slot rather than becoming empty.
        ReDim gblFluidComps(0)
        ReDim gblHeavyComps(0)
        ReDim gblLightComps(0)
        ReDim gblMixedComps(0)
        ReDim gblVapourComps(0)
        For Each Scen As clsScenario In Scenarios
            For Each SrcD As clsSourceData In Scen.SourceData
                With SrcD
                    tMolWt = .MolWt
                    Call .Composition.DeleteAllComponent()
                    ' -32767 is the same marker clsComposition uses for an unset value.
                    .MolWt = -32767
                End With
            Next
            For Each Nd As IUnitOp In Nodes
                If Nd.ItemType() = ObjectTypeConstants.objVsep Then
                    Dim VS As clsVSep = CType(Nd, clsVSep)
                    Call VS.NoVapourComposition.DeleteAllComponent()
                ElseIf Nd.ItemType() = ObjectTypeConstants.objHsep Then
                    Dim HS As clsHSep = CType(Nd, clsHSep)
                    Call HS.NoVapourComposition.DeleteAllComponent()
                End If
            Next
            If Preferences.ViewPhaseProperties = 1 Then
                For Each Sr As clsSegRes In Scen.SegRes
                    With Sr
                        For P = 0 To 1
                            For phs = 0 To 4
                                Call Sr.Phase(P, phs).Composition.DeleteAllComponent()
                            Next
                        Next
                    End With
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Throws away slots 0, 1 and 2 and rebuilds each with one fresh clsKij. Slots 1 and 2 get size
    ''' nc, and slot 3 is left as is.
    ''' </summary>
    Public Sub AllocAllKij(ByRef nc As Short)
        mBips(0) = Nothing
        mBips(0) = New Collection
        Dim Kij As New clsKij
        Kij.Prop = 0
        Kij.SubType = clsKij.bipType.bipNone
        Kij.Size = 0
        mBips(0).Add(Kij)
        mBips(1) = Nothing
        mBips(1) = New Collection
        Kij = New clsKij
        Kij.Prop = 1
        Kij.SubType = clsKij.bipType.bipKij
        Kij.Size = nc
        mBips(1).Add(Kij)
        mBips(2) = Nothing
        mBips(2) = New Collection
        Kij = New clsKij
        Kij.Prop = 2
        Kij.SubType = clsKij.bipType.bipKij
        Kij.Size = nc
        mBips(2).Add(Kij)
    End Sub
    ''' <summary>
    ''' Removes row and column idx (1-based) from every matrix that is not bipNone, across all four
    ''' slots. It copies the old values into a scratch array and writes them back with indexes
    ''' shifted past idx. For example, size 3 with idx 2 leaves a 2 by 2 matrix built from old rows
    ''' and columns 1 and 3.
    ''' </summary>
    Public Sub KijDelete(ByRef idx As Integer)
        On Error GoTo Quit
        Dim k As Short, i As Short, j As Short
        Dim rowX As Short, colX As Short, Asz As Short
        Dim xx(,) As Double, Etype As Short
        For Etype = 0 To 3
            Asz = kijs(Etype).Count()
            For k = 1 To Asz
                With kijs(Etype).Item(k)
                    If .SubType <> clsKij.bipType.bipNone Then
                        Dim sz As Short = .Size
                        ' xx runs 0 to sz in each dimension, and only 1 to sz is used, matching
                        ' the 1-based value indexing.
                        ReDim xx(sz, sz)
                        For i = 1 To sz
                            For j = 1 To sz
                                xx(i, j) = kijs(Etype).Item(k).value(i, j)
                            Next j
                        Next i
                        ' Size is reduced before the write-back, which then fills only the new 1
                        ' to sz-1 range.
                        .Size = sz - 1
                        For i = 1 To sz - 1
                            If i < idx Then rowX = i Else rowX = i + 1
                            For j = 1 To sz - 1
                                If j < idx Then colX = j Else colX = j + 1
                                .value(i, j) = xx(rowX, colX)
                            Next j
                        Next i
                    End If
                End With
            Next k
        Next Etype
        Exit Sub
' Any error resumes at the next statement, so one failing matrix does not stop the rest.
Quit:
        Resume Next
    End Sub
    Public Sub Dispose()
        On Error Resume Next
        Components = Nothing
        If Not lclCol Is Nothing Then
            Dim Count As Int16 = lclCol.Count
            Dim IDx As Short
            ' Removing from the end keeps the lower positions valid while the loop runs.
            For IDx = Count To 1 Step -1
                Call lclCol.Remove(IDx)
            Next
            lclCol = Nothing
        End If
        Dim Etype As Short
        For Etype = 0 To 3
            mBips(Etype) = Nothing
        Next
    End Sub
End Class
