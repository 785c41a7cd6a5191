' Holds solver-side choke types and two classes that record choked-flow results.
' ChokeStatusTracker keeps one ChokeResult per unit-op/inlet/outlet name triple, creating it on
' first lookup, and lets callers flag or filter all results for one unit op. ChokeResult stores
' the choke conditions, with -32767 marking values not yet set. AnalyzeChokeType classifies where
' the choke sits from the unit op's type and its pipe connections. Filtering by type only finds
' results after AnalyzeChokeType has run, since new and cleared results hold UnknownChokeType.
Option Strict Off
Option Explicit On

Imports Fnet.Mixture
Imports Fnet
Imports System.Collections.Generic
Imports System.Linq
Imports ZenviDex.Utility
Imports ZenviDex.clsSolver

Partial Public Class clsSolver

    ''' <summary>
    ''' Passes straight through to the backing field, with no validation of the assigned basis.
    ''' </summary>
    Property AIVFlowBasis As AIVFlowBasisType
        Get
            Return mAIVFlowBasis
        End Get
        Set(value As AIVFlowBasisType)
            mAIVFlowBasis = value
        End Set
    End Property

    Private Structure ObjectAnalysisStatus
        <VBFixedArray(2)> Public ConArray() As Integer
        Public ConCount As Integer
        Public ConMade As Integer
        Public Excluded As Boolean
        Public Ignored As Boolean
        Public obj As Fnet.IUnitOp
        Public ObjType As Integer
        Public SeePressure As Boolean
        ''' <summary>
        ''' ConArray is Nothing in a fresh structure value, so Initialize must run before it is
        ''' indexed; ReDim ConArray(2) gives three slots, indices 0 to 2, matching the
        ''' VBFixedArray(2) attribute.
        ''' </summary>
        Public Sub Initialize()
            ReDim ConArray(2)
        End Sub
    End Structure

    Public Enum AIVVaporFractionEnum
        Mass
        Mole
        Volume
    End Enum

    Public Enum AIVMixedPhaseSourceEnum
        IgnoreAll
        IgnoreByVaporFraction
        VaporPhaseOnly
    End Enum

    Private Enum LnSearchReturn
        lsrAborted = 0
        lsrFailed = 1
        lsrOk = 2
        lsrChangedEquations = 3
    End Enum

End Class


