' Defines the records exchanged with the native calculation library FNCALC32.DLL and declares its
' entry points for sparse linear solving, number formatting, physical properties, heat-transfer
' groups, sonic velocity and choking, pipe pressure drop and fitting loss coefficients. Callers
' fill input structures such as tPipeProps, tPipeDataSimple and tCompData and pass them ByRef with
' scalar arguments. Results come back in ByRef structures such as tPipeResultsSimple and in ByRef
' Double arguments. Because these structures cross the native boundary, their field order and
' field types form the binary contract with the library. Every declaration in the module binds to
' the same DLL, which must be loadable when the first call is made.
Option Strict On

Imports System.Runtime.InteropServices.CharSet
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.OutAttribute

#Region "Structures"
''' <summary>
''' Five Doubles per phase make 40 bytes. tPipeProps embeds three of these back to back, so adding
''' or reordering a field here shifts every later field of tPipeProps as the native side reads it.
''' </summary>
Public Structure tPhaseProps
    Public MolWt As Double
    Public density As Double
    Public Viscosity As Double
    Public cp As Double
    Public SurfTen As Double
End Structure

''' <summary>
''' Laid out as RefPres and VapourFrac followed by the Feed, Vapour and Liquid blocks, 16 + 3 × 40 =
''' 136 bytes. AdiaVapDp and IsoVapDp each take two instances, PI and Po, both ByRef, so the library
''' can write into either.
''' </summary>
Public Structure tPipeProps
    Public RefPres As Double
    Public VapourFrac As Double
    Public Feed As tPhaseProps
    Public Vapour As tPhaseProps
    Public Liquid As tPhaseProps
End Structure

''' <summary>
''' Has the same members in the same order as tVlvResult, so values can be copied field by field
''' between the two. They remain distinct types, so one cannot be assigned directly to the other.
''' </summary>
Public Structure tPsvResult
    Public PresStaticOutLet As Double
    Public VelocityInlet As Double
    Public VelocityUsedInlet As Double
    Public VelocityOutlet As Double
    Public VelocityUsedOutlet As Double
    Public SonicVelocityOutlet As Double
    Public DensityInlet As Double
    Public DensityOutlet As Double
    Public TempOutLet As Double
    Public StaticInletPipePresDrop As Double
    Public TotalInletPipePresDrop As Double
    Public NonRecoverPresDrop As Double
    Public VaporFraction As Double
    Public SPL As Double
End Structure

Public Structure tVlvResult
    Public PresStaticOutLet As Double
    Public VelocityInlet As Double
    Public VelocityUsedInlet As Double
    Public VelocityOutlet As Double
    Public VelocityUsedOutlet As Double
    Public SonicVelocityOutlet As Double
    Public DensityInlet As Double
    Public DensityOutlet As Double
    Public TempOutLet As Double
    Public StaticInletPipePresDrop As Double
    Public TotalInletPipePresDrop As Double
    Public NonRecoverPresDrop As Double
    Public VaporFraction As Double
    Public SPL As Double
End Structure
''' <summary>
''' Holds the same three quantities as tInletLineDp under shorter names. Moving values between the
''' two types needs field-by-field assignment.
''' </summary>
Public Structure tInletSegDp
    Public StaticDp As Double
    Public TotalDp As Double
    Public NonRecovDp As Double
End Structure

Public Structure tInletLineDp
    Public StaticInletPipePresDrop As Double
    Public TotalInletPipePresDrop As Double
    Public NonRecoverPresDrop As Double
End Structure

Public Structure tHsepResult
    Public BodyPressure As Double
    Public BodyTemperature As Double
    Public BodyDensity As Double
    Public BodyVelocity As Double
End Structure

Public Structure tVsepResult
    Public BodyPressure As Double
    Public BodyTemperature As Double
    Public BodyDensity As Double
    Public BodyVelocity As Double
End Structure

''' <summary>
''' With Pack:=1 the record is exactly 16 bytes: equation at offset 0, Variable at 4 and value at 8,
''' where natural alignment would also place them. SolveLinearEquations reads these entries through
''' its ByRef ee parameter, so the field types must stay Integer, Integer, Double.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure tLinearEquationEntry
    ' Structure describing an entry in a sparse matrix.
    ' Equation number
    Public equation As Integer
    ' Variable number
    Public Variable As Integer
    ' Value of the coefficient
    Public value As Double
End Structure

''' <summary>
''' Four Doubles make 32 bytes with no padding. Prop3, SonicVelocity, FastSonicVelocity,
''' PressureChoke and NewTwoPhaseDp all take it ByRef, so one instance can carry the same settings
''' through each of those calls, and any of them may write to it.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure tPhysPropTol
    Public Temp As Double
    Public Enth As Double
    Public Entr As Double
    Public Vapf As Double
End Structure

''' <summary>
''' Eight Doubles make 64 bytes with no padding. AdiaVapDp, IsoVapDp and NewTwoPhaseDp receive it
''' ByRef as their pipe description.
''' </summary>
Public Structure tPipeDataSimple
    Public Length As Double
    Public Diameter As Double
    Public Elevation As Double
    Public Ka As Double
    Public Kb As Double
    Public Rough As Double
    Public FittingRough As Double
    Public LengthMultipler As Double
End Structure

''' <summary>
''' Ten Doubles are followed by the Integer Regime, giving 84 bytes, which default packing pads to
''' 88. This is the ByRef results record of AdiaVapDp, IsoVapDp and NewTwoPhaseDp.
''' </summary>
Public Structure tPipeResultsSimple
    Public Pressure As Double
    Public dpA As Double
    Public dpF As Double
    Public DpG As Double
    Public Holdup As Double
    Public FittingsLength As Double
    Public Reynolds As Double
    Public FrictionFactor As Double
    Public Velocity0 As Double
    Public Velocity1 As Double
    Public Regime As Integer
End Structure
''' <summary>
''' The two Short fields occupy 4 bytes, and the default sequential layout pads 4 more so that
''' density starts at offset 8. Any native reader of this record must expect that gap.
''' </summary>
Public Structure tPipePhaseResult
    Public i As Short
    Public j As Short
    Public density As Double
    Public Enthalpy As Double
    Public Entropy As Double
    Public HeatCap As Double
    Public MolWt As Double
    Public Fraction As Double
    Public SurfTen As Double
    Public Viscosity As Double
    Public Zfactor As Double
    Public ThermCond As Double
End Structure
''' <summary>
''' FlowRegime is a Short followed by Doubles, so default layout inserts 6 bytes of padding before
''' Temperature. The paired fields such as Velocity and VelocityUsed, or MachNo and MachNoUsed, hold
''' two values of each quantity side by side.
''' </summary>
Public Structure tPipeEndResult
    Public FlowRegime As Short
    Public Temperature As Double
    Public PresStatic As Double
    Public DensityOverAll As Double
    Public EnthalpyOverAll As Double
    Public Velocity As Double
    Public VelocityUsed As Double
    Public PresTotal As Double
    Public PresTotalUsed As Double
    Public MachNo As Double
    Public MachNoUsed As Double
    Public RhoV2 As Double
    Public RhoV2Used As Double
    Public Energy As Double
    Public VapourFraction As Double
    Public SPL As Double
