' Holds the program-wide state and helpers for a pipe-network solver. This covers global settings,
' the live collections of components, scenarios, pipes and nodes, unit-conversion factors,
' calculation-method codes, and the sentinels -32767 (unknown) and -32768 (untouched) that mark
' missing numbers throughout. Each object keeps an array of tObjConn slots, and ConSet, ConKill,
' ConClear, ConFirstFree and ConFull manage those slots, with Idx = unknown meaning a free slot. A
' two-port node picks its entering slot with BalanceInlet or BalanceLoopInlet, and PassStream then
' copies that stream onto the other slot's pipe end and flashes it there. Status output goes
' through the Status callback, which must be assigned before the forwarding routines run.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports Initialisation

Module modGlobal
    ''' <summary>
    ''' One connection slot of an object. Con is the object attached there and Idx is the slot
    ''' number on Con that points back, as ConSet writes both. Idx = unknown marks the slot free.
    ''' ConFirstFree, ConFull and ConUsed test Idx alone, so a slot with Idx set counts as used even
    ''' if Con is Nothing.
    ''' </summary>
    Public Structure tObjConn
        Dim Con As IUnitOp
        Dim Idx As Integer
        Dim TempName As String
    End Structure

    Public MonitorComponents As Integer
    Public MonitorNodes As Integer
    Public MonitorPipes As Integer
    Public MonitorScenarios As Integer
    Public DebugLevel As Integer
    Public MustResolve As Boolean
    Public AlwaysRefresh As Short
    Public RotatePipeText As Short
    Public BadMillerK As Double
    Public MillerMode As Short
    Public IsVisible As Boolean
    Public Const gREGKEYSYSINFOLOC As String = "SOFTWARE\Microsoft\Shared Tools Location"
    Public Const gREGVALSYSINFOLOC As String = "MSINFO"
    Public Const gREGKEYSYSINFO As String = "SOFTWARE\Microsoft\Shared Tools\MSINFO"
    Public Const gREGVALSYSINFO As String = "PATH"

    ''' <summary>
    ''' Valid sends AuthourizedQuery to the licence checker and accepts only a reply that equals
    ''' QuerySuccessful as a plain string comparison, with no trimming or case folding.
    ''' </summary>
    Public Const AuthourizedQuery As String = "0x3A2B9492D87D11DFBA7331B7DFD72085"
    Public Const QuerySuccessful As String = "0x51146260D87D11DFB7533EB7DFD72085"

    Public Const InletLineTypeUID As String = "28C6E0AF-33E0-47EC-915B-E658D8F30F49"

    Public TableData() As tTableEntry
    Public NoRefresh As Boolean

    Public LocalOnly As Boolean
    Public EditIndex As Integer
    Public StartDir As String
    Public regRegistryKey As String

    Public Filer As New clsFiler

    Public ILicenseCheck As IInitApplication
    Public gblCannotIgnore As Boolean
    Public EditPipeMode As Boolean
    Public DebugPsvSizing As Boolean
    Public DebugVersion As Boolean
    Public DebugAction As String
    Public tracesequence As Boolean
    Public Const LoopPresTol As Double = 0.0001
    Public Const LoopFlowTol As Double = 0.1
    Public Const MAX_PRESSURE As Double = 1000

    Public gblPopupDue As Boolean
    Public gblPopupIdx As Short
    Public gblPopupFrm As Form

    Public HypImport As Integer
    Public gblFluidComps() As Double
    Public gblHeavyComps() As Double
    Public gblLightComps() As Double
    Public gblMixedComps() As Double
    Public gblVapourComps() As Double

    Public gblClassInitialiseNoData As Boolean

    Public CopyToCopyGrid() As Short
    Public CopyToCopyFrom As Integer

    Public gblDirty As Boolean
    Public gblEditStatus As Integer
    Public gblMultiEdit As Boolean
    Public gblAddObjectType As Integer
    Public gblDbError As Boolean
    Public gblDoPrint As Boolean

    Public gblPageAction As Short
    Public gblResetTable As Boolean
    Public gblDoCopyClipBoard As Boolean
    Public gblSelection As Integer

    ''' <summary>
    ''' Callback for status, message and trace output and for the current scenario name. The four
    ''' routines below call it without a Nothing check, so it must be assigned before any of them
    ''' runs.
    ''' </summary>
    Public Status As ICallBack

    Public LogFile As clsLogFile
    Public Preferences As clsPreferences
    Public Solver As clsSolver
    Public Components As clsComponents
    Public Scenarios As clsScenarios
    Public Pipes As clsPipes
    Public Nodes As clsNodes

    ''' <summary>
    ''' Only sets and checks the working directory; Status, Solver, Preferences and the collections
    ''' are not created here.
    ''' </summary>
    Public Sub Main()
        SetStartDir()
    End Sub

    Public Sub StatusUpdate(ByRef Panel As Short, ByRef Msg As String)

        Status.StatusUpdate(Panel, Msg)

    End Sub
    Public Sub MessageUpdate(ByRef MsgType As Short, ByRef MsgCategory As String, ByRef Msg As String)

        Status.MessageUpdate(MsgType, MsgCategory, Msg)
    End Sub

    Public Sub TraceUpdate(ByRef Msg As String)

        Status.TraceUpdate(Msg)

    End Sub
    Public Function GetFrameworkCurrentScenarioName() As String

        Return Status.GetFrameworkCurrentScenarioName()

    End Function

    ''' <summary>
    ''' True only when the licence checker's reply equals QuerySuccessful exactly. Any other reply
    ''' gives False, and so do a missing checker and a checker that raises an error.
    ''' </summary>
    Public Function Valid() As Boolean
        Dim querystring As String

        On Error Resume Next
        ' Set before the call: on any error, execution resumes at the comparison with querystring
        ' still unset, which cannot match, so the result stays False.
        Valid = False

        querystring = ILicenseCheck.Validate(AuthourizedQuery)
        If (querystring = (QuerySuccessful)) Then
            Valid = True
        End If

    End Function

End Module

Module modIface


    ''' <summary>
    ''' PI to ten figures; ASin uses System.Math.PI rather than this constant.
    ''' </summary>
    Public Const PI As Double = 3.141592654 'GEM-101
    ''' <summary>
    ''' Sentinels: unknown (-32767) marks a value not yet known and also marks a free tObjConn slot.
    ''' untouch and undefined (-32768) mark a field left unchanged in a multi-edit, which
    ''' ExtendedFormat shows as "*" and ExtendedExtract returns for "*". The literal -32767.0 in
    ''' PassStream and WriteDrumOutlet is this same unknown.
    ''' </summary>
    Public Const unknown As Short = -32767
    Public Const untouch As Short = -32768
    Public Const undefined As Short = -32768
    Public Const NOT_DEFINED_VALUE As Short = unknown
    Public Const NullD As Double = unknown
    Public Const NullI As Integer = unknown
    Public Const cNOVALUE As Short = unknown
    Public Const ErrorVal As Short = unknown
    Public Const VBNULLVALUE As Short = unknown

    '   CONSTANTS
    Public Const SPLZero As Short = -255 'Simply an index
    ''' <summary>
    ''' Standard atmosphere in bar, the same base that untPressure1 (psi per bar) converts from.
    ''' </summary>
    Public Const Patm As Double = 1.01325
    Public Const TempZero As Double = -273.16

    ''' <summary>
    ''' Gas constant in bar·m³/(kmol·K); Gc is gravitational acceleration in m/s².
    ''' </summary>
    Public Const Rgas As Double = 0.08314
    Public Const Gc As Double = 9.81

    'SmallFlow signals that the simulation has some small flow (so SmallFlow is definitely< the minimum actual flow.
    'However, when assigning pipe flow, it is safest to stay greater than the solver minimum flow.
    Public Const SmallFlow As Double = 0.00001 'G210
    ''' <summary>
    ''' TinyFlow is three orders of magnitude below SmallFlow, while ZeroFlow and ZeroLength share
    ''' SmallFlow's value of 1e-5.
    ''' </summary>
    Public Const TinyFlow As Double = 1.0E-08
    Public Const ZeroFlow As Double = 0.00001
    Public Const ZeroLength As Double = 0.00001

    ' Enumerate object forms with views 
    Public Enum ObjectTypeConstants
        objAnnotation = -3
        objPin = -2
        objlabel = -1
        ObjPipe = 0
        objTip = 1
        objConnector = 2
        objTee = 3
        objReliefValve = 4
        objControlValve = 5
        objVsep = 6
        objHsep = 7
        objOrificePlate = 8
        objFlowBleed = 9
        objInletPipe = 10
    End Enum
    ''' <summary>
    ''' Second index of SegRes.Phase(end, phase). PassStream and WriteDrumOutlet pass phases 0 to 4
    ''' in this order to the flash and transport routines.
    ''' </summary>
    Public Enum PhaseConstants
        phsFluid = 0
        phsVapour = 1
        phsLight = 2
        phsHeavy = 3
        phsMixed = 4
    End Enum

    Public Const frmGrid As Short = 30 'Caption and grid dimensions

    ''' <summary>
    ''' The values are not in year order (1993 is 2, 2000 is 1), so compare them by name, not by
    ''' size.
    ''' </summary>
    Public Enum Api520Year
        api1976 = 0
        api2000 = 1
        api1993 = 2
    End Enum

    ''' <summary>
    ''' FlowFromTailPipe looks only at pipes whose TailPipe equals kpipeDownstream; any other value
    ''' makes it return False.
    ''' </summary>
    Public Const kpipeEquivLength As Short = 0
    Public Const kpipeDownstream As Short = 1

    ' Node In and Out Connections

    ' Items to match sequencing (Obsolete)
    Public Const nodInlet As Short = 0
    ''' <summary>
    ''' Aliases share slot numbers: inlet, inlet1 and run are slot 0; outlet and outlet1 are 1;
    ''' inlet2 and branch are 2; outlet2 is 3.
    ''' </summary>
    Public Const nodInlet1 As Short = 0
    Public Const nodRun As Short = 0
    Public Const nodOutlet As Short = 1
    Public Const nodOutlet1 As Short = 1
    Public Const nodInlet2 As Short = 2
    Public Const nodBranch As Short = 2
    Public Const nodOutlet2 As Short = 3

    ' Enlarger and contraction
    ' Convert to cmpEnlarger.Add and cmpContraction.Add
    Public Const nodEnlarger As Short = 0
    Public Const nodContraction As Short = 1

    ' crane junction connections
    Public Const nodCrane1 As Short = 0
    Public Const nodCrane2 As Short = 1
    Public Const nodCrane3 As Short = 2
    Public Const nodCrane4 As Short = 3

    ' Edit Command

    Public Const edtCancel As Short = 0
    ''' <summary>
    ''' Apart from edtCancel (0), each code is a distinct power of two, so several can be combined
    ''' with Or and tested with And.
    ''' </summary>
    Public Const edtOK As Short = 1
    Public Const edtChange As Short = 2
    Public Const edtNext As Short = 4
    Public Const edtCopyTo As Short = 8
    Public Const edtSource As Short = 16
    Public Const edtSameName As Short = 32

    'G-159 dialog flags
    Public Const cmpMolWt As Short = 0
    ''' <summary>
    ''' Bits 1 and 2 select mole or mass fraction; cmpMolWt is 0, meaning neither bit is set.
    ''' </summary>
    Public Const cmpMoleFrac As Short = &H1S
    Public Const cmpMassFrac As Short = &H2S


    Public Const tee90 As Short = 0
    Public Const tee60 As Short = 1
    Public Const tee45 As Short = 2
    Public Const tee30 As Short = 3

    Public Const matCarbonSteel As Short = 0
    Public Const matStainlessSteel As Short = 1


    'G-28
    Public Const untArea1 As Double = 0.00155
    Public Const untArea2 As Double = 0.0#
    Public Const untConductivity1 As Double = 0.5778
    Public Const untConductivity2 As Double = 0.0#
    Public Const untDensity1 As Double = 0.0624
    Public Const untDensity2 As Double = 0.0#
    Public Const untDuty1 As Double = 0.94777
    Public Const untDuty2 As Double = 0.0#
    Public Const untEnthalpy1 As Double = 0.4299
    Public Const untEnthalpy2 As Double = 0.0#
    Public Const untEntropy1 As Double = 0.2388
    Public Const untEntropy2 As Double = 0.0#
    Public Const untHeatCap1 As Double = 0.2388
    Public Const untHeatCap2 As Double = 0.0#
    Public Const untHa1 As Double = 0.4299
    Public Const untHa2 As Double = 0.0#
    Public Const untHb1 As Double = 0.2388
    Public Const untHb2 As Double = 0.0#
    Public Const untHc1 As Double = 0.1327
    Public Const untHc2 As Double = 0.0#
    Public Const untHd1 As Double = 0.07372
    Public Const untHd2 As Double = 0.0#
    Public Const untHe1 As Double = 0.04095
    Public Const untHe2 As Double = 0.0#
    Public Const untHf1 As Double = 0.02275
    Public Const untHf2 As Double = 0.0#
    Public Const untHtc1 As Double = 0.17611
    Public Const untHtc2 As Double = 0.0#
    Public Const untLength1 As Double = 3.2808
    Public Const untLength2 As Double = 0.0#
    Public Const untLengthSmall1 As Double = 0.03937
    Public Const untLengthSmall2 As Double = 0.0#

    Public Const untMassFlow1 As Double = 2.2046
    Public Const untMassFlow2 As Double = 0.0#
    Public Const untPresDrop1 As Double = 14.5037626
    Public Const untPresDrop2 As Double = 0.0#

    Public Const untPressure1 As Double = 14.5037626
    Public Const untPressure2 As Double = 0.0#

    Public Const untRv21 As Double = 0.67196
    Public Const untRv22 As Double = 0.0#

    Public Const untTemperature1 As Double = 1.8
    Public Const untTemperature2 As Double = 0.0#

    ''' <summary>
    ''' This is the only pair with an offset. A stored 100 is shown as 100 × 1.8 + 32 = 212, and
    ''' ExtendedExtract turns "212" back into (212 − 32) / 1.8 = 100.
    ''' </summary>
    Public Const untTemperature3 As Double = 1.8
    Public Const untTemperature4 As Double = 32.0#

    Public Const untVelocity1 As Double = 3.2808
    Public Const untVelocity2 As Double = 0.0#

    Public Const untVolume1 As Double = 16.0186
    Public Const untVolume2 As Double = 0.0#

    'G15 These determine the editing and calculation implications
    Public Const modRate As Short = 0
    Public Const modDesign As Short = 1
    Public Const modDebottleneck As Short = 2

    'GEM-100 is equivalent to Nothing, but applied to enumerated variables only
    Public Const metDefault As Short = -1
    'G Enumerate methods
    Public Const vleCompressibleGas As Short = 0
    Public Const vlePengRobinson As Short = 1
    Public Const vleSoaveRedlichKwong As Short = 2
    Public Const vleVapourPressure As Short = 3

    Public Const enthIdealGas As Short = 0
    Public Const enthPengRobinson As Short = 1
    Public Const enthSoaveRedlichKwong As Short = 2
    Public Const enthLeeKesler As Short = 3

    Public Const dpIsothermalGas As Short = 0
    Public Const dpAdiabaticGas As Short = 1
    Public Const dpBeggsAndBrill As Short = 2
    Public Const dpDukler As Short = 3
    Public Const dpOrkisewski As Short = 4
    Public Const dpLockhart As Short = 5
    Public Const dpBeggsNoAcc As Short = 6
    Public Const dpBeggsHomogeneous As Short = 7
    Public Const dpDuklerHomogeneous As Short = 8

    Public Const ffRound As Short = 0
    Public Const ffChen As Short = 1

    'G4.10
    Public Const chkSimple As Short = 0
    Public Const chkHem As Short = 1

    ''' <summary>
    ''' In lstVle, lstEnthalpy, lstAll and lstFrictionFactor, entry 0 is "Model Default" and entry
    ''' k+1 names method code k. For example, dpDuklerHomogeneous (8) is lstAll(9), and metDefault
    ''' (-1) maps to entry 0. lstCompType and lstCalcMode are indexed directly. Initialise must run
    ''' before these are read.
    ''' </summary>
    Public lstVle(4) As String
    Public lstEnthalpy(4) As String
    Public lstAll(9) As String
    Public lstFrictionFactor(2) As String
    Public lstCompType(11) As String
    Public lstCalcMode(2) As String


    ''' <summary>
    ''' Application.DoEvents lets pending window messages run during a long calculation, so event
    ''' handlers can re-enter code while the caller is mid-step.
    ''' </summary>
    Public Sub Cooperate()

        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Formats value to SigFigs significant figures through FormatSigFigs, which writes into
    ''' Result. A zero return from FormatSigFigs is taken as failure and gives "Bad Format". With
    ''' ForceZero, any magnitude below 1e-6 is formatted as exactly 0 so round-off does not appear
    ''' as tiny numbers.
    ''' </summary>
    Public Function SigFig(ByVal value As Double, ByVal SigFigs As Integer, ByRef ForceZero As Boolean) As String
        Dim Ret As Integer
        Dim Result As String

        ' If FormatSigFigs raises an error, Ret keeps its initial 0, so the caller gets "Bad
        ' Format" rather than an exception.
        On Error Resume Next
        If ForceZero Then
            If System.Math.Abs(value) < 0.000001 Then
                value = 0.0#
            End If
        End If

        Ret = FormatSigFigs(Result, value, SigFigs)
        If Ret = 0 Then
            SigFig = "Bad Format"
        Else
            SigFig = Result
        End If

    End Function

    ''' <summary>
    ''' Turns a stored value into display text. The sentinel tests come first so a sentinel is never
    ''' scaled: a value within 1e-6 of unknown gives empty text, and an exact untouch gives "*".
    ''' Otherwise the value is converted with Multiply and Offset.
    ''' </summary>
    Public Function ExtendedFormat(ByRef value As Double, ByRef Multiply As Double, ByRef Offset As Double, ByRef fmt As String, Optional ByRef ForceZero As Boolean = True) As String

        On Error Resume Next
        If System.Math.Abs(value - unknown) < 0.000001 Then
            ExtendedFormat = vbNullString
        ElseIf value = untouch Then
            ExtendedFormat = "*"
        ElseIf Preferences.UseSigFigs = 0 Then
            ExtendedFormat = String.Format("{0:" & fmt & "}", value * Multiply + Offset)
        ElseIf fmt = "0" Then
            ExtendedFormat = String.Format("{0:" & fmt & "}", value * Multiply + Offset)
        Else
            ExtendedFormat = SigFig(value * Multiply + Offset, Preferences.SigFigs, ForceZero)
        End If

    End Function

    ''' <summary>
    ''' Reverse of ExtendedFormat. Blank text gives unknown, and "*" gives untouch only while
    ''' gblMultiEdit is set (otherwise CDbl is tried on it). Any other text is converted back with
    ''' (number − Offset) / Multiply. Text that CDbl cannot read raises an error that Resume Next
    ''' skips, so the result stays 0.
    ''' </summary>
    Public Function ExtendedExtract(ByRef Str_Renamed As String, ByRef Multiply As Double, ByRef Offset As Double) As Double

        On Error Resume Next
        If Len(Trim(Str_Renamed)) = 0 Then
            ExtendedExtract = unknown
        ElseIf Trim(Str_Renamed) = "*" And gblMultiEdit Then
            ExtendedExtract = untouch
        Else
            ExtendedExtract = (CDbl(Str_Renamed) - Offset) / Multiply
        End If

    End Function

    ''' <summary>
    ''' Frees only this object's slot whose partner has the name ObjectName, compared
    ''' case-insensitively, and stops at the first match. Unlike ConKill, it leaves the partner's
    ''' own slot pointing here.
    ''' </summary>
    Public Sub ConClear(ByRef ObjectName As String, ByRef ConCount As Integer, ByRef Connections() As tObjConn)
        Dim ConNo As Short
        Dim TestStr As String
        Dim Winner As Boolean

        For ConNo = 0 To ConCount - 1
            With Connections(ConNo)
                If .Idx <> unknown Then
                    TestStr = .Con.itemName
                    Winner = (StrComp(TestStr, ObjectName, vbTextCompare) = 0)
                    If Winner Then
                        .Idx = unknown
                        .Con = Nothing
                        Exit For
                    End If
                End If
            End With
        Next ConNo

    End Sub
    ''' <summary>
    ''' Links slot Index of Owner to slot ItemIndex of Item, on both sides: each slot holds the
    ''' other object and the other's slot number.
    ''' </summary>
    Public Sub ConSet(ByVal Index As Integer, ByRef Item As IUnitOp, ByVal ItemIndex As Integer, ByRef Owner As IUnitOp, ByRef Connections() As tObjConn)
        Connections(Index).Con = Item
        Connections(Index).Idx = ItemIndex
        ' Connections is Owner's slot array. The partner side is written through Item's
        ' ConSetObject and its default indexed property, which ConKill later resets to Nothing and
        ' unknown.
        Item.ConSetObject(ItemIndex, Owner)
        Item(ItemIndex) = Index
    End Sub
    ''' <summary>
    ''' Breaks the first link to the object named Name on both sides: the partner's slot is freed
    ''' too. A partner that cannot be reached does not stop the own slot being freed.
    ''' </summary>
    Public Sub ConKill(ByRef Name As String, ByRef ConCount As Integer, ByRef Connections() As tObjConn)
        Dim ConNo As Short

        On Error Resume Next
        For ConNo = 0 To ConCount - 1
            With Connections(ConNo)
                If .Idx <> unknown And Not .Con Is Nothing Then
                    If StrComp(.Con.itemName, Name, vbTextCompare) = 0 Then
                        ' The partner is cleared before the own fields because .Con and .Idx are
                        ' the only route to the partner's slot; clearing them first would leave
                        ' the partner linked.
                        .Con.ConSetObject(.Idx, Nothing)
                        .Con(.Idx) = unknown
                        .Idx = unknown
                        .Con = Nothing
                        Exit For
                    End If
                End If
            End With
        Next ConNo

    End Sub
    ''' <summary>
    ''' Inlet slot of a two-port node for its sequential balance, or -1 while none is known. With
    ''' LoopSys it is the end whose flow runs into the node (end 1 of a pipe with flow >= 0, end 0
    ''' with flow <= 0) and whose composition is set; otherwise it is the end opposite BalEnd.
    ''' </summary>
    Public Function BalanceInlet(ByRef Connections() As tObjConn, ByVal BalEnd As Integer, ByVal LoopSys As Boolean) As Integer
        Dim i As Integer
        Dim sr As clsSegRes

        On Error Resume Next
        BalanceInlet = -1
        If Not LoopSys Then
            ' BalEnd 0 gives inlet 1 and BalEnd 1 gives inlet 0; any other BalEnd leaves -1.
            If BalEnd = 0 Or BalEnd = 1 Then BalanceInlet = 1 - BalEnd
            Exit Function
        End If
        ' Slot 0 is tested first, so when both pipes qualify (for example both with zero flow,
        ' which passes either end test), slot 0 is returned.
        For i = 0 To 1
            With Connections(i)
                If .Con IsNot Nothing Then
                    sr = .Con.SegRes
                    ' The unknown check is needed only on the end-0 branch, because unknown
                    ' (-32767) is negative and would otherwise look like reverse flow. On the
                    ' end-1 branch it already fails the >= 0 test.
                    If (.Idx = 1 And sr.MolarFlow >= 0) Or (.Idx = 0 And sr.MolarFlow <= 0 And sr.MolarFlow <> unknown) Then
                        ' After the first heat-balance iteration (HeatBalIter above 1), the
                        ' composition requirement is waived, so a pipe end without a composition
                        ' can still be chosen.
                        If sr.Phase(.Idx, 0).Composition(1) <> unknown Or Solver.HeatBalIter > 1 Then
                            BalanceInlet = i
                            Exit Function
                        End If
                    End If
                End If
            End With
        Next i
    End Function
    ''' <summary>
    ''' Inlet slot of a two-port node for the loop-mode balance, or -1 until the node is ready:
    ''' its inlet pipe (flow into the node) has balanced and its outlet pipe (trial flow out of it)
    ''' has not.
    ''' </summary>
    Public Function BalanceLoopInlet(ByRef Connections() As tObjConn) As Integer
        Dim i, nIn, nOut As Integer
        Dim Pipe As clsPipe

        On Error Resume Next
        BalanceLoopInlet = -1
        For i = 0 To 1
            With Connections(i)
                If .Con IsNot Nothing Then
                    Pipe = .Con
                    If Pipe.CanCalc Then
                        ' An inlet is a balanced pipe (BalanceLoopDone -1) with flow into the
                        ' node. Zero flow counts only when the pipe is joined at its end 1,
                        ' because the end-0 test is strictly negative.
                        If Pipe.BalanceLoopDone = -1 AndAlso ((.Idx = 1 And Pipe.SegRes.MolarFlow >= 0) Or (.Idx = 0 And Pipe.SegRes.MolarFlow < 0 And Pipe.SegRes.MolarFlow <> unknown)) Then
                            nIn = nIn + 1
                            BalanceLoopInlet = i
                        ElseIf Pipe.BalanceLoopDone = 0 AndAlso ((.Idx = 0 And Pipe.SegRes.TestFlow(0) >= 0) Or (.Idx = 1 And Pipe.SegRes.TestFlow(0) < 0 And Pipe.SegRes.TestFlow(0) <> unknown)) Then
                            nOut = nOut + 1
                        End If
                    End If
                End If
            End With
        Next i
        ' Exactly one inlet and one outlet are required. Two inlets, two outlets, or a pipe that
        ' cannot calculate all give -1, even though BalanceLoopInlet may have been set in the
        ' loop.
        If nIn <> 1 Or nOut <> 1 Then BalanceLoopInlet = -1
    End Function
    ''' <summary>
    ''' Writes the stream entering a two-port node at slot InSlot onto the pipe end at the other
    ''' slot: composition, molar, mass and rated flow times Ratio with the sign rule of the nodes'
    ''' SetEquationCoefficients, and the stagnation enthalpy less the outlet kinetic energy,
    ''' PH-flashed at the outlet pressure. Returns False, writing nothing, while the inlet flow or
    ''' composition is unknown.
    ''' </summary>
    Public Function PassStream(ByRef Connections() As tObjConn, ByVal InSlot As Integer, ByVal Ratio As Double, ByVal ViewName As String) As Boolean
        ' Every error jumps to L0 and resumes at the next statement, so a failing step is skipped
        ' and the function still reaches PassStream = True.
        On Error GoTo L0
        Dim PipeIn, PipeOut As clsPipe
        Dim SrIn, SrOut As clsSegRes
        Dim eIn, eOut As Integer
        Dim Direction, MolWt, KinIn, KinOut, Vel, Temp, TGuess As Double

        PassStream = False
        PipeIn = Connections(InSlot).Con
        PipeOut = Connections(1 - InSlot).Con
        If PipeIn Is Nothing OrElse PipeOut Is Nothing Then Exit Function
        eIn = Connections(InSlot).Idx
        eOut = Connections(1 - InSlot).Idx
        SrIn = PipeIn.SegRes
        SrOut = PipeOut.SegRes
        If SrIn.MolarFlow = -32767.0# OrElse SrIn.Phase(eIn, 0).Composition(1) = -32767.0# Then Exit Function

        Direction = 1.0#
        ' When both pipes join the node at the same end number, they point opposite ways relative
        ' to it, so the signed flow flips. For example, inlet end 1 carrying +5 with the outlet
        ' also at its end 1 gives −5 with Ratio 1; this is the rule FlowDirection gives.
        If eIn = eOut Then Direction = -1.0#

        With SrOut
            .Phase(eOut, 0).Composition.Copy(SrIn.Phase(eIn, 0).Composition)
            ' The molecular weight comes from the copied composition and is used both for the mass
            ' flow and for the kinetic-energy terms below.
            MolWt = .Phase(eOut, 0).Composition.MolWt
            .MolWt = MolWt
            .MolarFlow = Direction * Ratio * SrIn.MolarFlow
            .MassFlow = .MolarFlow * MolWt
            ' An unknown rated flow is passed on as unknown, because scaling -32767 would produce
            ' a number no longer recognised as the sentinel.
            If SrIn.RatedFlow = -32767.0# Then
                .RatedFlow = -32767.0#
            Else
                .RatedFlow = Direction * Ratio * SrIn.RatedFlow
            End If
        End With

        ' Kinetic energy per kmol is 0.5·v²·MolWt/1000; an unset velocity counts as rest.
        KinIn = 0.0#
        KinOut = 0.0#
        ' Kinetic terms are added only when UseKineticEnergy is 1; otherwise both stay 0 and
        ' enthalpy passes through unchanged. For example, a velocity of 10 with MolWt 20 gives 0.5
        ' × 100 × 20 / 1000 = 1.
        If Solver.UseKineticEnergy = 1 Then
            Vel = SrIn.Velocity(eIn)
            If Vel = -32767.0# Then Vel = 0.0#
            KinIn = 0.5 * Vel ^ 2 * MolWt / 1000
            Vel = SrOut.Velocity(eOut)
            If Vel = -32767.0# Then Vel = 0.0#
            KinOut = 0.5 * Vel ^ 2 * MolWt / 1000
        End If

        ' The inlet temperature is the starting guess for the flash at the outlet.
        TGuess = SrIn.Temp(eIn)
        With SrOut
            ' Outlet static enthalpy is inlet static enthalpy plus inlet kinetic energy less
            ' outlet kinetic energy, so the total per kmol is carried across unchanged.
            .Phase(eOut, PhaseConstants.phsFluid).Enthalpy = SrIn.Phase(eIn, PhaseConstants.phsFluid).Enthalpy + KinIn - KinOut
            .EnthalpyEnergy(eOut) = .Phase(eOut, PhaseConstants.phsFluid).Enthalpy * .MolarFlow
            ' Energy is the enthalpy flow plus the kinetic flow, both per unit of signed molar
            ' flow, so a reversed outlet carries negative energy.
            .Energy(eOut) = .EnthalpyEnergy(eOut) + KinOut * .MolarFlow
            ' The flash uses the outlet pipe's own VLE method, or the Solver default when the pipe
            ' holds metDefault. It returns the temperature in Temp and fills the five phase
            ' records at the outlet pressure.
            PHFlash(ViewName, modIface.VleMethod(PipeOut), Solver.Enthalpy, .PresProp(eOut), Temp, .Phase(eOut, 0), .Phase(eOut, 1), .Phase(eOut, 2), .Phase(eOut, 3), .Phase(eOut, 4), TGuess)
            .VapourFraction(eOut) = .Phase(eOut, 1).Fraction
            .Temp(eOut) = Temp
            ' Transport properties need the new temperature, so they are computed only after Temp
            ' is stored.
            TransportProperties(.PresProp(eOut), .Temp(eOut), .Phase(eOut, 0), .Phase(eOut, 1), .Phase(eOut, 2), .Phase(eOut, 3), .Phase(eOut, 4))
        End With

        PassStream = True
        Exit Function
L0:
        Resume Next
    End Function
    ''' <summary>
    ''' Writes a knock-out drum's outlet state onto end e of Pipe: the stagnation enthalpy HStag less
    ''' the outlet kinetic energy, PH-flashed at the end's pressure, or with no vapour a PT flash at
    ''' TempBody; then the energies, vapour fraction, temperature and transport properties.
    ''' </summary>
    Public Sub WriteDrumOutlet(ByRef Pipe As clsPipe, ByVal e As Integer, ByVal MolWt As Double, ByVal HStag As Double, ByVal NoVapour As Boolean, ByVal TempBody As Double, ByVal ViewName As String)
        Dim KinOut, Vel, Temp As Double

        On Error Resume Next
        With Pipe.SegRes
            ' KinOut starts at 0 and stays 0 unless kinetic energy is enabled, so HStag is then
            ' used as the static enthalpy.
            If Solver.UseKineticEnergy = 1 Then
                Vel = .Velocity(e)
                If Vel = -32767.0# Then Vel = 0.0#
                KinOut = 0.5 * Vel ^ 2 * MolWt / 1000
            End If

            ' With no vapour, the temperature is fixed at TempBody and the PT flash sets the phase
            ' enthalpies, so HStag is not used on this branch.
            If NoVapour Then
                Temp = TempBody
                PTFlash(ViewName, modIface.VleMethod(Pipe), Solver.Enthalpy, .PresProp(e), Temp, .Phase(e, 0), .Phase(e, 1), .Phase(e, 2), .Phase(e, 3), .Phase(e, 4))
            Else
                .Phase(e, PhaseConstants.phsFluid).Enthalpy = HStag - KinOut
                ' TempBody is only the starting guess here; the flash returns the actual outlet
                ' temperature in Temp.
                PHFlash(ViewName, modIface.VleMethod(Pipe), Solver.Enthalpy, .PresProp(e), Temp, .Phase(e, 0), .Phase(e, 1), .Phase(e, 2), .Phase(e, 3), .Phase(e, 4), TempBody)
            End If
            ' Reads .MolarFlow without setting it, so the caller must have written the end's molar
            ' flow before calling.
            .EnthalpyEnergy(e) = .Phase(e, PhaseConstants.phsFluid).Enthalpy * .MolarFlow
            .Energy(e) = .EnthalpyEnergy(e) + KinOut * .MolarFlow
            .VapourFraction(e) = .Phase(e, 1).Fraction
            .Temp(e) = Temp
            TransportProperties(.PresProp(e), .Temp(e), .Phase(e, 0), .Phase(e, 1), .Phase(e, 2), .Phase(e, 3), .Phase(e, 4))
        End With
    End Sub
    ''' <summary>
    ''' Returns the lowest slot whose Idx is unknown, or unknown (-32767) rather than -1 when every
    ''' slot is in use or ConCount is 0.
    ''' </summary>
    Public Function ConFirstFree(ByRef ConCount As Integer, ByRef Connections() As tObjConn) As Integer

        Dim No As Short
        Dim Found As Integer

        Found = unknown
        For No = 0 To ConCount - 1
            If Connections(No).Idx = unknown Then
                Found = No
                Exit For
            End If
        Next No
        ConFirstFree = Found
    End Function

    ''' <summary>
    ''' With ConCount 0 the loop never runs, so an object without slots counts as full.
    ''' </summary>
    Public Function ConFull(ByRef ConCount As Integer, ByRef Connections() As tObjConn) As Boolean
        Dim No As Short
        Dim Full As Boolean

        Full = True
        For No = 0 To ConCount - 1
            If Connections(No).Idx = unknown Then
                Full = False
                Exit For
            End If
        Next No
        ConFull = Full
    End Function
    ''' <summary>
    ''' Does no bounds check; Index must lie within the Connections array.
    ''' </summary>
    Public Function ConUsed(ByRef Index As Integer, ByRef Connections() As tObjConn) As Boolean

        If Connections(Index).Idx = unknown Then
            ConUsed = False
        Else
            ConUsed = True
        End If
    End Function

    Public Sub DestroyObject(ByRef obj As IUnitOp)
        '
        ' Disconnect from other objects and remove from popup list and screen
        '
        Dim No As Integer


    End Sub


    ''' <summary>
    ''' Fills the display lists whose index mapping to the method codes is described at their
    ''' declarations. Call it before any list is shown.
    ''' </summary>
    Public Sub Initialise()
        lstVle(0) = ("Model Default")
        lstVle(1) = ("Compressible Gas")
        lstVle(2) = ("Peng Robinson")
        lstVle(3) = ("SRK")
        lstVle(4) = ("Vapour Pressure")

        lstEnthalpy(0) = ("Model Default")
        lstEnthalpy(1) = ("Ideal Gas")
        lstEnthalpy(2) = ("Peng Robinson")
        lstEnthalpy(3) = ("Soave Redlich Kwong")
        lstEnthalpy(4) = ("Lee Kesler")

        lstAll(0) = ("Model Default")
        lstAll(1) = ("Isothermal Gas")
        lstAll(2) = ("Adiabatic Gas")
        lstAll(3) = ("Beggs and Brill")
        lstAll(4) = ("Dukler")
        lstAll(5) = ("Orkisewski")
        lstAll(6) = ("Lockhart Martinelli")
        lstAll(7) = ("Beggs and Brill (No Acc.)")
        lstAll(8) = ("Beggs and Brill (Homog.)")
        lstAll(9) = ("Dukler (AGA Head)")

        lstFrictionFactor(0) = ("Model Default")
        lstFrictionFactor(1) = ("Round")
        lstFrictionFactor(2) = ("Chen")

        lstCompType(0) = ("HC")
        lstCompType(1) = ("Misc")
        lstCompType(2) = ("Amine")
        lstCompType(3) = ("Alcohol")
        lstCompType(4) = ("Ketone")
        lstCompType(5) = ("Aldehyde")
        lstCompType(6) = ("Ester")
        lstCompType(7) = ("Carbacid")
        lstCompType(8) = ("Halogen")
        lstCompType(9) = ("Nitrile")
        lstCompType(10) = ("Phenol")
        lstCompType(11) = ("Ether")

        lstCalcMode(0) = "Rating"
        lstCalcMode(1) = "Design"
        lstCalcMode(2) = "Debottleneck"

        lstEnthalpy(0) = ("Model Default")
        lstEnthalpy(1) = ("Ideal Gas")
        lstEnthalpy(2) = ("Peng Robinson")
        lstEnthalpy(3) = ("Soave Redlich Kwong")
        lstEnthalpy(4) = ("Lee Kesler")
    End Sub

    ''' <summary>
    ''' Removes one leading "#" and then trims spaces, reversing AddKey: AddKey(" V1 ") gives "#V1",
    ''' and TrimKey("#V1") gives "V1".
    ''' </summary>
    Public Function TrimKey(ByRef FullName As String) As String
        Dim TrimmedName As String
        '
        ' if no key then must be a node name
        '
        On Error Resume Next
        ' The "#" test runs before trimming, so TrimKey(" #V1") returns "#V1" with the key mark
        ' kept.
        If Left(FullName, 1) = "#" Then
            TrimmedName = Right(FullName, Len(FullName) - 1)
        Else
            TrimmedName = FullName
        End If
        '
        ' Remove leading and trailing spaces
        '
        TrimmedName = Trim(TrimmedName)
        TrimKey = TrimmedName

    End Function
    Public Function AddKey(ByRef ViewName As String) As String


        AddKey = "#" & Trim(ViewName)

    End Function

    ''' <summary>
    ''' Sets the one unknown TestFlow at a node from the known ones. The calculable pipes are split
    ''' into known and unknown TestFlow lists, which are 1-based collections. It requires at least
    ''' one unknown and, except in the three-slot case with two knowns, at least one known;
    ''' otherwise the item access raises an error, as there is no handler. BalEnd receives the node
    ''' slot of the first unknown pipe. The function returns True whenever it completes.
    ''' </summary>
    Public Function MultiTestBalance(ByRef obj As IUnitOp, ByRef BalEnd As Integer, Optional ByRef TearEnd As Integer = 0) As Boolean
        Dim IdxConnCount As New Collection
        Dim IdxOperator As New Collection
        Dim IdxOutSegFlow As New Collection
        Dim IdxOutConIndex As New Collection
        Dim IdxInSegFlow As New Collection
        Dim IdxInConIndex As New Collection
        Dim InitIdxInConIndex As New Collection
        Dim ConCount As Integer
        Dim ConNo As Integer
        Dim Pipe As clsPipe
        Dim Oper2 As Double
        Dim Oper3 As Double
        Dim Oper As Double
        '
        ' New version of BalanceFlow using collections
        ' 1. Create 5 collections:
        '       a) each column is  index to the connections
        '       b) 1 = +ve or -ve flow -1 = -ve
        '       c) 0 no flow and 1 pipe associated with  node
        '       d) -1  no flow and 2 pipe associated with  node
        ' 2 If idxcount =2 and idxInCount = 1 then no need to proceed
        ' 2.1 If idxcount =3 and idxInCount =2 have to test all 3 cases
        ' 2.2 If idxcount =3 and idxInCount =1 assign the  no flow end pipe based on the two flows that are defined
        ' 3  If  idxcount>3 no logical way of handling this

        ' 1. Create 5 collections:
        '       a) a collection of the unblocked pipes
        '       b) the direction of each pipe
        '       c) a collection of the indices for unknown flow
        '       d) a collection of the indices for known flow
        'Also collect the blocked pipes
        ConCount = obj.ConCount
        For ConNo = 0 To ConCount - 1
          If obj.ConObject(ConNo) IsNot Nothing Then
            Pipe = CType(obj.ConObject(ConNo), clsPipe)
            If Pipe.CanCalc Then
                IdxConnCount.Add(Pipe)
                IdxOperator.Add(obj.ConIndex(ConNo))

                ' The "Out" lists hold pipes whose TestFlow at the node end is already known, and
                ' the "In" lists hold those still unknown.
                If Pipe.SegRes.TestFlow(obj.ConIndex(ConNo)) <> unknown Then
                    IdxOutSegFlow.Add(Pipe)
                    IdxOutConIndex.Add(obj.ConIndex(ConNo))
                Else
                    IdxInSegFlow.Add(Pipe)
                    IdxInConIndex.Add(obj.ConIndex(ConNo))
                    InitIdxInConIndex.Add(ConNo)

                End If
            End If
          End If
        Next ConNo

        ' The case is chosen from the object's slot count, not from how many pipes could
        ' calculate.
        Select Case ConCount
          Case 3
            If IdxOutSegFlow.Count = 2 Then 'Found twice
                If IdxInConIndex(1) = IdxOutConIndex(2) Then
                    Oper3 = -1.0#
                Else
                    Oper3 = 1.0#
                End If

                If IdxInConIndex(1) = IdxOutConIndex(1) Then
                    Oper2 = -1.0#
                Else
                    Oper2 = 1.0#
                End If
                ' The unknown flow is the signed sum of the two known flows, with each sign set by
                ' the end-index rule of FlowDirection. Example: unknown pipe at end 0, known pipes
                ' at end 1 with 3 and at end 0 with 2, gives 1 × 3 + (−1) × 2 = 1.
                IdxInSegFlow(1).SegRes.TestFlow(IdxInConIndex(1)) = Oper2 * IdxOutSegFlow(1).SegRes.TestFlow(IdxOutConIndex(1)) +
                  Oper3 * IdxOutSegFlow(2).SegRes.TestFlow(IdxOutConIndex(2))
                BalEnd = InitIdxInConIndex(1)

            Else
                ' With three slots but only one known flow, the known flow is copied across with
                ' the end-index sign, the same as for two-slot nodes.
                If IdxInConIndex(1) = IdxOutConIndex(1) Then
                    Oper = -1.0#
                Else
                    Oper = 1.0#
                End If

                IdxInSegFlow(1).SegRes.TestFlow(IdxInConIndex(1)) = IdxOutSegFlow(1).SegRes.TestFlow(IdxOutConIndex(1)) * Oper
                BalEnd = InitIdxInConIndex(1)
            End If

          Case Else
            ' Two-slot nodes, and any other slot count, copy the first known flow with a sign flip
            ' when both pipes meet the node at the same end number.
            If IdxInConIndex(1) = IdxOutConIndex(1) Then
                Oper = -1.0#
            Else
                Oper = 1.0#
            End If
            IdxInSegFlow(1).SegRes.TestFlow(IdxInConIndex(1)) = IdxOutSegFlow(1).SegRes.TestFlow(IdxOutConIndex(1)) * Oper
            BalEnd = InitIdxInConIndex(1)
        End Select

        MultiTestBalance = True

    End Function

    ''' <summary>
    ''' Returns the pipe's own horizontal method, or the Solver default when it holds metDefault.
    ''' CType raises an error if obj is not a clsPipe. InclinedMethod and VerticalMethod follow the
    ''' same rule.
    ''' </summary>
    Public Function HorizontalMethod(ByRef obj As IUnitOp) As Integer
        Dim pipe As clsPipe

        '    PlaceHolder at present
        '    Locally we return the global default
        '
        pipe = CType(obj, clsPipe)
        If pipe.Horizontal = metDefault Then
            HorizontalMethod = Solver.Horizontal
        Else
            HorizontalMethod = pipe.Horizontal
        End If

    End Function


    Public Function InclinedMethod(ByRef obj As IUnitOp) As Integer
        Dim pipe As clsPipe

        '    PlaceHolder at present
        '    Locally we return the global default
        '
        pipe = CType(obj, clsPipe)
        If pipe.Inclined = metDefault Then
            InclinedMethod = Solver.Inclined
        Else
            InclinedMethod = pipe.Inclined
        End If
    End Function


    Public Function VerticalMethod(ByRef obj As IUnitOp) As Integer
        Dim pipe As clsPipe

        '    PlaceHolder at present
        '    Locally we return the global default
        '
        pipe = CType(obj, clsPipe)
        If pipe.Vertical = metDefault Then
            VerticalMethod = Solver.Vertical
        Else
            VerticalMethod = pipe.Vertical
        End If
    End Function

    ''' <summary>
    ''' Takes Object and reads VleMethod late-bound, so any object with a VleMethod member can be
    ''' passed, not only pipes.
    ''' </summary>
    Public Function VleMethod(ByRef obj As Object) As Integer
        If obj.VleMethod = metDefault Then
            VleMethod = Solver.vle
        Else
            VleMethod = obj.VleMethod
        End If
    End Function

    ''' <summary>
    ''' Here the "use default" marker is unknown rather than metDefault, because this is a numeric
    ''' property, not a method code.
    ''' </summary>
    Public Function DamperProperties(ByRef obj As clsPipe) As Double
        If obj.DamperProperties = unknown Then
            DamperProperties = Solver.DamperProperties
        Else
            DamperProperties = obj.DamperProperties
        End If
    End Function

    ''' <summary>
    ''' Two pipes meeting at the same end number point opposite ways, so the sign is −1; different
    ''' end numbers give +1.
    ''' </summary>
    Public Function FlowDirection(ByRef Idx1 As Integer, ByRef Idx2 As Integer) As Double

        If Idx1 = Idx2 Then
            FlowDirection = -1.0#
        Else
            FlowDirection = 1.0#
        End If

    End Function

    ''' <summary>
    ''' A tie returns Two, and so does a NaN in either argument, because every comparison with NaN
    ''' is False. MinOf2 behaves the same way.
    ''' </summary>
    Public Function MaxOf2(ByVal One As Double, ByVal Two As Double) As Double


        If One > Two Then
            MaxOf2 = One
        Else
            MaxOf2 = Two
        End If

    End Function
    Public Function MinOf2(ByVal One As Double, ByVal Two As Double) As Double


        If One < Two Then
            MinOf2 = One
        Else
            MinOf2 = Two
        End If

    End Function

    ''' <summary>
    ''' Magnitude of One with the sign of Two, where a zero Two counts as positive: Sign(3, −0.5) =
    ''' −3 and Sign(−3, 0) = 3.
    ''' </summary>
    Public Function Sign(ByVal One As Double, ByVal Two As Double) As Double
        Dim SignOfTwo As Double

        If Two < 0.0# Then
            SignOfTwo = -1.0#
        Else
            SignOfTwo = 1.0#
        End If
        Sign = SignOfTwo * System.Math.Abs(One)
    End Function


    ''' <summary>
    ''' Returns line No (counting from 1) of text split on vbCr alone; a vbLf after the vbCr stays
    ''' at the start of the next line. Example: "a" &amp; vbCr &amp; "bc" with No = 2 gives "bc".
    ''' </summary>
    Public Function TextLine(ByRef Txt As String, ByRef No As Integer) As String


        Dim lineNo As Integer
        Dim idxStart, idxEnd As Integer
        Dim CountReturns As Integer
        Dim idx As Integer

        ' The line count is the number of vbCr characters plus one, so text without a vbCr has one
        ' line.
        CountReturns = 1
        For idx = 1 To Len(Txt)
            If Mid(Txt, idx, 1) = vbCr Then
                CountReturns = CountReturns + 1
            End If
        Next
        ' A line number past the end gives empty text instead of an error.
        If No > CountReturns Then
            TextLine = vbNullString
            Exit Function
        End If

        Select Case No

            Case 1
                '
                ' No <cr> means that whole string is valid
                '
                idxEnd = InStr(1, Txt, vbCr) - 1
                If idxEnd = -1 Then
                    idxEnd = Len(Txt)
                End If
                TextLine = Mid(Txt, 1, idxEnd)
                Exit Function
            Case Else
                idxStart = 1
                For lineNo = 1 To No - 1
                    ' Steps past No − 1 carriage returns. For No of 0 or less the loop does not
                    ' run and the first line is returned.
                    idxStart = InStr(idxStart, Txt, vbCr)
                    idxStart = idxStart + 1
                Next lineNo
                idxEnd = InStr(idxStart, Txt, vbCr) - 1
                If idxEnd = -1 Then
                    idxEnd = Len(Txt)
                End If
                TextLine = Mid(Txt, idxStart, idxEnd - idxStart + 1)
                Exit Function
        End Select

    End Function

    ''' <summary>
    ''' Clamps to [lower, upper]: BoundMe(5, 0, 3) gives 3. NaN and both infinities are first
    ''' replaced by Upper, so they come back as Upper.
    ''' </summary>
    Public Function BoundMe(ByVal Val_Renamed As Double, ByVal lower As Double, ByVal Upper As Double) As Double
        '
        ' Bound back to nearest legitimate value
        '
        If Double.IsNaN(Val_Renamed) Or Double.IsInfinity(Val_Renamed) Then
            Val_Renamed = Upper 'G make this sensible
        End If
        If Val_Renamed < lower Then
            BoundMe = lower
        ElseIf Val_Renamed > Upper Then
            BoundMe = Upper
        Else
            BoundMe = Val_Renamed
        End If
    End Function

    ''' <summary>
    ''' Compares names case-insensitively after trimming both sides, so " pipe1" and "PIPE1 " match.
    ''' </summary>
    Public Function IsSame(ByRef x As String, ByRef Y As String) As Boolean

        Dim lhsName As String
        Dim rhsName As String

        IsSame = False
        lhsName = UCase(Trim(x))
        rhsName = UCase(Trim(Y))

        If (lhsName = rhsName) Then
            IsSame = True
        End If

    End Function

    ''' <summary>
    ''' A zero or negative argument gives 0 instead of an error; any other value uses the
    ''' natural-log ratio.
    ''' </summary>
    Public Function Log10(ByVal arg As Double) As Double


        If arg <= 0.0# Then
            Log10 = 0.0#
        Else
            Log10 = System.Math.Log(arg) / System.Math.Log(10.0#)
        End If

    End Function

    ''' <summary>
    ''' Arcsine through the arctangent identity. For example, x = 0.5 gives Atan(0.5 / √0.75) = π/6.
    ''' </summary>
    Public Function ASin(ByRef x As Double) As Double
        '
        ' vbscript has a arcsin function only by virtue
        ' of the fact that the page was implemented in
        ' that language. VB.NET may have the funtion again?
        '
        Dim answer As Double
        answer = System.Math.PI

        ' ±1 are handled separately because the identity's square root is zero there and would
        ' divide by zero.
        If x = 1.0# Then
            ASin = answer / 2.0#
        Else
            If x = -1 Then
                ASin = -answer / 2
            Else
                ASin = System.Math.Atan(x / System.Math.Sqrt(-x * x + 1.0#))
            End If
        End If

    End Function

    ''' <summary>
    ''' True only when the pipe is marked kpipeDownstream and its flow runs into UnitOp. That means
    ''' joined at end 1 with positive mass flow, or at end 0 with negative mass flow. Zero flow
    ''' gives False.
    ''' </summary>
    Public Function FlowFromTailPipe(ByRef UnitOp As IUnitOp, ByRef pipe As clsPipe) As Boolean

        'GEM-18
        ' Check flow of tail pipe
        '
        On Error Resume Next

        Dim con As Short
        Dim ConCount As Short

        ' Our default : does not come from tail pipe

        FlowFromTailPipe = False
        '
        '   We identify the tail pipe. We then check flow of the tail pipe.
        '   What we are looking for is Flow from the tail pipe having moved
        '   the pipe as far as possible from the disturbance. This is
        '   signified by the TailPipe variable.
        '
        If pipe.TailPipe = kpipeDownstream Then
            ConCount = UnitOp.ConCount - 1
            For con = 0 To ConCount
                If UnitOp.ConObject(con) Is pipe Then
                    ' UnitOp(con) gives the pipe's end number at this slot, which decides which
                    ' flow sign counts as entering UnitOp.
                    If UnitOp(con) = 1 And pipe.SegRes.MassFlow > 0.0# Then
                        FlowFromTailPipe = True
                        Exit For
                    End If
                    If UnitOp(con) = 0 And pipe.SegRes.MassFlow < 0.0# Then
                        FlowFromTailPipe = True
                        Exit For
                    End If
                End If
            Next
        End If
    End Function

    Public Sub SetStartDir()

        ' Makes the program folder the current drive and directory so that relative file paths
        ' resolve there.
        StartDir = My.Application.Info.DirectoryPath
        ChDrive(StartDir)
        ChDir(StartDir)

        Dim FileToCheck As String
        ' A drive root such as "C:" or a path already ending in "\" must not get a second
        ' separator, so the DLL path is built three ways.
        If Right(StartDir, 1) = ":" Then
            FileToCheck = StartDir & "\fncalc32.dll"
        ElseIf Right(StartDir, 1) = "\" Then
            FileToCheck = StartDir & "fncalc32.dll"
        Else
            FileToCheck = StartDir & "\fncalc32.dll"
        End If

        ' A missing DLL only shows a message; start-up continues.
        If Dir(FileToCheck, vbNormal) = "" Then
            MsgBox("fncalc32.dll not found", vbOKOnly, My.Application.Info.Title)
        End If


    End Sub
    ''' <summary>
    ''' Depth-first marking of HasPressure on every unit reachable from u through connections. It
    ''' stops at units already marked, which ends recursion around loops, and at units the Solver
    ''' reports as ignored. A start unit without HasPressure does nothing.
    ''' </summary>
    Public Sub PropagatePressureFlag(ByRef u As IUnitOp)

        On Error Resume Next

        Dim ConNoMax As Short
        Dim ConNo As Short
        Dim ConCount As Integer
        Dim BranchedUnit As IUnitOp

        If u.HasPressure = False Then
            Exit Sub
        End If
        '
        ' Check all objects connected
        '
        ConCount = u.ConCount
        ConNoMax = ConCount
        For ConNo = 1 To ConNoMax
            '
            ' Flag all objects connected to points which have pressure defined
            '
            BranchedUnit = u.ConObject(ConNo - 1)
            If BranchedUnit IsNot Nothing Then
                ' Marking before recursing is what stops infinite recursion: when the walk comes
                ' back to this unit through a loop, it finds HasPressure already True.
                If BranchedUnit.HasPressure = False And Solver.ReallyIgnored(BranchedUnit) = False Then
                    BranchedUnit.HasPressure = True
                    '
                    ' Now we have flagged we check object itself (recursive routine)
                    '
                    PropagatePressureFlag(BranchedUnit)
                End If
            End If
        Next ConNo

    End Sub

#Region "History"
    'GEM-101 pi constant defined
#End Region

End Module