Public Class ChokeStatusTracker

    ''' <summary>
    ''' Keyed by the exact (unit op, inlet, outlet) name triple, so lookups are case- and
    ''' whitespace-sensitive, unlike the per-unit-op scans below, which trim the unit-op name.
    ''' </summary>
    Private mChokeStatus As Dictionary(Of Tuple(Of String, String, String), ChokeResult)

    Public Sub New()
        mChokeStatus = New Dictionary(Of Tuple(Of String, String, String), ChokeResult)
    End Sub

    ''' <summary>
    ''' Get-or-create: the first request for a triple adds a fresh ChokeResult (not choked, all
    ''' values -32767, unknown type), and later requests return that same instance, so callers
    ''' update it in place.
    ''' </summary>
    Public Function getChokeResult(uoname As String, inletname As String, outletname As String) As ChokeResult
        Dim name = Tuple.Create(uoname, inletname, outletname)
        If mChokeStatus.ContainsKey(name) Then
            Return mChokeStatus(name)
        Else
            Dim chk = New ChokeResult(uoname, inletname, outletname)
            mChokeStatus.Add(name, chk)
            Return chk
        End If
    End Function

    Public Sub ClearAll()
        mChokeStatus.Clear()
    End Sub

    ''' <summary>
    ''' Applies the flag to every entry whose trimmed unit-op name matches, so "V1 " and "V1" are
    ''' both updated; passing False also wipes each entry's stored values and type through the
    ''' IsChoked setter.
    ''' </summary>
    Public Sub SetChoke(uoname As String, ischoked As Boolean)
        For Each k In mChokeStatus.Keys
            If k.Item1.Trim.Equals(uoname.Trim) Then
                mChokeStatus(k).IsChoked = ischoked
            End If
        Next
    End Sub

    Public Function getAllChokes(uoname As String) As List(Of ChokeResult)
        Dim chklst As List(Of ChokeResult) = New List(Of ChokeResult)
        For Each k In mChokeStatus.Keys
            If k.Item1.Trim.Equals(uoname.Trim) Then
                ' Skips entries whose pressure still holds -32767, the value set by the
                ' constructor and by un-choking, so only results with an assigned pressure are
                ' returned.
                If mChokeStatus(k).ChokePressure <> -32767 Then
                    chklst.Add(mChokeStatus(k))
                End If
            End If
        Next
        Return chklst
    End Function

    Public Function getInvisibleChokes(uoname As String) As List(Of ChokeResult)
        Dim chklst As List(Of ChokeResult) = New List(Of ChokeResult)
        For Each k In mChokeStatus.Keys
            If k.Item1.Trim.Equals(uoname.Trim) Then
                ' Only entries already classified by AnalyzeChokeType as InternalBodyChoke
                ' qualify; unclassified entries are left out.
                If mChokeStatus(k).Type = ChokeType.InternalBodyChoke Then
                    chklst.Add(mChokeStatus(k))
                End If
            End If
        Next
        Return chklst
    End Function

    Public Function getAllInvisibleChokes() As List(Of ChokeResult)
        Dim chklst As List(Of ChokeResult) = New List(Of ChokeResult)
        ' Covers every unit op's entries, taking a list snapshot of the values first.
        For Each k In mChokeStatus.Values.ToList
            If k.Type = ChokeType.InternalBodyChoke Then
                chklst.Add(k)
            End If
        Next
        Return chklst
    End Function

End Class


Public Class ChokeResult

    Private mChokeUnitOp As String
    Private mChokeDia As Double
    Private mChokePres As Double
    Private mChokeTemp As Double
    Private mChokeDensity As Double
    Private mChokeVelocity As Double
    Private mIsChoked As Boolean
    Private mType As ChokeType
    Private mInlet As String
    Private mOutlet As String

    Property ChokeUnitOp As String
        Get
            Return mChokeUnitOp
        End Get
        Set(val As String)
            mChokeUnitOp = val
        End Set
    End Property

    Property ChokeDia() As Double
        Get
            Return mChokeDia
        End Get
        Set(ByVal Value As Double)
            mChokeDia = Value
        End Set
    End Property

    Property ChokePressure() As Double
        Get
            Return mChokePres
        End Get
        Set(ByVal Value As Double)
            mChokePres = Value
        End Set
    End Property

    Property ChokeTemp() As Double
        Get
            Return mChokeTemp
        End Get
        Set(ByVal Value As Double)
            mChokeTemp = Value
        End Set
    End Property

    Property ChokeDensity() As Double
        Get
            Return mChokeDensity
        End Get
        Set(ByVal Value As Double)
            mChokeDensity = Value
        End Set
    End Property

    Property ChokeVelocity() As Double
        Get
            Return mChokeVelocity
        End Get
        Set(ByVal Value As Double)
            mChokeVelocity = Value
        End Set
    End Property

    Property IsChoked() As Boolean
        Get
            Return mIsChoked
        End Get
        Set(ByVal Value As Boolean)
            ' Un-choking resets diameter, pressure, temperature, density, velocity and type to
            ' their constructor values; setting True keeps whatever was stored.
            If Value = False Then
                ClearChokeResults()
            End If
            mIsChoked = Value
        End Set
    End Property

    ReadOnly Property Type() As ChokeType
        Get
            Return mType
        End Get
    End Property

    ReadOnly Property Inlet() As String
        Get
            Return mInlet
        End Get
    End Property

    ReadOnly Property Outlet() As String
        Get
            Return mOutlet
        End Get
    End Property

    Private Sub ClearChokeResults()
        mChokeDia = -32767
        mChokePres = -32767
        mChokeTemp = -32767
        mChokeDensity = -32767
        mChokeVelocity = -32767
        mType = ChokeType.UnknownChokeType
    End Sub

    Public Sub New(unitop As String, inlet As String, outlet As String)
        mChokeUnitOp = unitop
        mInlet = inlet
        mOutlet = outlet
        mIsChoked = False
        mChokeDia = -32767
        mChokePres = -32767
        mChokeTemp = -32767
        mChokeDensity = -32767
        mChokeVelocity = -32767
        mType = ChokeType.UnknownChokeType
    End Sub

    ''' <summary>
    ''' Determine the type of the choke
    ''' </summary>
    ''' <remarks>
    ''' 3 types of chokes
    ''' 1. Source choke
    ''' 2. Inlet line choke
    ''' 3. Pipe segment with choke, inside/exit of the pipe line
    ''' </remarks>
    Public Sub AnalyzeChokeType(unitop As IUnitOp)
        ' Control and relief valves are classed as source chokes regardless of their inlet and
        ' outlet names.
        If unitop.ItemType = ObjectTypeConstants.objControlValve Then
            mType = ChokeType.SourceChoke
        ElseIf unitop.ItemType = ObjectTypeConstants.objReliefValve Then
            mType = ChokeType.SourceChoke
        Else
            ' Either stream name containing this fixed identifier marks an inlet-line choke; this
            ' test runs before any name comparison with the unit op.
            If mInlet.Contains("28C6E0AF-33E0-47EC-915B-E658D8F30F49") Or mOutlet.Contains("28C6E0AF-33E0-47EC-915B-E658D8F30F49") Then
                'inlet line node
                mType = ChokeType.InletLineChoke
            Else
                ' Compares against the stored unit-op name, not unitop.ViewName: when neither end
                ' of the choke is named after the unit op, it is treated as a pipe-end choke
                ' without looking at connections.
                If Not mInlet.Equals(mChokeUnitOp) And Not mOutlet.Equals(mChokeUnitOp) Then
                    mType = ChokeType.ExternalPipeEndChoke
                    Exit Sub
                End If
                'check if this is an external choke at pipe joint
                'if the inlet of this pipe is connected to a unitop and the mach is 1.0, then not in the middle of the pipe
                If Me.Inlet.Equals(unitop.ViewName) AndAlso Not unitop.ItemType = ObjectTypeConstants.ObjPipe Then
                    mType = ChokeType.InternalBodyChoke
                Else
                    ' Looks for a connected pipe named as this choke's inlet, finds which of its
                    ' two ends (0 or 1) attaches to this unit op, and reads the Mach number there;
                    ' 0.999995 differs from 1.0 by 5e-6, within the 1e-5 tolerance, giving
                    ' ExternalPipeEndChoke, while 0.9998 gives InternalBodyChoke.
                    For i = 0 To unitop.ConCount - 1
                        Dim uo = unitop.ConObject(i)
                        If Not uo Is Nothing Then
                            If uo.ItemType <> ObjectTypeConstants.ObjPipe Then Continue For
                            If Me.Inlet.Equals(uo.ViewName) Then
                                Dim ind = -32767
                                For j = 0 To 1
                                    ' If both ends connect to the unit op, the later index, 1,
                                    ' wins.
                                    If uo.ConObject(j) IsNot Nothing AndAlso uo.ConObject(j).ViewName.Equals(unitop.ViewName) Then
                                        ind = j
                                    End If
                                Next
                                ' A pipe without segment results, or whose mass flow is still
                                ' -32767, is passed over and the scan continues.
                                If ind <> -32767 AndAlso uo.SegRes IsNot Nothing AndAlso uo.SegRes.MassFlow <> -32767 Then
                                    If Math.Abs(1.0 - uo.SegRes.MachNoUsed(CShort(ind))) <= 0.00001 Then
                                        mType = ChokeType.ExternalPipeEndChoke
                                    Else
                                        mType = ChokeType.InternalBodyChoke
                                    End If
                                    Exit Sub
                                End If
                            End If
                        End If
                    Next
                    ' Reached when no connected pipe yields a usable Mach number.
                    mType = ChokeType.UnknownChokeType
                End If
            End If
        End If
    End Sub

End Class