End Structure
''' <summary>
''' Has the same members as tPipeEndResult except EnthalpyOverAll, Energy and SPL. The two records
''' therefore differ in size and offsets and cannot be read as one another.
''' </summary>
Public Structure tPipeEndResultForDesign
    Public FlowRegime As Short
    Public Temperature As Double
    Public PresStatic As Double
    Public DensityOverAll As Double
    Public Velocity As Double
    Public VelocityUsed As Double
    Public PresTotal As Double
    Public PresTotalUsed As Double
    Public MachNo As Double
    Public MachNoUsed As Double
    Public RhoV2 As Double
    Public RhoV2Used As Double
    Public VapourFraction As Double
End Structure
''' <summary>
''' The two Integers fill the first 8 bytes, so the 19 Doubles start aligned at offset 8 with no
''' padding. OpenProps receives data of this type through a ByRef parameter together with the count
''' nc.
''' </summary>
Public Structure tCompData
    Public Id As Integer
    Public ItemType As Integer
    Public MolWt As Double
    Public StdDensity As Double
    Public Nbp As Double
    Public Watson As Double
    Public pc As Double
    Public Tc As Double
    Public Vc As Double
    Public Vchar As Double
    Public Omega As Double
    Public OmegaSrk As Double
    Public h0 As Double
    Public h1 As Double
    Public h2 As Double
    Public h3 As Double
    Public h4 As Double
    Public h5 As Double
    Public S As Double
    Public Visc0 As Double
    Public Visc1 As Double
End Structure

''' <summary>
''' Structure describing an entry in a results table.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Public Structure tTableEntry
    ''' <summary>
    ''' With Pack:=1 and a String field, Node is marshaled as a pointer placed directly after
    ''' NodeId. The offsets of Pressure and every later field therefore depend on the process
    ''' pointer size, 4 or 8 bytes.
    ''' </summary>
    Public NodeId As Integer
    Public Node As String

    Public Pressure As Double
    Public Temperature As Double
    Public MassFlow As Double
    Public MolarFlow As Double
    Public MachNo As Double
    Public Noise As Double
    Public RhoV2 As Double
    Public BackPressureLimit As Double
    Public LowerTempLimit As Double
    Public UpperTempLimit As Double
