' Wraps an internal pipe object for outside callers: the input setters, connection methods and
' renames write through to the wrapped pipe, while the result getters read from a cache. The order
' of calls is: assign PipeRef, call PreGetResultInitialize with a scenario name to load that
' pipe's segment result and its 2x5 phase grid, read getters or PipeResult, then call
' PostGetResultCleanUp. Each getter returns -32767 when the cached object it needs is absent, and
' -32767 also marks a free connection index. Renaming removes the pipe from the global Pipes
' collection and puts it back at the same position, and also drops and recreates its scenario
' entries.
Imports System.Windows.Forms


Public Class IPipe

    ''' <summary>
    ''' The wrapped pipe. Every input setter, connection method and rename dereferences it, so
    ''' PipeRef must be assigned before any of them is used.
    ''' </summary>
    Private myPipe As clsPipe

    ''' <summary>
    ''' Friend, so only code in the same assembly can bind or read the wrapped pipe.
    ''' </summary>
    Friend Property PipeRef() As clsPipe
        Get
            Return myPipe
        End Get

        Set(ByVal Value As clsPipe)
            myPipe = Value
        End Set
    End Property


    ''' <summary>
    ''' Segment result for this pipe in the scenario chosen by PreGetResultInitialize. It is Nothing
    ''' before that call and after PostGetResultCleanUp, and then every scalar getter returns
    ''' -32767.
    ''' </summary>
    Private tmpSegRes As clsSegRes
    ''' <summary>
    ''' Phase cache indexed (end, slot). The first index runs 0..1 and matches the two EndResults
    ''' entries; the second runs 0..4, and slot 0 is what the OverAll getters read. An index outside
    ''' these ranges raises an IndexOutOfRangeException.
    ''' </summary>
    Private tmpPhs(1, 4) As clsPhase


    ''' <summary>
    ''' Each getter below starts from -32767, which means no result here, and replaces it only when
    ''' the cached object exists. No getter loads data itself, so all of them depend on
    ''' PreGetResultInitialize having run.
    ''' </summary>
    Public ReadOnly Property MolWtOverAll() As Double
        Get
            MolWtOverAll = -32767
            If tmpSegRes IsNot Nothing Then MolWtOverAll = tmpSegRes.MolWt
        End Get
    End Property

    Public ReadOnly Property MolarFlow() As Double
        Get
            MolarFlow = -32767
            If tmpSegRes IsNot Nothing Then MolarFlow = tmpSegRes.MolarFlow
        End Get
    End Property

    Public ReadOnly Property MassFlow() As Double
        Get
            MassFlow = -32767
            If tmpSegRes IsNot Nothing Then MassFlow = tmpSegRes.MassFlow
        End Get
    End Property


    Public ReadOnly Property RatedFlow() As Double
        Get
            RatedFlow = -32767
            If tmpSegRes IsNot Nothing Then RatedFlow = tmpSegRes.RatedFlow
        End Get
    End Property


    Public ReadOnly Property dpF() As Double
        Get
            dpF = -32767
            If tmpSegRes IsNot Nothing Then dpF = tmpSegRes.PresFriction
        End Get
    End Property

    Public ReadOnly Property dpE() As Double
        Get
            dpE = -32767
            If tmpSegRes IsNot Nothing Then dpE = tmpSegRes.PresElevation
        End Get
    End Property

    Public ReadOnly Property dpA() As Double
        Get
            dpA = -32767
            If tmpSegRes IsNot Nothing Then dpA = tmpSegRes.PresAcceleration
        End Get
    End Property

    Public ReadOnly Property FrictionFactor() As Double
        Get
            FrictionFactor = -32767
            If tmpSegRes IsNot Nothing Then FrictionFactor = tmpSegRes.FrictionFactor
        End Get
    End Property

    Public ReadOnly Property Reynolds() As Double
        Get
            Reynolds = -32767
            If tmpSegRes IsNot Nothing Then Reynolds = tmpSegRes.Reynolds
        End Get
    End Property

    Public ReadOnly Property ReynoldsUsed() As Double
        Get
            ReynoldsUsed = -32767
            If tmpSegRes IsNot Nothing Then ReynoldsUsed = tmpSegRes.ReynoldsUsed
        End Get
    End Property

    Public ReadOnly Property EquivLength() As Double
        Get
            EquivLength = -32767
            If tmpSegRes IsNot Nothing Then EquivLength = tmpSegRes.EquivLength
        End Get
    End Property


    Public ReadOnly Property PresFittings() As Double
        Get
            PresFittings = -32767
            If tmpSegRes IsNot Nothing Then PresFittings = tmpSegRes.PresFittings
        End Get
    End Property

    Public ReadOnly Property Duty() As Double
        Get
            Duty = -32767
            If tmpSegRes IsNot Nothing Then Duty = tmpSegRes.Duty
        End Get
    End Property


    Public ReadOnly Property HtcInt() As Double
        Get
            HtcInt = -32767
            If tmpSegRes IsNot Nothing Then HtcInt = tmpSegRes.HtcInt
        End Get
    End Property


    Public ReadOnly Property HtcConvExt() As Double
        Get
            HtcConvExt = -32767
            If tmpSegRes IsNot Nothing Then HtcConvExt = tmpSegRes.HtcConvExt
        End Get
    End Property


    Public ReadOnly Property HtcRadExt() As Double
        Get
            HtcRadExt = -32767
            If tmpSegRes IsNot Nothing Then HtcRadExt = tmpSegRes.HtcRadExt
        End Get
    End Property

    Public ReadOnly Property HtcOverall() As Double
        Get
            HtcOverall = -32767
            If tmpSegRes IsNot Nothing Then HtcOverall = tmpSegRes.Htc
        End Get
    End Property


    Public ReadOnly Property WallTemperature() As Double
        Get
            WallTemperature = -32767
            If tmpSegRes IsNot Nothing Then WallTemperature = tmpSegRes.WallTemperature
        End Get
    End Property

    Public ReadOnly Property ExtTemperature() As Double
        Get
            ExtTemperature = -32767
            If tmpSegRes IsNot Nothing Then ExtTemperature = tmpSegRes.ExtTemperature
        End Get
    End Property


    Public ReadOnly Property TipTemperature() As Double
        Get
            TipTemperature = -32767
            If tmpSegRes IsNot Nothing Then TipTemperature = tmpSegRes.TipTemp
        End Get
    End Property


    ''' <summary>
    ''' Default property, so wrapper(i) reads the flow regime at end i. Without a result, the -32767
    ''' is converted to the String "-32767" because of the return type.
    ''' </summary>
    Default Public ReadOnly Property FlowRegime(ByVal i As Integer) As String
        Get
            FlowRegime = -32767
            If tmpSegRes IsNot Nothing Then FlowRegime = tmpSegRes.FlowRegime(i)
        End Get
    End Property


    ''' <summary>
    ''' The indexed getters take an end index. PipeResult reads these same values for i = 0 and 1
    ''' only.
    ''' </summary>
    Public ReadOnly Property Temperature(ByVal i As Integer) As Double
        Get
            Temperature = -32767
            If tmpSegRes IsNot Nothing Then Temperature = tmpSegRes.Temp(i)
        End Get
    End Property

    Public ReadOnly Property PresStatic(ByVal i As Integer) As Double
        Get
            PresStatic = -32767
            If tmpSegRes IsNot Nothing Then PresStatic = tmpSegRes.PresProp(i)
        End Get
    End Property

    ''' <summary>
    ''' Reads phase slot 0 of end i instead of the segment result, so it can be -32767 even when
    ''' hasResult is True.
    ''' </summary>
    Public ReadOnly Property DensityOverAll(ByVal i As Integer) As Double
        Get
            DensityOverAll = -32767
            If tmpPhs(i, 0) IsNot Nothing Then DensityOverAll = tmpPhs(i, 0).density
        End Get
    End Property

    Public ReadOnly Property EnthalpyOverAll(ByVal i As Integer) As Double
        Get
            EnthalpyOverAll = -32767
            If tmpPhs(i, 0) IsNot Nothing Then EnthalpyOverAll = tmpPhs(i, 0).Enthalpy
        End Get
    End Property

    Public ReadOnly Property Velocity(ByVal i As Integer) As Double
        Get
            Velocity = -32767
            If tmpSegRes IsNot Nothing Then Velocity = tmpSegRes.Velocity(i)
        End Get
    End Property

    Public ReadOnly Property VelocityUsed(ByVal i As Integer) As Double
        Get
            VelocityUsed = -32767
            If tmpSegRes IsNot Nothing Then VelocityUsed = tmpSegRes.VelocityUsed(i)
        End Get
    End Property


    Public ReadOnly Property PresTotal(ByVal i As Integer) As Double
        Get
            PresTotal = -32767
            If tmpSegRes IsNot Nothing Then PresTotal = tmpSegRes.PresTotal(i)
        End Get
    End Property

    Public ReadOnly Property MachNo(ByVal i As Integer) As Double
        Get
            MachNo = -32767
            If tmpSegRes IsNot Nothing Then MachNo = tmpSegRes.MachNo(i)
        End Get
    End Property

    Public ReadOnly Property MachNoUsed(ByVal i As Integer) As Double
        Get
            MachNoUsed = -32767
            If tmpSegRes IsNot Nothing Then MachNoUsed = tmpSegRes.MachNoUsed(i)
        End Get
    End Property

    Public ReadOnly Property RhoV2(ByVal i As Integer) As Double
        Get
            RhoV2 = -32767
            If tmpSegRes IsNot Nothing Then RhoV2 = tmpSegRes.RhoV2(i)
        End Get
    End Property

    Public ReadOnly Property RhoV2Used(ByVal i As Integer) As Double
        Get
            RhoV2Used = -32767
            If tmpSegRes IsNot Nothing Then RhoV2Used = tmpSegRes.RhoV2Used(i)
        End Get
    End Property

    Public ReadOnly Property Energy(ByVal i As Integer) As Double
        Get
            Energy = -32767
            If tmpSegRes IsNot Nothing Then Energy = tmpSegRes.Energy(i)
        End Get
    End Property

    ''' <summary>
    ''' The two-index getters read tmpPhs(i, j) directly. Check hasPhaseResult(i, j) first to tell a
    ''' real value from the -32767 default.
    ''' </summary>
    Public ReadOnly Property density(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            density = -32767
            If tmpPhs(i, j) IsNot Nothing Then density = tmpPhs(i, j).density
        End Get
    End Property

    Public ReadOnly Property Enthalpy(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            Enthalpy = -32767
            If tmpPhs(i, j) IsNot Nothing Then Enthalpy = tmpPhs(i, j).Enthalpy
        End Get
    End Property

    Public ReadOnly Property Entropy(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            Entropy = -32767
            If tmpPhs(i, j) IsNot Nothing Then Entropy = tmpPhs(i, j).Entropy
        End Get
    End Property

    Public ReadOnly Property HeatCap(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            HeatCap = -32767
            If tmpPhs(i, j) IsNot Nothing Then HeatCap = tmpPhs(i, j).HeatCap
        End Get
    End Property

    Public ReadOnly Property MolWt(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            MolWt = -32767
            If tmpPhs(i, j) IsNot Nothing Then MolWt = tmpPhs(i, j).MolWt
        End Get
    End Property

    Public ReadOnly Property Fraction(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            Fraction = -32767
            If tmpPhs(i, j) IsNot Nothing Then Fraction = tmpPhs(i, j).Fraction
        End Get
    End Property

    Public ReadOnly Property SurfTen(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            SurfTen = -32767
            If tmpPhs(i, j) IsNot Nothing Then SurfTen = tmpPhs(i, j).SurfTen
        End Get
    End Property

    Public ReadOnly Property Viscosity(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            Viscosity = -32767
            If tmpPhs(i, j) IsNot Nothing Then Viscosity = tmpPhs(i, j).Viscosity
        End Get
    End Property

    Public ReadOnly Property Zfactor(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            Zfactor = -32767
            If tmpPhs(i, j) IsNot Nothing Then Zfactor = tmpPhs(i, j).Zfactor
        End Get
    End Property

    Public ReadOnly Property ThermCond(ByVal i As Integer, ByVal j As Integer) As Double
        Get
            ThermCond = -32767
            If tmpPhs(i, j) IsNot Nothing Then ThermCond = tmpPhs(i, j).ThermCond
        End Get
    End Property


    ''' <summary>
    ''' Returns a zero-based copy of the phase's composition fractions. When the phase or its
    ''' composition is absent, it returns a one-element array holding -32767.
    ''' </summary>
    Public ReadOnly Property PhaseComposition(ByVal i As Integer, ByVal j As Integer) As Double()

        Get

            Dim tmpC As clsComposition
            Dim tmpPhCom(0) As Double
            Dim x As Integer
            Dim y As Integer

            tmpPhCom(0) = -32767
            ' tmpC stays Nothing when the phase is missing, so the copy block below is skipped.
            If tmpPhs(i, j) IsNot Nothing Then tmpC = tmpPhs(i, j).Composition

            If tmpC IsNot Nothing Then

                ' Gives the number of fractions whatever the array's lower bound is; for example,
                ' bounds 1 to 3 give y = 3.
                y = UBound(tmpC.FractionArray) - LBound(tmpC.FractionArray) + 1

                ReDim tmpPhCom(y - 1)

                For x = 0 To y - 1
                    ' The composition's default indexer is read from 1. With y = 3, output slots
                    ' 0, 1 and 2 receive tmpC(1), tmpC(2) and tmpC(3).
                    tmpPhCom(x) = tmpC(x + 1)
                Next

            End If

            PhaseComposition = tmpPhCom

        End Get

    End Property


    '################################################################################
    '
    ' new components
    '
    '################################################################################
    Public WriteOnly Property Material() As Short
        Set(ByVal Value As Short)
            ' These write-only setters pass values straight to the wrapped pipe. They neither mark
            ' scenarios dirty nor touch the cached results.
            myPipe.Material = Value
        End Set
    End Property

    Public WriteOnly Property Schedule() As String
        Set(ByVal Value As String)
            myPipe.Schedule = Value
        End Set
    End Property

    Public WriteOnly Property Nominal() As String
        Set(ByVal Value As String)
            myPipe.Nominal = Value
        End Set
    End Property

    Public WriteOnly Property InternalDiameter() As Double
        Set(ByVal Value As Double)
            myPipe.Internal = Value
        End Set
    End Property

    Public WriteOnly Property WallThickness() As Double
        Set(ByVal Value As Double)
            myPipe.Thickness = Value
        End Set
    End Property

    Public WriteOnly Property Estimate() As Double
        Set(ByVal Value As Double)
            ' Stored on the pipe's segment result, not on the pipe. When SegRes is Nothing, the
            ' value is dropped without an error.
            Dim myRes As clsSegRes = myPipe.SegRes
            If myRes IsNot Nothing Then myRes.Estimate = Value
        End Set
    End Property


    ''' <summary>
    ''' Must run before any result getter, hasResult or PipeResult. Scenarios.Item(Scenario) is
    ''' indexed by the pipe's key to find its segment result, and that result's 2x5 phase grid is
    ''' copied into tmpPhs. When no segment result comes back, tmpPhs keeps whatever it held before.
    ''' </summary>
    Public Sub PreGetResultInitialize(ByRef Scenario As String)
        Dim x As Short
        Dim y As Short
        tmpSegRes = Scenarios.Item(Scenario)(myPipe.Key)
        If tmpSegRes IsNot Nothing Then
            For x = 0 To 1
                For y = 0 To 4
                    tmpPhs(x, y) = tmpSegRes.Phase(x, y)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clears both caches, so getters fall back to -32767 and hasResult returns False until the
    ''' next PreGetResultInitialize.
    ''' </summary>
    Public Sub PostGetResultCleanUp()
        Dim x As Short
        Dim y As Short
        tmpSegRes = Nothing
        For x = 0 To 1
            For y = 0 To 4
                tmpPhs(x, y) = Nothing
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reports only the cache state left by the last PreGetResultInitialize or
    ''' PostGetResultCleanUp.
    ''' </summary>
    Public Function hasResult() As Boolean
        hasResult = True
        If tmpSegRes Is Nothing Then hasResult = False
    End Function

    ''' <summary>
    ''' The indices are passed ByRef but not changed; the same 0..1 and 0..4 ranges as tmpPhs apply.
    ''' </summary>
    Public Function hasPhaseResult(ByRef i As Integer, ByRef j As Integer) As Boolean
        hasPhaseResult = True
        If tmpPhs(i, j) Is Nothing Then hasPhaseResult = False
    End Function

    Public Function PipeResult() As tPipeResult
        ' Any failure, including a missing segment result because PreGetResultInitialize found
        ' none, jumps to locErr and becomes error vbObjectError + 871.
        On Error GoTo locErr

        PipeResult.Initialize()

        'set overall properties
        PipeResult.MolWtOverAll = tmpSegRes.MolWt
        PipeResult.MolarFlow = tmpSegRes.MolarFlow
        PipeResult.MassFlow = tmpSegRes.MassFlow
        PipeResult.RatedFlow = tmpSegRes.RatedFlow
        PipeResult.dpF = tmpSegRes.PresFriction
        PipeResult.dpE = tmpSegRes.PresElevation
        PipeResult.dpA = tmpSegRes.PresAcceleration
        PipeResult.FrictionFactor = tmpSegRes.FrictionFactor
        PipeResult.Reynolds = tmpSegRes.Reynolds
        PipeResult.ReynoldsUsed = tmpSegRes.ReynoldsUsed
        PipeResult.EquivLength = tmpSegRes.EquivLength
        PipeResult.PresFittings = tmpSegRes.PresFittings
        PipeResult.Duty = tmpSegRes.Duty
        PipeResult.HtcInt = tmpSegRes.HtcInt
        PipeResult.HtcConvExt = tmpSegRes.HtcConvExt
        PipeResult.HtcRadExt = tmpSegRes.HtcRadExt
        PipeResult.HtcOverall = tmpSegRes.Htc
        PipeResult.WallTemperature = tmpSegRes.WallTemperature
        PipeResult.ExtTemperature = tmpSegRes.ExtTemperature
        PipeResult.TipTemperature = tmpSegRes.TipTemp

        'set endresults
        Dim x As Short
        ' One pass per pipe end. The density and enthalpy values fall back to -32767 when slot 0
        ' of that end is empty; all other values come from tmpSegRes.
        For x = 0 To 1
            PipeResult.EndResults(x).FlowRegime = tmpSegRes.FlowRegime(x)
            PipeResult.EndResults(x).Temperature = tmpSegRes.Temp(x)
            PipeResult.EndResults(x).PresStatic = tmpSegRes.PresProp(x)
            PipeResult.EndResults(x).DensityOverAll = -32767
            If tmpPhs(x, 0) IsNot Nothing Then PipeResult.EndResults(x).DensityOverAll = tmpPhs(x, 0).density
            PipeResult.EndResults(x).EnthalpyOverAll = -32767
            If tmpPhs(x, 0) IsNot Nothing Then PipeResult.EndResults(x).EnthalpyOverAll = tmpPhs(x, 0).Enthalpy
            PipeResult.EndResults(x).Velocity = tmpSegRes.Velocity(x)
            PipeResult.EndResults(x).VelocityUsed = tmpSegRes.VelocityUsed(x)
            PipeResult.EndResults(x).PresTotal = tmpSegRes.PresTotal(x)
            PipeResult.EndResults(x).PresTotalUsed = tmpSegRes.PresTotalUsed(x)
            PipeResult.EndResults(x).MachNo = tmpSegRes.MachNo(x)
            PipeResult.EndResults(x).MachNoUsed = tmpSegRes.MachNoUsed(x)
            PipeResult.EndResults(x).RhoV2 = tmpSegRes.RhoV2(x)
            PipeResult.EndResults(x).RhoV2Used = tmpSegRes.RhoV2Used(x)
            PipeResult.EndResults(x).Energy = tmpSegRes.Energy(x)
            PipeResult.EndResults(x).VapourFraction = tmpSegRes.VapourFraction(x)
            PipeResult.EndResults(x).SPL = tmpSegRes.SPL(x)
        Next

        'set phaseresults
        Dim i As Short
        Dim j As Short
        Dim y As Short
        ' The first pass counts the present phases so PhaseResults can be sized exactly. For
        ' example, slots (0,0), (0,1), (1,0) and (1,2) present give i = 4.
        i = 0
        For x = 0 To 1
            For j = 0 To 4
                If tmpPhs(x, j) IsNot Nothing Then i = i + 1
            Next
        Next

        ' With no phases, the function returns with the overall and end values already filled and
        ' PhaseResults as Initialize left it.
        If i <= 0 Then Exit Function

        ReDim PipeResult.PhaseResults(i - 1)

        ' The second pass fills entries in the same end-then-slot order as the count and tags each
        ' with its i and j so the caller can map it back. With the example above, the entries are
        ' (0,0), (0,1), (1,0) and (1,2).
        y = 0
        For x = 0 To 1
            For j = 0 To 4
                If tmpPhs(x, j) IsNot Nothing Then
                    PipeResult.PhaseResults(y).i = x
                    PipeResult.PhaseResults(y).j = j
                    PipeResult.PhaseResults(y).density = tmpPhs(x, j).density
                    PipeResult.PhaseResults(y).Enthalpy = tmpPhs(x, j).Enthalpy
                    PipeResult.PhaseResults(y).Entropy = tmpPhs(x, j).Entropy
                    PipeResult.PhaseResults(y).HeatCap = tmpPhs(x, j).HeatCap
                    PipeResult.PhaseResults(y).MolWt = tmpPhs(x, j).MolWt
                    PipeResult.PhaseResults(y).Fraction = tmpPhs(x, j).Fraction
                    PipeResult.PhaseResults(y).SurfTen = tmpPhs(x, j).SurfTen
                    PipeResult.PhaseResults(y).Viscosity = tmpPhs(x, j).Viscosity
                    PipeResult.PhaseResults(y).Zfactor = tmpPhs(x, j).Zfactor
                    PipeResult.PhaseResults(y).ThermCond = tmpPhs(x, j).ThermCond
                    y = y + 1
                End If
            Next
        Next

        Exit Function
' Reached only through On Error. The original error's number and description are replaced by the
' fixed number, with the pipe's item name as source.
locErr:
        Err.Raise(vbObjectError + 871, myPipe.itemName, "", "", "0")
    End Function


    ''' <summary>
    ''' A smaller form of PipeResult. It has the same flow, pressure-drop and friction values and
    ''' the same per-end values, but no heat-transfer values, no enthalpy, energy or SPL per end,
    ''' and no per-phase array. Errors map to the same vbObjectError + 871.
    ''' </summary>
    Public Function PipeResultForDesign() As tPipeResultForDesign
        On Error GoTo locErr

        PipeResultForDesign.Initialize()

        'set overall properties
        PipeResultForDesign.MolWtOverAll = tmpSegRes.MolWt
        PipeResultForDesign.MolarFlow = tmpSegRes.MolarFlow
        PipeResultForDesign.MassFlow = tmpSegRes.MassFlow
        PipeResultForDesign.RatedFlow = tmpSegRes.RatedFlow
        PipeResultForDesign.dpF = tmpSegRes.PresFriction
        PipeResultForDesign.dpE = tmpSegRes.PresElevation
        PipeResultForDesign.dpA = tmpSegRes.PresAcceleration
        PipeResultForDesign.FrictionFactor = tmpSegRes.FrictionFactor
        PipeResultForDesign.EquivLength = tmpSegRes.EquivLength
        PipeResultForDesign.PresFittings = tmpSegRes.PresFittings

        'set endresults
        Dim x As Short
        For x = 0 To 1
            PipeResultForDesign.EndResults(x).FlowRegime = tmpSegRes.FlowRegime(x)
            PipeResultForDesign.EndResults(x).Temperature = tmpSegRes.Temp(x)
            PipeResultForDesign.EndResults(x).PresStatic = tmpSegRes.PresProp(x)
            PipeResultForDesign.EndResults(x).DensityOverAll = -32767
            If tmpPhs(x, 0) IsNot Nothing Then PipeResultForDesign.EndResults(x).DensityOverAll = tmpPhs(x, 0).density
            PipeResultForDesign.EndResults(x).Velocity = tmpSegRes.Velocity(x)
            PipeResultForDesign.EndResults(x).VelocityUsed = tmpSegRes.VelocityUsed(x)
            PipeResultForDesign.EndResults(x).PresTotal = tmpSegRes.PresTotal(x)
            PipeResultForDesign.EndResults(x).PresTotalUsed = tmpSegRes.PresTotalUsed(x)
            PipeResultForDesign.EndResults(x).MachNo = tmpSegRes.MachNo(x)
            PipeResultForDesign.EndResults(x).MachNoUsed = tmpSegRes.MachNoUsed(x)
            PipeResultForDesign.EndResults(x).RhoV2 = tmpSegRes.RhoV2(x)
            PipeResultForDesign.EndResults(x).RhoV2Used = tmpSegRes.RhoV2Used(x)
            PipeResultForDesign.EndResults(x).VapourFraction = tmpSegRes.VapourFraction(x)
        Next

        Exit Function
locErr:
        Err.Raise(vbObjectError + 871, myPipe.itemName, "", "", "0")
    End Function


    ''' <summary>
    ''' Links one end of this pipe to a numbered connection of the node found by key, and on success
    ''' calls Scenarios.DirtyAll.
    ''' </summary>
    Public Sub setConnection(ByRef ConnectionIdx As Enums.fntPipeEnd, ByRef Nodekey As String, ByRef NodeConnectionIdx As Enums.fntNodeEnd)
        On Error GoTo errLoc
        Dim node As IUnitOp


        ' Err.Raise here jumps to errLoc, which raises the error again for the caller. The
        ' occupied slot therefore ends the call with an error reaching the caller.
        If myPipe.ConIndex(ConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 891, "Flarenet.Pipe", "Connection Index Not Free", "", 0)
            Exit Sub
        End If

        ' node is declared as IUnitOp, so ConObject and ConIndex below are read through that type.
        node = Nodes.OnKey(Nodekey)


        ' A target slot counts as free only when it has no object and its index is still -32767.
        If node.ConObject(NodeConnectionIdx) IsNot Nothing Or node.ConIndex(NodeConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 893, "Flarenet.Pipe", "Target Connection Not Free", "", 0)
            Exit Sub
        End If

        myPipe.ConSet(ConnectionIdx, node, NodeConnectionIdx)

        ' Connect does not make this call, so only connections made through this key-based method
        ' go through DirtyAll.
        Scenarios.DirtyAll(True, Nothing)

        Exit Sub
errLoc:
        ' Only the number, source and description are carried over to the raised error.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    ''' <summary>
    ''' Same check-and-link as setConnection, but it takes the node's public wrapper object instead
    ''' of a key. As in setConnection, the raised errors are handled by errLoc, which raises them
    ''' again for the caller.
    ''' </summary>
    Public Sub Connect(ByRef ConnectionIdx As Enums.fntPipeEnd, ByRef Node As Object, ByRef NodeConnectionIdx As Enums.fntNodeEnd)
        On Error GoTo errLoc

        Dim tmpNode As Object


        ' Checked before Node, so an occupied pipe end reports 891 even when Node is Nothing.
        If myPipe.ConIndex(ConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 891, "Flarenet.Pipe", "Connection Index Not Free", "", 0)
            Exit Sub
        End If

        If Node Is Nothing Then
            Err.Raise(vbObjectError + 892, "Flarenet.Pipe", "Invalid Connection Object", "", 0)
            Exit Sub
        End If

        ' Maps each listed wrapper type, by its type name, to the inner object it holds, and the
        ' link is made to that inner object rather than to the wrapper. Any other type leaves
        ' tmpNode as Nothing, so the late-bound check below fails and that error reaches the
        ' caller through errLoc.
        Select Case TypeName(Node)

            Case "IBleed"
                Dim tmp As IBleed
                tmp = CType(Node, IBleed)
                tmpNode = tmp.BleedRef

            Case "IConnector"
                Dim tmp As IConnector
                tmp = CType(Node, IConnector)
                tmpNode = tmp.ConnectorRef

            Case "IControlValve"
                Dim tmp As IControlValve
                tmp = CType(Node, IControlValve)
                tmpNode = tmp.VlvRef

            Case "IHorizontalSeparator"
                Dim tmp As IHorizontalSeparator
                tmp = CType(Node, IHorizontalSeparator)
                tmpNode = tmp.HsepRef

            Case "IOrificePlate"
                Dim tmp As IOrificePlate
                tmp = CType(Node, IOrificePlate)
                tmpNode = tmp.OrificeRef

            Case "IReliefValve"
                Dim tmp As IReliefValve
                tmp = CType(Node, IReliefValve)
                tmpNode = tmp.PsvRef

            Case "ITee"
                Dim tmp As ITee
                tmp = CType(Node, ITee)
                tmpNode = tmp.TeeRef

            Case "ITip"
                Dim tmp As ITip
                tmp = CType(Node, ITip)
                tmpNode = tmp.TipRef

            Case "IVerticalSeparator"
                Dim tmp As IVerticalSeparator
                tmp = CType(Node, IVerticalSeparator)
                tmpNode = tmp.VsepRef

        End Select

        ' Late-bound through Object, so ConObject and ConIndex are resolved at run time on the
        ' inner node.
        If tmpNode.ConObject(NodeConnectionIdx) IsNot Nothing Or tmpNode.ConIndex(NodeConnectionIdx) <> -32767 Then
            Err.Raise(vbObjectError + 893, "Flarenet.Pipe", "Target Connection Not Free", "", 0)
            Exit Sub
        End If

        myPipe.ConSet(ConnectionIdx, tmpNode, NodeConnectionIdx)

        Exit Sub
errLoc:
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub


    ''' <summary>
    ''' Does nothing when this end has no connected object. ConKill is given the connected object's
    ''' name in upper case, and On Error Resume Next lets any failure pass silently.
    ''' </summary>
    Public Sub Disconnect(ByRef ConnectionIdx As Enums.fntPipeEnd)
        On Error Resume Next
        If myPipe.ConObject(ConnectionIdx) IsNot Nothing Then
            myPipe.ConKill(UCase(myPipe.ConObject(ConnectionIdx).itemName))
        End If
    End Sub


    Private Sub Class_Terminate_Renamed()
        ' Releases the reference to the wrapped pipe.
        myPipe = Nothing
    End Sub

    ''' <summary>
    ''' Renames the pipe, moves it back into its old position and scenario entries, then overwrites
    ''' all of its inputs from pipeData.
    ''' </summary>
    Public Sub SetInputData(ByRef pipeData As FNetActXPipeInputData)
        Dim myName As String
        Dim myKey As String
        Dim iIdx As Integer
        Dim x1 As clsSegRes

        myName = UCase(pipeData.Name)

        myKey = AddKey(myName)

        iIdx = Pipes.IndexOnKey(myKey)

        ' The check uses the upper-cased name, so "p-1" and "P-1" give the same key, and a pipe
        ' cannot take a name another pipe holds in a different case. Renaming a pipe to its own
        ' name passes. The error has no local handler and reaches the caller before anything
        ' changes.
        If Not iIdx = -1 And myKey <> myPipe.Key Then
            Err.Raise(vbObjectError + 804, "Flarenet.Pipe", "Name Already Exists", "", 0)
        Else

            'get current index
            myKey = myPipe.Key
            ' The pipe's position before removal, kept so it can be put back in the same place.
            iIdx = Pipes.IndexOnKey(myKey)

            'set new name
            myName = pipeData.Name
            ' The stored name is built from pipeData.Name as given, not from the upper-cased copy
            ' used for the check.
            myPipe.itemName = AddKey(myName)

            'remove node
            Pipes.Remove(myKey)

            'delete the node's results
            myPipe.DeleteFromScenarios()

            'add back to the collection
            If iIdx = Pipes.Count + 1 Then
                ' After Remove the count has dropped by one, so iIdx = Count + 1 means the pipe
                ' was last. With 5 pipes and this one at 5, Count is 4 and this branch is taken;
                ' at index 2, the pipe is added back at 2.
                Pipes.Add(myPipe, -32767, -32767)
            Else
                Pipes.Add(myPipe, iIdx, -32767)
            End If

            'reset calculation arrays
            myPipe.AddToScenarios(False)

            'set new values
            myPipe.Location = pipeData.Location
            ' From here every input field is copied unconditionally, so a caller must fill all of
            ' pipeData, not only the fields it means to change.
            myPipe.Ignored = pipeData.Ignored
            myPipe.TailPipe = pipeData.IsTailpipe
            myPipe.Length = pipeData.Length
            myPipe.Elevation = pipeData.Elevation
            myPipe.Material = pipeData.Material
            myPipe.Roughness = pipeData.Roughness
            myPipe.ThermalCond = pipeData.ThermalConductivity
            myPipe.Nominal = pipeData.NominalDiameter
            ' Surrounding spaces are trimmed here, while the Schedule property setter passes its
            ' value untrimmed.
            myPipe.Schedule = Trim(pipeData.Schedule)
            myPipe.Internal = pipeData.InternalDiameter
            myPipe.Thickness = pipeData.WallThickness
            myPipe.CustomAIVAttenuation = pipeData.CustomAIVAttenuation

            myPipe.Lmultiply = pipeData.LengthMultiplier
            myPipe.FittingRoughness = pipeData.FittingRoughness
            myPipe.Koffset = pipeData.FittingLossConstant
            myPipe.Kmultiply = pipeData.FittingLossMultiply

            myPipe.ExternalMedium = pipeData.ExternalMedium
            myPipe.AmbientTemperature = pipeData.AmbientTemperature
            myPipe.WindSpeed = pipeData.ExternalMediumVelocity
            myPipe.HeatTransfer = pipeData.HeatTransferEnabled
            myPipe.RadiativeExternal = pipeData.ExtRadiativeHTC
            myPipe.Emissivity = pipeData.Emissivity
            myPipe.ElementsForQ = pipeData.ElementsForQ

            myPipe.InsName = pipeData.InsulationDescription
            myPipe.InsThickness = pipeData.InsulationThickness
            myPipe.InsConductivity = pipeData.InsulationThermCond
            myPipe.OutletTemp = pipeData.OutletTemperature
            myPipe.Duty = pipeData.ExternalDuty
            myPipe.VleMethod = pipeData.VLEMethodForPipe
            myPipe.Horizontal = pipeData.Horizontal
            myPipe.Inclined = pipeData.Inclined
            myPipe.Vertical = pipeData.Vertical
            myPipe.Elements = pipeData.Elements
            myPipe.FrictionFactor = pipeData.FrictionFactor
            myPipe.PayneCorrForBB = pipeData.PayneCorrForBB
            myPipe.IgnoreHeadRecovery = pipeData.StaticHeadContribution
            myPipe.DamperProperties = pipeData.DampingFactor
            ' The tearing and flow-bound settings are kept on the pipe's segment result object,
            ' which is read from SegRes after AddToScenarios has run.
            x1 = myPipe.SegRes
            x1.CannotTear = pipeData.CannotTear
            x1.Estimate = pipeData.Estimate
            x1.MaxStep = pipeData.MaxStep
            x1.MaxFlow = pipeData.MaxFlow
            x1.MinFlow = pipeData.MinFlow

        End If

    End Sub

    ''' <summary>
    ''' Runs the same rename sequence as SetInputData without touching any other input.
    ''' </summary>
    Public Sub SetName(ByRef myName As String)
        Dim myKey As String
        Dim iIdx As Integer
        Dim newName As String


        newName = UCase(myName)
        myKey = AddKey(newName)


        iIdx = Pipes.IndexOnKey(myKey)

        ' Raised only when the key belongs to a different pipe. There is no local handler, so the
        ' error reaches the caller before anything changes.
        If Not iIdx = -1 And myKey <> myPipe.Key Then
            Err.Raise(vbObjectError + 804, "Flarenet.Pipe", "Name Already Exists", "", 0)
        Else

            'get current index
            myKey = myPipe.Key
            iIdx = Pipes.IndexOnKey(myKey)

            'set new name
            newName = myName
            ' Built from myName as passed, so the stored name keeps its case even though the check
            ' used the upper-cased form.
            myPipe.itemName = AddKey(newName)

            'remove node
            Pipes.Remove(myKey)

            'delete the node's results
            myPipe.DeleteFromScenarios()

            'add back to the collection
            If iIdx = Pipes.Count + 1 Then
                ' The same position rule as in SetInputData: this branch handles a pipe that was
                ' last before removal.
                Pipes.Add(myPipe, -32767, -32767)
            Else
                Pipes.Add(myPipe, iIdx, -32767)
            End If

            'reset calculation arrays
            myPipe.AddToScenarios(False)

        End If
    End Sub


End Class