End Structure
#End Region

''' <summary>
''' Friend limits every Public declaration here to the current assembly. Declare statements that
''' name neither Ansi nor Unicode use Ansi string marshaling, which governs the String parameters of
''' ExtFormat and FormatSigFigs and the String returned by ExtFormat.
''' </summary>
Friend Module modPrototypes
#Region "Solvers"
    '----------------------------------------------------------------------------------------------
    ' Linear equation solvers -------------------------------------------------------------------------
    Public Declare Function SolveLinearEquations Lib "FNCALC32.DLL" (ByVal cc As Integer, ByVal ec As Integer, ByRef ee As tLinearEquationEntry, ByRef rh As Double, ByRef so As Double, ByVal ma48 As Short) As Integer
    ''' <summary>
    ''' Takes three Doubles and a format String, all by value, and returns the formatted text as a
    ''' new String.
    ''' </summary>
    Public Declare Function ExtFormat Lib "FNCALC32.DLL" (ByVal VA As Double, ByVal mu As Double, ByVal os As Double, ByVal fm As String) As String
    ''' <summary>
    ''' Because x is ByRef, the library can replace the caller's string. The Integer result comes
    ''' back separately from the text.
    ''' </summary>
    Public Declare Function FormatSigFigs Lib "FNCALC32.DLL" (ByRef x As String, ByVal v As Double, ByVal S As Integer) As Integer

    ' Pid_tsim.dll -------------------------------------------------------------------------------------
    Public Declare Function PureVchar Lib "FNCALC32.DLL" (ByVal rh As Double, ByVal om As Double, ByVal Mw As Double, ByVal Tc As Double, ByVal pc As Double, ByVal tb As Double, ByVal p6 As Double, ByRef Vc As Double) As Integer

    ' proper.dll ---------------------------------------------------------------------------------------
    Public Declare Function MolWeight Lib "FNCALC32.DLL" (ByRef FE As Double, ByRef Mw As Double) As Integer
    ''' <summary>
    ''' Scalar inputs go ByVal and the computed value returns through the final ByRef Double. FE is
    ''' ByRef, so the library receives its address rather than a copied value; the same pattern
    ''' holds for the liquid and vapour property routines that follow.
    ''' </summary>
    Public Declare Function SurfTenLiquid Lib "FNCALC32.DLL" (ByRef FE As Double, ByVal te As Double, ByRef St As Double) As Integer
    Public Declare Function ThermCondLiquid Lib "FNCALC32.DLL" (ByRef FE As Double, ByVal te As Double, ByRef Tc As Double) As Integer
    Public Declare Function ThermCondVapour Lib "FNCALC32.DLL" (ByRef FE As Double, ByVal te As Double, ByVal DE As Double, ByRef Tc As Double) As Integer
    Public Declare Function ViscLiquid Lib "FNCALC32.DLL" (ByRef FE As Double, ByVal Pr As Double, ByVal te As Double, ByVal DE As Double, ByRef Vi As Double) As Integer
    ''' <summary>
    ''' Takes ten inputs by value, including the Integer tY, and returns two results through VA and
    ''' Vb.
    ''' </summary>
    Public Declare Function ViscParam Lib "FNCALC32.DLL" (ByVal tY As Integer, ByVal Mw As Double, ByVal Tc As Double, ByVal pc As Double, ByVal Vc As Double, ByVal Vchar As Double, ByVal w As Double, ByVal Wsrk As Double, ByVal Nbp As Double, ByVal sd As Double, ByRef VA As Double, ByRef Vb As Double) As Integer
    Public Declare Function ViscVapour Lib "FNCALC32.DLL" (ByRef FE As Double, ByVal te As Double, ByRef Vi As Double) As Integer

    ' Heat transfer functions --------------------------------------------------------------------------
    Public Declare Function Grashof Lib "FNCALC32.DLL" (ByVal te As Double, ByVal WA As Double, ByVal di As Double, ByVal Vi As Double, ByVal rh As Double, ByVal RW As Double, ByRef GR As Double) As Integer
    ''' <summary>
    ''' Po and extmed are Short, so under Option Strict On callers holding Integer values must
    ''' convert them explicitly, for example with CShort.
    ''' </summary>
    Public Declare Function HtcExternal Lib "FNCALC32.DLL" (ByVal VE As Double, ByVal te As Double, ByVal WA As Double, ByVal di As Double, ByVal Po As Short, ByRef HT As Double, ByVal extmed As Short) As Integer
    Public Declare Function HtcInternal Lib "FNCALC32.DLL" (ByVal DE As Double, ByVal Vi As Double, ByVal Tc As Double, ByVal cp As Double, ByVal VE As Double, ByVal te As Double, ByVal WA As Double, ByVal di As Double, ByVal Po As Short, ByRef HT As Double) As Integer
    Public Declare Function Prandtl Lib "FNCALC32.DLL" (ByVal cp As Double, ByVal Vi As Double, ByVal Tc As Double, ByRef Pr As Double) As Integer
    ''' <summary>
    ''' re receives the result. Every other argument is ByVal, so the call cannot change the
    ''' caller's inputs.
    ''' </summary>
    Public Declare Function Reynolds Lib "FNCALC32.DLL" (ByVal rh As Double, ByVal di As Double, ByVal VE As Double, ByVal Vi As Double, ByRef re As Double) As Integer

    ' PID.DLL ------------------------------------------------------------------------------------------
    '  *NEW PROPERTY SYSTEM INCLUDED IN FNCALC32.DLL
    Public Declare Sub OpenProps Lib "FNCALC32.DLL" (ByVal nc As Integer, ByRef CD As tCompData, ByRef kp As Double, ByRef ks As Double)
    ''' <summary>
    ''' Declared as a Sub with no arguments, so like OpenProps it returns nothing for the caller to
    ''' check.
    ''' </summary>
    Public Declare Sub CloseProps Lib "FNCALC32.DLL" ()
    ''' <summary>
    ''' te, Pr and the other ByRef scalars are passed by address, so the library may overwrite any
    ''' of them, and callers that need the original values must keep copies. Only pp, EN, GS and db
    ''' go in ByVal.
    ''' </summary>
    Public Declare Function Prop3 Lib "FNCALC32.DLL" (ByVal pp As Integer, ByVal EN As Integer, ByRef te As Double, ByRef Pr As Double, ByRef Cf As Double, ByRef cv As Double, ByRef CL As Double, ByRef CW As Double, ByRef cm As Double, ByRef ph As Integer, ByRef FR As Double, ByRef HI As Double, ByRef SI As Double, ByRef cp As Double, ByRef Vo As Double, ByRef Mw As Double, ByVal GS As Double, ByRef PhysPropTol As tPhysPropTol, ByVal db As Integer) As Integer
    ''' <summary>
    ''' Unlike Prop3, pressure, temperature and enthalpy go in ByVal here. Only FE, Sv and
    ''' PhysPropTol are exposed to writes by the library.
    ''' </summary>
    Public Declare Function SonicVelocity Lib "FNCALC32.DLL" (ByVal pp As Integer, ByVal EN As Integer, ByVal Pr As Double, ByVal te As Double, ByVal h As Double, ByRef FE As Double, ByVal Mw As Double, ByVal DE As Double, ByVal cp As Double, ByRef Sv As Double, ByRef PhysPropTol As tPhysPropTol, ByVal db As Integer) As Integer
    ''' <summary>
    ''' Differs from SonicVelocity by taking Vf and S in place of h, with the same ByRef arguments
    ''' FE, Sv and PhysPropTol.
    ''' </summary>
    Public Declare Function FastSonicVelocity Lib "FNCALC32.DLL" (ByVal pp As Integer, ByVal EN As Integer, ByVal Pr As Double, ByVal te As Double, ByVal Vf As Double, ByVal S As Double, ByRef FE As Double, ByVal Mw As Double, ByVal DE As Double, ByVal cp As Double, ByRef Sv As Double, ByRef PhysPropTol As tPhysPropTol, ByVal db As Integer) As Integer
    ' End of NEW PROPERTY SYSTEM

    Public Declare Sub GetKijHardWired Lib "FNCALC32.DLL" (ByVal pp As Integer, ByVal I1 As Integer, ByVal T1 As Integer, ByVal i2 As Integer, ByVal T2 As Integer, ByRef VA As Double)
    ''' <summary>
    ''' Unlike GetKijHardWired, which is a Sub taking T1 and T2, this returns an Integer alongside
    ''' the VA value and takes only pp and the two indices.
    ''' </summary>
    Public Declare Function EstimateKij Lib "FNCALC32.DLL" (ByVal pp As Integer, ByVal I1 As Integer, ByVal i2 As Integer, ByRef VA As Double) As Integer

    ''' <summary>
    ''' Mixes many ByRef arguments with three trailing ByVal Integers: tighter, pd and db. Pr, te,
    ''' FE, Ro, VE and p11 may all be written by the call.
    ''' </summary>
    Public Declare Function PressureChoke Lib "FNCALC32.DLL" (ByVal pp As Integer, ByVal EN As Integer, ByVal ar As Double, ByVal ma As Double, ByVal p4 As Double, ByRef Pr As Double, ByRef te As Double, ByRef FE As Double, ByRef PhysPropTol As tPhysPropTol, ByRef Ro As Double, ByRef VE As Double, ByRef p11 As Double, ByVal tighter As Integer, ByVal pd As Integer, ByVal db As Integer) As Integer
    ' (INLDP.DLL {Not Used} / INLDPF.DLL {Used} )  {NEW PROP. SYSTEM} ---------------------------------
    Public Declare Function AdiaVapDp Lib "FNCALC32.DLL" (ByVal fm As Integer, ByVal p2 As Double, ByVal fl As Double, ByRef PI As tPipeProps, ByRef Po As tPipeProps, ByRef Pdta As tPipeDataSimple, ByRef Prst As tPipeResultsSimple, ByVal Interp As Integer, ByVal Pg As Double, ByVal pt As Double) As Integer
    ''' <summary>
    ''' Has exactly the same signature as AdiaVapDp, so a caller can choose either routine at run
    ''' time and pass it the same arguments.
    ''' </summary>
    Public Declare Function IsoVapDp Lib "FNCALC32.DLL" (ByVal fm As Integer, ByVal p2 As Double, ByVal fl As Double, ByRef PI As tPipeProps, ByRef Po As tPipeProps, ByRef Pdta As tPipeDataSimple, ByRef Prst As tPipeResultsSimple, ByVal Interp As Integer, ByVal Pg As Double, ByVal pt As Double) As Integer
    ''' <summary>
    ''' ps, hs, MO, TS and vs are ByRef Doubles, and pd and Pr are passed by reference too. The call
    ''' can therefore update the pipe record as well as fill the results record.
    ''' </summary>
    Public Declare Function NewTwoPhaseDp Lib "FNCALC32.DLL" (ByVal Ff As Integer, ByVal PM As Integer, ByVal EL As Integer, ByVal nc As Integer, ByVal VL As Integer, ByVal EN As Integer, ByRef pd As tPipeDataSimple, ByRef Pr As tPipeResultsSimple, ByVal fl As Double, ByRef ps As Double, ByRef hs As Double, ByRef MO As Double, ByRef TS As Double, ByRef vs As Double, ByVal TL As Double, ByRef PhysPropTol As tPhysPropTol, ByVal db As Integer, ByVal ihc As Integer, ByVal bo As Integer, ByVal paynecorr As Integer) As Integer
    ''' <summary>
    ''' Unlike every other declaration here, it takes clsPipe and clsSolver class instances rather
    ''' than structures or scalars.
    ''' </summary>
    Public Declare Function PressureDrop Lib "FNCALC32.DLL" (ByRef p As clsPipe, ByRef S As clsSolver) As Integer

    ''' <summary>
    ''' Takes two Doubles by value and returns its result through re.
    ''' </summary>
    Public Declare Function Mandhane Lib "FNCALC32.DLL" (ByVal Vp As Double, ByVal li As Double, ByRef re As Double) As Integer

    ' Fitdata.dll --------------------------------------------------------------------------------------
    Public Declare Function getK13 Lib "FNCALC32.DLL" (ByVal ar As Double, ByVal Qr As Double, ByVal ang As Integer, ByVal Mode As Integer, ByRef VA As Double, ByVal p5 As Short, ByVal Iab As Short, ByRef Ii As Short, ByRef ma As Double, ByRef mi As Double) As Integer
    ''' <summary>
    ''' Has the same signature as getK13, including the ByRef Short Ii. Under Option Strict On, Ii
    ''' needs a Short variable at the call site, not an Integer.
    ''' </summary>
    Public Declare Function getK23 Lib "FNCALC32.DLL" (ByVal ar As Double, ByVal Qr As Double, ByVal ang As Integer, ByVal Mode As Integer, ByRef VA As Double, ByVal p5 As Short, ByVal Iab As Short, ByRef Ii As Short, ByRef ma As Double, ByRef mi As Double) As Integer
    ''' <summary>
    ''' Sigma and Angle go in by value, and the coefficient is returned through Coeff.
    ''' </summary>
    Public Declare Function ContractionLossCoefficientBenedict Lib "FNCALC32.DLL" (ByVal Sigma As Double, ByVal Angle As Double, ByRef Coeff As Double) As Integer
#End Region
End Module
