' Sizes and rates pressure relief valves. It derives the relieving pressure, the maximum allowable
' working pressure and the allowable backpressure from a valve's set pressure, and it computes the
' flow that a valve of given orifice area can pass in each scenario. The update routines and
' RateAllReliefValves choose a rating method from SourceData.SizeMethod and write RatedFlow,
' PresIn or PresAllow back into that scenario's clsSourceData. The rating functions load the
' shared gblFluidComps arrays, run flashes through Prop3, PTFlash, PHFlash or PSFlash, and combine
' the results with the backpressure factor from BPCF. Throughout, -32767 marks a value that is
' unset or a calculation that gave no result, and callers test for it before using a number.
Option Strict Off
Option Explicit On

Partial Module modPsvSize
	
	'--------------------------------------------------------------------------------
	'   Purpose :   To calculate the relieving pressure resulting from an overpressure
	'   Inputs  :   SetP    =   Valve Set Pressure (barsa)
	'           :   valves  =   Number of parallel valves
	'           :   Number of contingent valves
	'   Output  :   Relieving Pressure (barsa)
	'   Source  :   API 520 part 1
	'--------------------------------------------------------------------------------
	
	Function RelievingPressure(ByRef SetP As Double, ByRef Valves As Short, ByRef Contingency As Short) As Double
		On Error Resume Next
		
		Dim delP As Double
		Dim addP As Double
		
		' Works in gauge pressure: it takes off atmospheric pressure, adds the allowed rise and
		' then puts atmospheric back. Without contingency, a single valve gets a fixed 0.2068 bar
		' rise below 2.068 bar gauge and 10% at or above it. Several valves get 0.2757 bar below
		' 1.724 bar gauge and 16% above it. A contingency case adds 21%. Example with atmospheric
		' 1.01325: SetP 11.01325 and one valve give delP 10 and addP 1, so the result is 12.01325
		' barsa. CalculateMAWP undoes these same steps.
		delP = SetP - Solver.AtmosphericPressure
		If Contingency = 0 Then
			If Valves = 1 And delP < 2.068 Then	 '(30 psig)
				addP = 0.2068
			ElseIf Valves = 1 And delP >= 2.068 Then 
				addP = 0.1 * delP
			ElseIf Valves > 1 And delP < 1.724 Then	 '(25 psig)
				addP = 0.2757
			Else
				addP = 0.16 * delP
			End If
		Else 'Multiply the Set Pressure by 1.21=>(121%)
			addP = 0.21 * delP
		End If
		RelievingPressure = delP + addP + Solver.AtmosphericPressure
	End Function
	
	'--------------------------------------------------------------------------------
	'   Purpose :   To calculate the backpressure allowed
	'   Inputs  :   ValveType   = valve type (perf. etc.)
	'   Output  :   Max. allowed backpressure (barsa)
	'   Source  :   API 520 part 1
	'--------------------------------------------------------------------------------
	Function AllowableBackpressure(ByRef ValveType As Short, ByRef SetP As Double, ByRef ValveCount As Short, ByRef Contingency As Short, ByRef DoPipe As Boolean, ByRef Material As Short, ByRef Diameter As Double, ByRef wall As Double, ByRef Temp As Double) As Double
		On Error Resume Next
		Dim ps As Double
		
		Dim AllowedBp As Double
		Dim Pa As Double
		Dim maxStress As Double
		Dim od As Double
		Dim id As Double
		Dim Tc As Double
		
		' Gauge set pressure, the basis for the percentage limits of valve types 0 and 1.
		ps = SetP - Solver.AtmosphericPressure
		
		' Type 0 allows 40% of gauge set pressure and type 1 allows 10%; both results are
		' converted back to absolute. Type 2 allows the full absolute set pressure. Any other code
		' allows half the absolute set pressure, which is the case UpdateVlvMabp uses with code 3.
		' Example: SetP 11.01325 with atmospheric 1.01325 gives 4 bar gauge for type 0, so Pa is
		' 5.01325.
		If ValveType = 0 Then
			AllowedBp = 0.4 * ps
			Pa = AllowedBp + Solver.AtmosphericPressure
		ElseIf ValveType = 1 Then
			AllowedBp = 0.1 * ps
			Pa = AllowedBp + Solver.AtmosphericPressure
		ElseIf ValveType = 2 Then 
			Pa = SetP
		Else
			Pa = 0.5 * SetP
		End If
		
		'Bellows check and Pipe Stress check
		If DoPipe And wall > 0 Then
			' AllowableStress expects degrees Fahrenheit, while Temp arrives in Celsius.
			Tc = Temp * 1.8 + 32 '(F)
			maxStress = AllowableStress(Material, Tc)
			If maxStress >= 0 Then 'code make sense
				' Diameter is taken as the internal diameter in mm. Adding two walls gives the
				' outside diameter, and 0.03937 converts mm to inches. Note that id holds the wall
				' thickness in inches, not a diameter.
				od = (Diameter + (2 * wall)) * 0.03937 'Pipe Outside diameter (in)
				id = (wall) * 0.03937 'Pipe Wall thickness (in)
				'Reduce max stress value to 85 - ref to API 520
				AllowedBp = 0.85 * maxStress / ((od / (2 * id)) - 0.4) / 14.5037626  'Barsa
				' Returns the lower of the valve-type limit and the pipe limit, both in absolute
				' pressure.
				If AllowedBp + Solver.AtmosphericPressure > Pa Then
					AllowableBackpressure = Pa
				Else
					AllowableBackpressure = AllowedBp + Solver.AtmosphericPressure
				End If
			Else
				' A negative stress from the fitted curves falls back to atmospheric pressure,
				' which allows no gauge backpressure at all.
				AllowableBackpressure = Solver.AtmosphericPressure
			End If
		Else
			AllowableBackpressure = Pa
		End If
	End Function
	
	'--------------------------------------------------------------------------------
	'   Purpose :   Calculates the stress of a pressure part
	'   Input   :   Mat = Material index
	'           :   T   = pipe temp. (F)
	'   Source  :   ASME B31.1 (1983)
	'--------------------------------------------------------------------------------
	
	Function AllowableStress(ByRef Material As Short, ByRef t As Double) As Double
		On Error Resume Next
		
		' Material 0 is treated as carbon steel and any other index as stainless steel. Each
		' material has a flat value below its temperature threshold (200 F or 300 F) and a cubic
		' fit in t above it. For example, t = 100 F with material 0 gives 18750, and the result is
		' in psi because AllowableBackpressure divides by 14.5037626.
		If Material = 0 Then 'Carbon steel (SA-53)
			If t < 200 Then
				AllowableStress = 18750
			Else
				AllowableStress = 21948 - (34.8859 * t) + (0.0705 * t * t) - (0.00005 * t * t * t)
			End If
			
		Else 'Stainless steel (SA-312-304L)
			If t < 300 Then
				AllowableStress = 15600
			Else
				AllowableStress = 16254 + (34.718 * t) - (0.12254 * t * t) + (0.00008 * t * t * t)
			End If
		End If
	End Function
	
	'--------------------------------------------------------------------------------
	' Purpose:  To calculate the relieving rate for a Two-phase, subcool or supercritical flow.
	' Uses the homogeneous equilibrium method (HEM)
	' Inputs : Stream properties
	'--------------------------------------------------------------------------------
	Function RatedValveFlowHEM(ByRef SetPres As Double, ByRef ValveType As Short, ByRef ValveCount As Short, ByRef ValveArea As Double, ByRef SourceData As clsSourceData, Optional ByRef InitProp As Boolean = True) As Double
		
		Dim MassFlowAdded As Boolean
		Dim id As Double
		Dim Leff As Double
		Dim G As Double
		Dim max_iters As Integer
		Dim Cb As Double
		Dim phase As clsPhase
		Dim xmin As Double
		Dim HEM_Cd As Double
		Dim Cob As clsComposition
		Dim i As Short
		Dim nc As Short
		Dim Vap(4) As Double
		Dim GuessQ(4) As Double
		Dim Deriv(4) As Double
		Dim x(4) As Double
		Dim ObjA(2) As Integer
		Dim bubpress As Double
		Dim status As Integer
		Dim Ks(4) As Double
		Dim c As Double
		Dim KFactor(4) As Double
		
		On Error Resume Next
		Dim pmax As Double
		Dim Initialise_Renamed As Boolean
		
		' The physical property package is opened only when the caller asks for it. The matching
		' Terminate at the end runs only if this call did the opening, so a caller that has
		' already opened it keeps it open.
		If InitProp Then Initialise_Renamed = modPhysProp.Initialise(False)
		
		'Set the relieving pressure
		If SourceData.PresRate = - 32767 Then
			' The downstream pressure is the rated backpressure PresRate when it is set, otherwise
			' the allowable backpressure PresAllow. It is the low end of the pressure search
			' below.
			pmax = SourceData.PresAllow
		Else
			pmax = SourceData.PresRate
		End If
		
		' Works on a copy so that converting mass to mole fractions leaves SourceData.Composition
		' untouched.
		Cob = New clsComposition
		Cob.Copy(SourceData.Composition)
		Cob.MassToMoles()
		
		'Bubble point flash
		bubpress = (- 32767)
		' A near-zero vapour fraction together with a pressure of -32767 asks Prop3 for the bubble
		' point at the inlet temperature. The result comes back in bubpress, in kPa.
		GuessQ(0) = 0.00000001
		Ks(3) = - 32767
		Deriv(3) = - 32767
		c = SourceData.tempincalc + 273.16
		nc = Components.Count
		For i = 1 To nc
			gblFluidComps(i - 1) = Cob(i)
		Next i
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, c, bubpress, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), GuessQ(0), Deriv(0), Ks(0), Vap(0), KFactor(0), x(0), - 32767, PhysPropTol, 0)
		
		'------------------------------------------------------------------------------------------
		'Use liquid HEM_Cd if we are off the bubble point
		'------------------------------------------------------------------------------------------
		If SourceData.PresIn - (0.01 * bubpress) > 0.0000001 * bubpress Then
			' bubpress × 0.01 converts kPa to bar. When the inlet pressure is above the bubble
			' point by more than a tiny relative margin, the fluid is subcooled and the liquid
			' discharge coefficient applies; otherwise the two-phase coefficient is used.
			HEM_Cd = SourceData.HemCdLiq
		Else
			HEM_Cd = SourceData.HemCd
		End If
		'------------------------------------------------------------------------------------------
		
		SourceData.Calculate(False, False, False)
		
		' The phase starts with the inlet composition, enthalpy and entropy. HEM_G flashes it
		' isentropically to each trial pressure.
		phase = New clsPhase
		phase.Composition.Copy(SourceData.Composition)
		phase.Enthalpy = SourceData.Enthalpy
		phase.Entropy = SourceData.Entropy
		
		'--------------------------------------------------------
		' Find Kb - the backpressure correction factor
		'--------------------------------------------------------
		If SourceData.KbUser = - 32767 Then
			' The calculated Kb is used unless the user has supplied one; -32767 in KbUser means
			' no user value.
			Cb = BPCF(SetPres, ValveType, ValveCount, SourceData, True, Api520Year.api2000)
		Else
			Cb = SourceData.KbUser
		End If
		'--------------------------------------------------------
		
		'Avoid a zero relieving flow
		MassFlowAdded = False
		' A flow of 1 stands in for zero so that Leff is not zero and the division in the rated
		' flow is defined. The caller's SourceData is changed here by reference and is restored
		' after the result is computed.
		If SourceData.MassFlow = 0 Then
			MassFlowAdded = Not MassFlowAdded
			SourceData.MassFlow = SourceData.MassFlow + 1
		End If
		
		max_iters = 0
		' Searches pressures between pmax and the inlet pressure for the minimum of HEM_G. Because
		' HEM_G returns negative flux, this finds the throat pressure of maximum mass flux.
		' max_iters returns the number of passes used.
		G = MINIMA2(pmax, SourceData.PresIn, 0.000000001, 500, xmin, phase, SourceData.Entropy, SourceData.Enthalpy, max_iters, VleMethod(SourceData), Solver.Enthalpy)
		' If the search hit the 500-pass cap, MINIMA2 returns 0 and leaves xmin at its value on
		' entry, which is 0 here. Either condition then falls back to the flux at the backpressure
		' itself.
		If max_iters >= 500 Or xmin < pmax Then
			G = HEM_G(VleMethod(SourceData), Solver.Enthalpy, pmax, phase, SourceData.Entropy, SourceData.Enthalpy)
			' Leff is the flow area, in m² for flow per hour over 3600, that this mass flow needs
			' at flux G with the coefficients applied. The minus sign cancels HEM_G's negative
			' sign.
			Leff = -1 / (HEM_Cd * Cb * G) * SourceData.MassFlow / 3600
		Else
			Leff = -1 / (HEM_Cd * Cb * G) * SourceData.MassFlow / 3600
		End If
		
		id = ValveCount * ValveArea
		
		' Rated flow scales the current mass flow by installed area over needed area. ValveArea is
		' in mm², and 1e6 turns it into m² to match Leff. Example: needing half the installed area
		' gives twice MassFlow.
		RatedValveFlowHEM = (SourceData.MassFlow * id) / (Leff * 1000000.0)
		
		If MassFlowAdded Then
			SourceData.MassFlow = SourceData.MassFlow - 1
		End If
		
		' Closes the property package only if this call opened it.
		If InitProp And Initialise_Renamed Then modPhysProp.Terminate()
	End Function
	
	'---------------------------------------------------------------------------------------
	' Procedure   : RateAllReliefValves
	' Purpose     : Call this after performing a pipeflow calc.
	'
	' Rates and  update all valves
	'---------------------------------------------------------------------------------------
	Public Sub RateAllReliefValves(Optional ByRef Regardless As Boolean = True)
		On Error Resume Next
		Cooperate()
		Dim Node As Integer
		Dim SourceData As clsSourceData
		Dim scen As clsScenario
		Dim vlv As clsPsv
		
		' Visits every source node. Only relief valves that already have an orifice area are
		' rated; -32767 in ValveArea means no area has been chosen yet.
		For Node = 1 To Nodes.Sources.Count
			vlv = Nodes.Sources.Item(Node).NodeObject
			If vlv.ItemType = ObjectTypeConstants.objReliefValve Then
				If Not vlv.ValveArea = - 32767 Then
					
					For	Each scen In Scenarios
						' Each scenario holds its own SourceData for the valve, found by the
						' valve's key.
						SourceData = scen.SourceDataOnKey(vlv.Key)
						
						'Find rated flow if the valve is locked
						If Regardless Or (Not Regardless And SourceData.LockRatedFlow = 1) Then
							Cooperate()
							
							' Method codes: 0 is the 1976 API method, 2 the 2000 API method and 3
							' the API351 function. Any other code uses HEM, except when
							' Solver.Enthalpy is 0, where HEM is replaced by the 2000 method.
							If SourceData.SizeMethod = 0 Then
								SourceData.RatedFlow = RatedValveFlowApi1976(vlv.MAWP, vlv.ValveType, vlv.ValveCount, vlv.ValveArea, SourceData)
							ElseIf SourceData.SizeMethod = 2 Then 
								SourceData.RatedFlow = RatedValveFlowApi2000(vlv.MAWP, vlv.ValveType, vlv.ValveCount, vlv.ValveArea, SourceData)
							ElseIf SourceData.SizeMethod = 3 Then 
								SourceData.RatedFlow = RatedValveFlowAPI351(vlv.MAWP, vlv.ValveType, vlv.ValveCount, vlv.ValveArea, SourceData)
							Else
								If Solver.Enthalpy = 0 Then
									SourceData.RatedFlow = RatedValveFlowApi2000(vlv.MAWP, vlv.ValveType, vlv.ValveCount, vlv.ValveArea, SourceData)
								Else
									SourceData.RatedFlow = RatedValveFlowHEM(vlv.MAWP, vlv.ValveType, vlv.ValveCount, vlv.ValveArea, SourceData)
								End If
							End If
						End If
					Next scen
				End If
			End If
		Next Node
		Cooperate()
	End Sub
	
	'--------------------------------------------------------------------------------
	' Purpose:  Mass flux for an isentropic expansion to the given pressure (HEM)
	' Inputs : Stream properties
	'--------------------------------------------------------------------------------
	Function HEM_G(ByRef vle As Integer, ByRef Enthalpy As Integer, ByRef Pres As Double, ByRef Fluid As clsPhase, ByRef Entr As Double, ByRef Enth As Double) As Double
		
		Dim G As Double
		Dim h1 As Double
		Dim p2 As New clsPhase
		Dim pIso As New clsPhase
		Dim p3 As New clsPhase
		Dim p4 As New clsPhase
		Dim status As Boolean
		On Error Resume Next
		
		' Sets the fluid's entropy to the inlet value before the PS flash, so the expansion to
		' Pres is isentropic. The flash leaves Fluid at Pres with its new enthalpy and density.
		Fluid.Entropy = Entr
		
		'Guess Quality = 0
		Dim Quality As Double
		Dim bubE As String = ""
		status = PSFlash(bubE, vle, Enthalpy, Pres, Quality, Fluid, p4, pIso, p2, p3)
		
		Dim kmw As Double
		kmw = 0.001 * Fluid.molWt
		' Molar enthalpies are divided by molecular weight × 0.001 to put both states on a
		' per-mass basis before they are subtracted.
		h1 = Fluid.Enthalpy / kmw
		
		Dim h2ks As Double
		h2ks = Enth / kmw
		
		' Mass flux from the enthalpy drop, density × sqrt(2Δh), returned negative so that a
		' minimiser finds maximum flux. If the expanded state has a higher enthalpy than the
		' inlet, the square root has no real value.
		HEM_G = - Fluid.density * System.Math.Sqrt(2 * (h2ks - h1))
	End Function
	
	''' <summary>
	''' Minimises HEM_G over pressure in the bracket [a, b] by Brent's method. It takes
	''' golden-section steps of (3 - √5)/2 ≈ 0.382 into the larger sub-interval, and replaces them
	''' with a parabolic step through the three best points when that step is accepted. It needs a
	''' &lt; b. GX, GW and GV hold the best point, the second best and the previous second best,
	''' with their values in ObjX, ObjW and ObjV. The result and XMin are set only on convergence,
	''' so otherwise the return stays 0.
	''' </summary>
	Function MINIMA2(ByVal a As Double, ByVal b As Double, ByVal EPS As Double, ByVal MAXITER As Integer, ByRef XMin As Double, ByRef Fluid As clsPhase, ByVal Entr As Double, ByVal Enth As Double, ByRef iter As Integer, ByVal vle As Integer, ByVal Enthalpy As Integer) As Double
		On Error Resume Next
		Dim Gmm As Double
		Dim Gamma_Renamed As Double
		Dim GV As Double
		Dim GW As Double
		Dim GX As Double
		Dim ObjMin As Double
		Dim D As Double
		Dim E As Double
		Dim Fraction As Double
		Dim ObjW As Double
		Dim ObjX As Double
		Dim ObjV As Double
		Dim TOL1 As Double
		Dim TOL2 As Double
		Dim XM As Double
		Dim P As Double
		Dim q As Double
		Dim r As Double
		
		D = 0
		E = 0
		P = 0
		q = 0
		r = 0
		Fraction = (3 - System.Math.Sqrt(5)) / 2
		' The first trial is 38.2% of the way into the bracket. For example, a = 2 and b = 10 give
		' GX ≈ 5.06.
		GX = a + Fraction * (b - a)
		GW = GX
		GV = GW
		ObjX = HEM_G(vle, Enthalpy, GX, Fluid, Entr, Enth)
		ObjW = ObjX
		ObjV = ObjW
		For iter = 1 To MAXITER
			XM = 0.5 * (a + b)
			' The tolerance is relative to the current point, plus a small absolute floor so that
			' a point at zero pressure still gets a nonzero tolerance.
			TOL1 = EPS * System.Math.Abs(GX) + 0.0000000001
			TOL2 = 2 * TOL1
			' Stops when the bracket around GX has shrunk to about 4 × TOL1. iter is the loop
			' counter and is passed by reference, so on a normal finish without convergence the
			' caller sees MAXITER + 1.
			If System.Math.Abs(GX - XM) <= (TOL2 - 0.5 * (b - a)) Then
				XMin = GX
				ObjMin = ObjX
				Exit For
			End If
			' A parabola is tried only if the step before last was larger than the tolerance.
			' Otherwise P and q are zeroed, which forces the golden-section branch below.
			If System.Math.Abs(E) > TOL1 Then
				'-------------------------------------------------------------------
				'Fit a parabola to the data points
				'-------------------------------------------------------------------
				r = (GX - GW) * (ObjX - ObjV)
				q = (GX - GV) * (ObjX - ObjW)
				P = (GX - GV) * q - (GX - GW) * r
				q = 2 * (q - r)
				If q > 0 Then P = -P
				q = System.Math.Abs(q)
				r = E
				E = D
			Else
				P = 0
				q = 0
			End If
			
			'-------------------------------------------------------------------
			'Check that the parabolic fit lies inside the boundary brackets
			'-------------------------------------------------------------------
			If System.Math.Abs(P) >= System.Math.Abs(0.5 * q * r) Or P <= q * (a - GX) Or P >= q * (b - GX) Then
				'-------------------------------------------------------------------
				'Bad parabolic fit therefore optimise in the largest interval
				'-------------------------------------------------------------------
				If GX >= XM Then
					' The golden-section step moves into whichever side of the midpoint is larger.
					E = a - GX
				Else
					E = b - GX
				End If
				D = Fraction * E
			Else
				'-------------------------------------------------------------------
				'Parabolic fit is OK so move GX (the best point so far) by an amt. D
				'-------------------------------------------------------------------
				D = P / q
				Gmm = GX + D
				' A parabolic point within TOL2 of either end is replaced by a TOL1 step toward
				' the midpoint, which keeps evaluations away from the bracket ends.
				If (Gmm - a) < TOL2 Or (b - Gmm) < TOL2 Then D = System.Math.Sign(XM - GX) * TOL1
			End If
			
			'-------------------------------------------------------------------
			'Function must be no closer than tol1
			'-------------------------------------------------------------------
			If System.Math.Abs(D) >= TOL1 Then
				Gmm = GX + D
			Else
				Gmm = GX + System.Math.Sign(D) * TOL1
			End If
			Gamma_Renamed = HEM_G(vle, Enthalpy, Gmm, Fluid, Entr, Enth)
			
			'-------------------------------------------------------------------
			'Reset the points in the interval for subsequent iterations
			'-------------------------------------------------------------------
			If Gamma_Renamed <= ObjX Then
				'-------------------------------------------------------------------
				'Contract the interval from one end to the other - retain best point
				'-------------------------------------------------------------------
				If Gmm >= GX Then
					a = GX
				Else
					b = GX
				End If
				GV = GW
				ObjV = ObjW
				GW = GX
				ObjW = ObjX
				GX = Gmm
				ObjX = Gamma_Renamed
			Else
				'-------------------------------------------------------------------
				'Contract the interval from one end to the other - retain best point
				'-------------------------------------------------------------------
				If Gmm < GX Then
					a = Gmm
				Else
					b = Gmm
				End If
				'-------------------------------------------------------------------
				'Check the three lowest points while retaining GX as the best
				'-------------------------------------------------------------------
				If Gamma_Renamed <= ObjW Or GW = GX Then
					GV = GW
					ObjV = ObjW
					GW = Gmm
					ObjW = Gamma_Renamed
				ElseIf Gamma_Renamed <= ObjV Or GV = GX Or GV = GW Then 
					GV = Gmm
					ObjV = Gamma_Renamed
				End If
			End If
		Next iter
		
		MINIMA2 = ObjMin
	End Function
	
	
	' Converts a character (code) to an area.
	Function OrificeAreaFromCode(ByRef Code As String) As Double
		Dim v As Double
		
		' Maps an orifice letter or code to its area in square inches; unknown codes give -32767.
		' Matching is on the exact string.
		Select Case Code
			Case "1B"
				v = 0.054
			Case "2B"
				v = 0.096
			Case "3B"
				v = 0.172
			Case "4B"
				v = 0.388
			Case "D"
				v = 0.11
			Case "E"
				v = 0.196
			Case "F"
				v = 0.307
			Case "G"
				v = 0.503
			Case "H"
				v = 0.785
			Case "J"
				v = 1.287
			Case "K"
				v = 1.838
			Case "L"
				v = 2.853
			Case "M"
				v = 3.6
			Case "N"
				v = 4.34
			Case "P"
				v = 6.38
			Case "Q"
				v = 11.05
			Case "R"
				v = 16
			Case "T"
				v = 26
			Case Else
				v = - 32767
		End Select
		
		If v = - 32767 Then
			OrificeAreaFromCode = - 32767
		Else
			' Dividing by 0.00155, the in² per mm², returns mm². For example "D" gives 0.11 /
			' 0.00155 ≈ 70.97 mm².
			OrificeAreaFromCode = v / 0.00155
		End If
		
	End Function
	
	' Tries to match an area to a type of valve
	Function CodeFromOrificeArea(ByRef Area As Double) As String
		Dim r As String
		Dim v As Double
		Dim V2 As Double
		
		' Converts the mm² area back to in², the inverse of OrificeAreaFromCode.
		v = Area * 0.00155
		
		' The match tolerance is 0.01% of the area itself. A value produced by OrificeAreaFromCode
		' round-trips: 70.97 mm² gives 0.110 in² and so "D". Hand-entered areas match only when
		' they are that close.
		V2 = v * 0.0001
		
		If System.Math.Abs(v - 0.054) < V2 Then
			r = "1B"
		ElseIf System.Math.Abs(v - 0.096) < V2 Then 
			r = "2B"
		ElseIf System.Math.Abs(v - 0.172) < V2 Then 
			r = "3B"
		ElseIf System.Math.Abs(v - 0.388) < V2 Then 
			r = "4B"
		ElseIf System.Math.Abs(v - 0.11) < V2 Then 
			r = "D"
		ElseIf System.Math.Abs(v - 0.196) < V2 Then 
			r = "E"
		ElseIf System.Math.Abs(v - 0.307) < V2 Then 
			r = "F"
		ElseIf System.Math.Abs(v - 0.503) < V2 Then 
			r = "G"
		ElseIf System.Math.Abs(v - 0.785) < V2 Then 
			r = "H"
		ElseIf System.Math.Abs(v - 1.287) < V2 Then 
			r = "J"
		ElseIf System.Math.Abs(v - 1.838) < V2 Then 
			r = "K"
		ElseIf System.Math.Abs(v - 2.853) < V2 Then 
			r = "L"
		ElseIf System.Math.Abs(v - 3.6) < V2 Then 
			r = "M"
		ElseIf System.Math.Abs(v - 4.34) < V2 Then 
			r = "N"
		ElseIf System.Math.Abs(v - 6.38) < V2 Then 
			r = "P"
		ElseIf System.Math.Abs(v - 11.05) < V2 Then 
			r = "Q"
		ElseIf System.Math.Abs(v - 16) < V2 Then 
			r = "R"
		ElseIf System.Math.Abs(v - 26) < V2 Then 
			r = "T"
		Else
			' An area matching no listed size gives an empty string.
			r = ""
		End If
		
		CodeFromOrificeArea = r
	End Function
	
	''' <summary>
	''' Recalculates rated flow after the valve's properties change. The method codes are the same
	''' as in RateAllReliefValves, and InitProp is passed on to every rating function.
	''' </summary>
	Public Sub UpdatePsvRatedFlow(ByRef Valve As IUnitOp, ByRef OldValve As IUnitOp, ByRef All As Boolean, Optional ByRef Must As Boolean = False, Optional ByRef InitProp As Boolean = True)
		' Routine to recalculate the rated flow based on changes of the given valve
		' Parameters as for the UpdatePsv routine below...
		
		On Error Resume Next
		Dim SourceData As clsSourceData
		Dim scen As clsScenario
		
		If All Then
			For	Each scen In Scenarios
				SourceData = scen.SourceDataOnKey(OldValve.SourceData.Key)
				
				' The active scenario uses the edited valve's own SourceData, so results land on
				' the object being edited. Other scenarios look up their copy by the old valve's
				' key, which still identifies them.
				If scen Is Scenarios.Active Then
					SourceData = Valve.SourceData
				Else
					SourceData = scen.SourceDataOnKey(OldValve.SourceData.Key)
				End If
				
				' Loop through and update all the other scenarios if flag says so
				If SourceData.LockRatedFlow = 1 Or Must Then
					' check we don't have an area before doing this the first time
					If Not Valve.ValveArea = - 32767 Then
						' Rating needs an orifice area; while ValveArea is -32767 the stored
						' RatedFlow is left as it is.
						If SourceData.SizeMethod = 0 Then
							SourceData.RatedFlow = RatedValveFlowApi1976(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, SourceData, InitProp)
						ElseIf SourceData.SizeMethod = 2 Then 
							SourceData.RatedFlow = RatedValveFlowApi2000(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, SourceData, InitProp)
						ElseIf SourceData.SizeMethod = 3 Then 
							SourceData.RatedFlow = RatedValveFlowAPI351(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, SourceData, InitProp)
						Else
							If Solver.Enthalpy = 0 Then
								SourceData.RatedFlow = RatedValveFlowApi2000(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, SourceData, InitProp)
							Else
								SourceData.RatedFlow = RatedValveFlowHEM(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, SourceData, InitProp)
							End If
						End If
					End If
				End If
			Next scen
		Else
			' ' Update the active scenario only
			If Valve.SourceData.LockRatedFlow = 1 Or Must Then
				' Same area check and method choice as above, for the active scenario's data only.
				If Not Valve.ValveArea = - 32767 Then
					If Valve.SourceData.SizeMethod = 0 Then
						Valve.SourceData.RatedFlow = RatedValveFlowApi1976(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, Valve.SourceData, InitProp)
					ElseIf Valve.SourceData.SizeMethod = 2 Then 
						Valve.SourceData.RatedFlow = RatedValveFlowApi2000(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, Valve.SourceData, InitProp)
					ElseIf Valve.SourceData.SizeMethod = 3 Then 
						Valve.SourceData.RatedFlow = RatedValveFlowAPI351(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, Valve.SourceData, InitProp)
					Else
						If Solver.Enthalpy = 0 Then
							Valve.SourceData.RatedFlow = RatedValveFlowApi2000(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, Valve.SourceData, InitProp)
						Else
							Valve.SourceData.RatedFlow = RatedValveFlowHEM(Valve.MAWP, Valve.ValveType, Valve.ValveCount, Valve.ValveArea, Valve.SourceData, InitProp)
						End If
					End If
				End If
			End If
		End If
	End Sub
	''' <summary>
	''' Recomputes the relieving pressure PresIn from the valve's MAWP, valve count and each
	''' scenario's contingency flag, using the same active-scenario and lock rules as
	''' UpdatePsvRatedFlow.
	''' </summary>
	Public Sub UpdatePsvReliefPressure(ByRef Valve As IUnitOp, ByRef OldValve As IUnitOp, ByRef All As Boolean, Optional ByRef Must As Boolean = False)
		' Inputs: Valve is the property change, this will become the new one
		' OldValve is the old one
		' All = 1 means that the property change was made in the prop browser
		' (All scenarios are updated for property browser changes)
		' Must = 1 means that the value is being forced eg. clicking a checkbox.
		
		On Error Resume Next
		Dim SourceData As clsSourceData
		Dim scen As clsScenario
		
		If All Then
			For	Each scen In Scenarios
				SourceData = scen.SourceDataOnKey(OldValve.SourceData.Key)
				
				' Loop through and update all the other scenarios if flag says so
				If scen Is Scenarios.Active Then
					SourceData = Valve.SourceData
				Else
					SourceData = scen.SourceDataOnKey(OldValve.SourceData.Key)
				End If
				
				' Scenarios whose relieving pressure is not locked keep their PresIn unless Must
				' is set.
				If SourceData.LockReliefPressure = 1 Or Must Then
					SourceData.PresIn = RelievingPressure(Valve.MAWP, Valve.ValveCount, SourceData.Contingency)
				End If
			Next scen
		Else
			If Valve.SourceData.LockReliefPressure = 1 Or Must Then
				Valve.SourceData.PresIn = RelievingPressure(Valve.MAWP, Valve.ValveCount, Valve.SourceData.Contingency)
			End If
		End If
	End Sub
	
	''' <summary>
	''' Recomputes the allowable backpressure PresAllow for a relief valve, using the valve's type
	''' code and its MAWP as set pressure.
	''' </summary>
	Public Sub UpdatePsvMabp(ByRef Valve As IUnitOp, ByRef OldValve As IUnitOp, ByRef All As Boolean, Optional ByRef Must As Boolean = False)
		' Inputs: Valve is the property change, this will become the new one
		' OldValve is the old one
		' All = 1 means that the property change was made in the prop browser
		' (All scenarios are updated for property browser changes)
		' Must = 1 means that the value is being forced eg. clicking a checkbox.
		
		On Error Resume Next
		Dim SourceData As clsSourceData
		Dim scen As clsScenario
		Dim pipe As clsPipe
		
		' Updating the max allowable pressure
		If All Then
			For	Each scen In Scenarios
				SourceData = scen.SourceDataOnKey(OldValve.SourceData.Key)
				
				If scen Is Scenarios.Active Then
					SourceData = Valve.SourceData
				Else
					SourceData = scen.SourceDataOnKey(OldValve.SourceData.Key)
				End If
				
				' Loop through and update all the other valve if flag says so
				If SourceData.LockMABP = 1 Or Must Then
					' ConObject(0) supplies the connected pipe. With a pipe, the wall-stress check
					' runs using its material, internal diameter and thickness at the scenario's
					' outlet temperature.
					pipe = Valve.ConObject(0)
					If Not pipe Is Nothing Then
						SourceData.PresAllow = AllowableBackpressure(Valve.ValveType, Valve.MAWP, Valve.ValveCount, SourceData.Contingency, True, pipe.Material, pipe.Internal, pipe.Thickness, SourceData.TempOut)
					Else
						' Without a pipe, DoPipe is False, so only the valve-type limit applies.
						SourceData.PresAllow = AllowableBackpressure(Valve.ValveType, Valve.MAWP, Valve.ValveCount, SourceData.Contingency, False, 0, 0, 0, 0)
					End If
				End If
			Next scen
		Else
			If Valve.SourceData.LockMABP = 1 Or Must Then
				pipe = Valve.ConObject(0)
				If Not pipe Is Nothing Then
					Valve.SourceData.PresAllow = AllowableBackpressure(Valve.ValveType, Valve.MAWP, Valve.ValveCount, Valve.SourceData.Contingency, True, pipe.Material, pipe.Internal, pipe.Thickness, Valve.SourceData.TempOut)
				Else
					Valve.SourceData.PresAllow = AllowableBackpressure(Valve.ValveType, Valve.MAWP, Valve.ValveCount, Valve.SourceData.Contingency, False, 0, 0, 0, 0)
				End If
			End If
		End If
	End Sub
	
	''' <summary>
	''' Fills PresAllow for a valve object. It always uses type code 3, so the limit is half the
	''' absolute relieving pressure PresIn, reduced by the pipe-stress limit when a pipe with a
	''' positive wall is connected.
	''' </summary>
	Public Sub UpdateVlvMabp(ByRef Valve As IUnitOp, ByRef OldValve As IUnitOp, ByRef All As Boolean, Optional ByRef Must As Boolean = False)
		' Same as above but specific for valves
		' Inputs: Valve is the property change, this will become the new one
		' OldValve is the old one
		' All = 1 means that the property change was made in the prop browser
		' (All scenarios are updated for property browser changes)
		' Must = 1 means that the value is being forced eg. clicking a checkbox.
		
		On Error Resume Next
		Dim SourceData As clsSourceData
		Dim scen As clsScenario
		Dim pipe As clsPipe
		
		' Updating the max allowable pressure
		If All Then
			For	Each scen In Scenarios
				If scen Is Scenarios.Active Then
					SourceData = Valve.SourceData
				Else
					SourceData = scen.SourceDataOnKey(OldValve.SourceData.Key)
				End If
				
				' Loop through and update all the other valve if flag says so
				If SourceData.LockMABP = 1 Or Must Then
					pipe = Valve.ConObject(0)
					If Not pipe Is Nothing Then
						' PresIn stands in as the set pressure here, one valve is assumed and
						' there is no contingency.
						SourceData.PresAllow = AllowableBackpressure(3, SourceData.PresIn, 1, 0, True, pipe.Material, pipe.Internal, pipe.Thickness, SourceData.TempOut)
					Else
						' Passing -32767 as the wall makes the wall > 0 test fail inside
						' AllowableBackpressure, so the result is 0.5 × PresIn.
						SourceData.PresAllow = AllowableBackpressure(3, SourceData.PresIn, 1, 0, True, - 32767, - 32767, - 32767, SourceData.TempOut)
					End If
				End If
			Next scen
		Else
			If Valve.SourceData.LockMABP = 1 Or Must Then
				SourceData = Valve.SourceData
				pipe = Valve.ConObject(0)
				If Not pipe Is Nothing Then
					SourceData.PresAllow = AllowableBackpressure(3, SourceData.PresIn, 1, 0, True, pipe.Material, pipe.Internal, pipe.Thickness, SourceData.TempOut)
				Else
					SourceData.PresAllow = AllowableBackpressure(3, SourceData.PresIn, 1, 0, True, - 32767, - 32767, - 32767, SourceData.TempOut)
				End If
			End If
		End If
	End Sub
	
	''' <summary>
	''' Works back from a given relieving pressure PresIn to the MAWP that would give it, reversing
	''' RelievingPressure for relief valves only. Other item types are left unchanged.
	''' </summary>
	Public Sub CalculateMAWP(ByRef Valve As IUnitOp)
		' Inputs:   Relieving pressure (bara)
		'           ValveCount = Number of valves
		'           Contingency
		'   Output: MAWP = Max allowable working pressure (bara)
		'   Source: API 520 part 1
		'   Note:   Intended to calc the MAWP for PSV sizing
		
		Dim valves As Short
		Dim PS As Double
		Dim PP As Double ''Pressure rise above PS
		If Valve.ItemType = ObjectTypeConstants.objReliefValve Then
			With CType(Valve, clsPsv)
				' Gauge relieving pressure.
				PS = .SourceData.PresIn - Solver.AtmosphericPressure
				valves = .ValveCount
				If .SourceData.Contingency = 0 Then
					' The breakpoints are the RelievingPressure breakpoints after their rise is
					' added. For one valve, 2.068 + 0.2068 = 2.068 × 1.1 = 2.2748, so both
					' formulas agree there. For several valves, 1.9991 lies close to both 1.724 +
					' 0.2757 and 1.724 × 1.16. Example: PS 11 with one valve gives PP 10, the
					' inverse of the RelievingPressure example.
					If valves = 1 And PS < 2.2748 Then
						PP = PS - 0.2068
					ElseIf valves = 1 And PS >= 2.2748 Then 
						PP = PS / 1.1
					ElseIf valves > 1 And PS < 1.9991 Then 
						PP = PS - 0.2757
					Else
						PP = PS / 1.16
					End If
				Else
					' With contingency, the 21% rise is removed by dividing by 1.21.
					PP = PS / 1.21
				End If
				.MAWP = PP + Solver.AtmosphericPressure
			End With
		End If
		
	End Sub
	'----------------------------------------------------------------
	'Purpose:   Calculates normal or extreme backpressure correction factor (Kb).
	'Inputs:    ValveType    = valve type
	'Outputs:   Kb = Backpressure correction factor
	'Source:    API 520 fig in part 1. The curves have been approximated by polynomials.
	'----------------------------------------------------------------
	Private Function BPCF(ByVal SetPres As Double, ByVal ValveType As Short, ByVal ValveCount As Short, ByVal SourceData As clsSourceData, Optional ByVal IsLiquid As Boolean = False, Optional ByVal Year_Renamed As Api520Year = Api520Year.api2000) As Double
		On Error Resume Next
		Dim bp As Double
		Dim SpBackpres As Double
		Dim Sp As Double
		' The backpressure ratio uses PresRate when it is set, otherwise PresAllow.
		If SourceData.PresRate = - 32767 Then
			bp = SourceData.PresAllow
		Else
			bp = SourceData.PresRate
		End If
		
		' Only valve type 0 gets a backpressure correction; types 1 and other codes return 1.
		If ValveType = 0 Then
			
			If SetPres > Solver.AtmosphericPressure Then
				' Gauge backpressure over gauge set pressure, using a fixed standard atmosphere of
				' 1.01325 bar rather than Solver.AtmosphericPressure.
				SpBackpres = (bp - 1.01325) / (SetPres - 1.01325) 'Backpressure / set pressure in bara
				
				' The curves are evaluated no further than a ratio of 0.5.
				If SpBackpres > 0.5 Then
					SpBackpres = 0.5
				End If
				If Not IsLiquid Then
					If Year_Renamed = Api520Year.api2000 Then
						' For vapour under the 2000 method, contingency gives 1. A single valve
						' gives 1 below a ratio of 0.3 and a quartic fit above it; several valves
						' switch at 0.379 to another fit.
						If SourceData.Contingency = 1 Then
							BPCF = 1
						ElseIf ValveCount = 1 Then 
							If SpBackpres < 0.3 Then
								BPCF = 1
							Else
								BPCF = - 28.7237429378843 * SpBackpres ^ 4 + 58.7610422450749 * SpBackpres ^ 3 - 45.254675221444 * SpBackpres ^ 2 + 13.66342436849 * SpBackpres - 0.380508261180746
							End If
						Else
							If SpBackpres < 0.379 Then
								BPCF = 1
							Else
								BPCF = 144.119477199774 * SpBackpres ^ 4 - 262.422547166447 * SpBackpres ^ 3 + 178.612205230005 * SpBackpres ^ 2 - 54.5961727126601 * SpBackpres + 7.34679431606657
							End If
						End If
					Else
						If SourceData.Contingency = 1 Then
							If SpBackpres < 0.3 Then
								BPCF = 1
							Else
								BPCF = 1.105 - 0.35 * SpBackpres
							End If
						Else
							If SpBackpres < 0.3 Then
								BPCF = 1
							Else
								Sp = SpBackpres * 100 'percent
								BPCF = - 0.0000000000167273212820134 * Sp ^ 9 + 0.00000000564937468414795 * Sp ^ 8 + -0.000000839344667175056 * Sp ^ 7 + 0.0000719290776312489 * Sp ^ 6 + -0.00391306592902152 * Sp ^ 5 + 0.139895124548637 * Sp ^ 4 + -3.27860510608768 * Sp ^ 3 + 48.3982651728218 * Sp ^ 2 + -406.146871971339 * Sp + 1464.61640257576
							End If
						End If
					End If
				Else
					' Liquid: 1 below a ratio of 0.16, then linear. For example r = 0.3 gives
					' 1.15777 - 0.2945 ≈ 0.863, and at 0.16 the line gives about 1.0007, which the
					' clamp below brings to 1.
					If SpBackpres < 0.16 Then
						BPCF = 1
					Else
						BPCF = - 0.98177 * SpBackpres + 1.15777
					End If
				End If
			Else
				' A set pressure at or below atmospheric gives a factor of 0, which the callers
				' then use as Kb.
				BPCF = 0
			End If
			
		ElseIf ValveType = 1 Then
			BPCF = 1
		Else
			BPCF = 1
		End If
		
		' Whatever branch ran, the factor is kept within 0 to 1, which also bounds the polynomial
		' fits.
		If BPCF > 1 Then
			BPCF = 1
		ElseIf BPCF < 0 Then 
			BPCF = 0
		End If
	End Function
	
	'----------------------------------------------------------------
	'Purpose:   Determines the difference between the highest and lowest boiling point
	'           component. This feature is used to flag a warning
	'Inputs:    X(comps) is the mole fraction array for comps
	'Outputs:   Diff = difference between the highest and lowest boiling points (K)
	'----------------------------------------------------------------
	Private Function GetBoilingPointRange(ByRef x As clsComposition, ByRef ig() As Boolean) As Double
		On Error Resume Next
		Dim Diff As Double
		Dim Max As Double 'highest bp (k)
		Dim min As Double 'lowest bp (k)
		Dim TempComp As clsComponent
		Dim c As Short
		Dim iter As Short
		c = Components.Count
		'Guard against no components at this point
		If c = 1 Then Diff = 0#
		' Starts from extreme sentinels so that any included component replaces them. x is 1-based
		' while ig is 0-based, hence iter - 1. If no component is present and not ignored, the
		' result is about -2e10, which CheckWideBoilingRange reads as not wide.
		min = 10000000000.0#
		Max = -10000000000.0#
		For iter = 1 To c
			If x(iter) > 0 And Not ig(iter - 1) Then
				TempComp = Components.Item(iter)
				If TempComp.Nbp > Max Then Max = TempComp.Nbp
				If TempComp.Nbp < min Then min = TempComp.Nbp
			End If
		Next iter
		Diff = Max - min
		GetBoilingPointRange = Diff
	End Function
	
	''' <summary>
	''' Classes returned by GetApiCalcType to pick the 2000-method rating path in
	''' RatedValveFlowApi2000; Unsupported is rated like SinglePhase.
	''' </summary>
	Private Enum ApiCalcType
		Unsupported = - 1
		SinglePhase = 0
		D21 = 1
		D22 = 2
		D23 = 3
	End Enum
	
	''' <summary>
	''' Classifies the inlet fluid. It returns SinglePhase for all vapour, D22 for all liquid,
	''' Unsupported when every present component is a flagged gas that stays in the vapour, and D21
	''' otherwise. It also fills ig by reference with the flagged gases actually present, which
	''' RatedValveFlowApi2000 passes to the D23 rating.
	''' </summary>
	Private Function GetApiCalcType(ByRef SourceData As clsSourceData, ByRef ig() As Boolean) As ApiCalcType
		'Find the code number for D21 to D23 as per API 520 Annex of Part 1
		Dim IsSinglePhase As Boolean
		Dim Vap(4) As Double
		Dim d21 As Boolean
		Dim V_W(4) As Double
		Dim hasIg As Boolean
		Dim ML_W(4) As Double
		Dim iter As Short
		Dim ML(4) As Double
		Dim nc As Short
		Dim ObjA(2) As Integer
		Dim pstart As Double
		Dim status As Integer
		Dim Mix(4) As Double
		Dim Tstart As Double
		Dim comp As clsComposition
		Dim KFactor(4) As Double
		
		On Error Resume Next
		
		comp = New clsComposition
		Dim Vf As Double
		comp.Copy(SourceData.Composition)
		
		comp.MassToMoles()
		comp.Normalise()
		nc = Components.Count
		For iter = 1 To nc
			gblFluidComps(iter - 1) = comp(iter)
		Next iter
		
		' Prop3 takes pressure in kPa and temperature in kelvin. The array slots preset to -32767
		' are the same unset marker used throughout this module.
		pstart = SourceData.PresIn * 100 'To kPa
		V_W(0) = - 32767
		Mix(3) = - 32767
		ML_W(3) = - 32767
		Tstart = SourceData.tempincalc + 273.15  'To Kelvin
		
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, pstart, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), V_W(0), ML_W(0), Mix(0), Vap(0), KFactor(0), ML(0), - 32767, PhysPropTol, 0)
		
		' Single phase fluid
		If V_W(0) = 1 Then
			GetApiCalcType = ApiCalcType.SinglePhase
			Exit Function
		End If
		
		If V_W(0) = 0 Then
			GetApiCalcType = ApiCalcType.D22
			Exit Function
		End If
		
		' ig is indexed 1 to component count; slot 0 is unused.
		ig = GetIncondensibleGasesList()
		
		hasIg = False
		nc = Components.Count
		For iter = 1 To nc
			If gblFluidComps(iter - 1) > 0 Then
				If ig(iter) Then
					' A flagged gas stays flagged only if the product of its gblMixedComps entry
					' and V_W(4) is under 0.1% of its feed fraction. Flagged components that are
					' absent or fail that test are cleared.
					If gblMixedComps(iter - 1) * V_W(4) < 0.001 * gblFluidComps(iter - 1) Then
						hasIg = True
					Else
						ig(iter) = False
					End If
				End If
			Else
				ig(iter) = False
			End If
		Next iter
		
		' Any present, unflagged component means the fluid is not gas alone. Without flagged gases
		' the fluid is not treated as single phase either.
		IsSinglePhase = True
		If hasIg Then
			For iter = 1 To nc
				If Not ig(iter) And gblFluidComps(iter - 1) > 0 Then
					IsSinglePhase = False
					Exit For
				End If
			Next iter
		Else
			IsSinglePhase = False
		End If
		
		If IsSinglePhase Then
			GetApiCalcType = ApiCalcType.Unsupported
			Exit Function
		End If
		
		'D21: Non-flashing or flashing single or two-phase flows
		d21 = IsFlashingFlow(SourceData, ig, Vf)
		
		If hasIg And d21 Then
			GetApiCalcType = ApiCalcType.D21
		Else
			GetApiCalcType = ApiCalcType.D21
		End If
	End Function
	
	'   Sources: (1) API 520-1 1976 (9th Ed)
	Public Function RatedValveFlowApi1976(ByRef SetPres As Double, ByRef ValveType As Short, ByRef ValveCount As Short, ByRef ValveArea As Double, ByRef SourceData As clsSourceData, Optional ByRef InitProp As Boolean = True) As Double
		Dim Initialise_Renamed As Boolean
		' Any runtime error jumps to L0, which resumes at the next statement, so the calculation
		' carries on past failed steps.
		On Error GoTo L0
		
		If InitProp Then Initialise_Renamed = modPhysProp.Initialise(False)
		
		' Refreshes the source properties before rating; the flags differ from those used by
		' RatedValveFlowHEM and RatedValveFlowAPI351.
		SourceData.Calculate(False, True, True)
		
		' The 1976 method uses the shared vapour and liquid area calculation, with only the year
		' changing its branches.
		RatedValveFlowApi1976 = RatedValveFlowApi36(SetPres, ValveType, ValveCount, ValveArea, SourceData, Api520Year.api1976)
		
		If InitProp And Initialise_Renamed Then modPhysProp.Terminate()
		Exit Function
		
L0: 
		Resume Next
	End Function
	
	'   Sources: (2) API 520-1 1993 (10th Ed)
	Public Function RatedValveFlowApi1993(ByRef SetPres As Double, ByRef ValveType As Short, ByRef ValveCount As Short, ByRef ValveArea As Double, ByRef SourceData As clsSourceData, Optional ByRef InitProp As Boolean = True) As Double
		Dim Initialise_Renamed As Boolean
		On Error GoTo L0
		
		If InitProp Then Initialise_Renamed = modPhysProp.Initialise(False)
		
		SourceData.Calculate(False, True, True)
		
		' The same as the 1976 wrapper except for the year passed on, which selects the downstream
		' re-flash in RatedValveFlowApi36.
		RatedValveFlowApi1993 = RatedValveFlowApi36(SetPres, ValveType, ValveCount, ValveArea, SourceData, Api520Year.api1993)
		
		If InitProp And Initialise_Renamed Then modPhysProp.Terminate()
		Exit Function
		
L0: 
		Resume Next
	End Function
	
	' API 520-1 2000 edition: selects the calculation by the type of flow
	Public Function RatedValveFlowApi2000(ByRef SetPres As Double, ByRef ValveType As Short, ByRef ValveCount As Short, ByRef ValveArea As Double, ByRef SourceData As clsSourceData, Optional ByRef InitProp As Boolean = True) As Double
		On Error Resume Next
		Dim CalcType As ApiCalcType
		Dim ig() As Boolean
		Dim Initialise_Renamed As Boolean
		
		If InitProp Then Initialise_Renamed = modPhysProp.Initialise(False)
		
		SourceData.Calculate(False, True, True)
		
		' ig is filled by GetApiCalcType and used only by the D23 branch.
		CalcType = GetApiCalcType(SourceData, ig)
		Select Case CalcType
			Case ApiCalcType.Unsupported
				RatedValveFlowApi2000 = RatedValveFlowApi36(SetPres, ValveType, ValveCount, ValveArea, SourceData, Api520Year.api2000)
			Case ApiCalcType.SinglePhase
				RatedValveFlowApi2000 = RatedValveFlowApi36(SetPres, ValveType, ValveCount, ValveArea, SourceData, Api520Year.api2000)
			Case ApiCalcType.D21
				RatedValveFlowApi2000 = RatedValveFlowApiD21(SetPres, ValveType, ValveCount, ValveArea, SourceData)
			Case ApiCalcType.D22
				RatedValveFlowApi2000 = RatedValveFlowApiD22(SetPres, ValveType, ValveCount, ValveArea, SourceData)
			Case ApiCalcType.D23
				RatedValveFlowApi2000 = RatedValveFlowApiD23(SetPres, ValveType, ValveCount, ValveArea, SourceData, ig)
				' When the D23 calculation gives no result (-32767), it falls back to D21.
				If RatedValveFlowApi2000 = - 32767 Then
					RatedValveFlowApi2000 = RatedValveFlowApiD21(SetPres, ValveType, ValveCount, ValveArea, SourceData)
				End If
		End Select
		
		If InitProp And Initialise_Renamed Then modPhysProp.Terminate()
	End Function
	
	'------------------------------------------------------------------------------
	' Rated flow by the 1976/1993 API 520 methods. The vapour and liquid areas
	' per unit flow are combined by the vapour mass fraction; the liquid viscosity
	' correction is iterated.
	'------------------------------------------------------------------------------
	Public Function RatedValveFlowApi36(ByVal SetPres As Double, ByVal ValveType As Short, ByVal ValveCount As Short, ByVal ValveArea As Double, ByRef SourceData As clsSourceData, Optional ByVal Year_Renamed As Api520Year = Api520Year.api2000) As Double
		Dim AreaLiq As Double
		Dim AreaVap As Double
		Dim AreaMix As Double
		Dim pmax As Double
		Dim Cg As Double
		Dim CP As Double
		Dim F2 As Double
		Dim SgLiq As Double
		Dim Kb As Double
		Dim Kc As Double
		Dim Kd As Double
		Dim Kv As Double
		Dim Dia As Double
		Dim iter As Integer
		Dim KFV As Double
		Dim Wt As Double
		Dim Pmax2 As Double
		Dim Pmax2g As Double
		Dim Pc As Double
		Dim P1 As Double
		Dim P1g As Double
		Dim QLiq As Double
		Dim PRatio As Double
		Dim Re As Double
		Dim status As Integer
		Dim Tstart As Double
		Dim UnitFlow As Double
		Dim LiqFlow As Double
		Dim Z As Double
		Dim Critical As Boolean
		Dim TRankine As Double
		Dim VapFrac As Double
		Dim KbLiq As Double
		Dim PreviousFlow As Double
		Dim AreaL As Double
		Dim Phases(4) As clsPhase
		Dim Phases2(4) As clsPhase
		
		On Error Resume Next
		InitPhases(Phases)
		InitPhases(Phases2)
		
		' Inlet pressure in psia and psig; 14.5037626 is psi per bar. Temperature is converted to
		' kelvin, then to Rankine.
		P1 = SourceData.PresIn * 14.5037626 'Psia
		P1g = P1 - Solver.AtmosphericPressure * 14.5037626
		Tstart = SourceData.tempincalc + 273.15 'Convert to kelvin
		TRankine = Tstart * 1.8
		
		' Backpressure: the rated value when set, otherwise the allowable value.
		If SourceData.PresRate = -32767 Then
			pmax = SourceData.PresAllow
		Else
			pmax = SourceData.PresRate
		End If
		
		Pmax2 = pmax * 14.5037626 'To Psia
		Pmax2g = Pmax2 - Solver.AtmosphericPressure * 14.5037626
		
		Dim Gpm As Double
		Dim Kp As Double
		Dim Overpressure As Double
		Dim Vfrac1 As Double
		
		' Get the phases from a PT flash
		Phases(0).Composition.Copy(SourceData.Composition)
		Phases(0).Composition.MassToMoles()
		' PTFlash signals success with -1, so any other status ends with -32767.
		status = PTFlash(Trim(TrimKey(SourceData.itemName)), VleMethod(SourceData), Solver.Enthalpy, SourceData.PresIn, SourceData.tempincalc, Phases(0), Phases(1), Phases(2), Phases(3), Phases(4))
		
		If Not status = -1 Then
			RatedValveFlowApi36 = - 32767
		Else
			status = TransportProperties(SourceData.PresIn, SourceData.tempincalc, Phases(0), Phases(1), Phases(2), Phases(3), Phases(4))
			
			If Not status = -1 Then
				RatedValveFlowApi36 = - 32767
			Else
				' Mass vapour fraction from the molar fractions and molecular weights of phase 1
				' (vapour) and phase 0 (overall).
				VapFrac = (Phases(1).MolWt * Phases(1).Fraction) / (Phases(0).MolWt * Phases(0).Fraction) 'Vapour mass fraction
				CP = (Phases(1).HeatCap * 0.238845897) / Phases(1).MolWt 'Gas heat capacity at constant pressure in btu/lb.R
				' k = Cp/(Cp - R) with a molar Cp in J/mol·K and R = 8.314.
				KFV = Phases(1).HeatCap / (Phases(1).HeatCap - 8.314) 'Ratio of specific heats
				' Critical flow pressure. For example k = 1.4 gives (2/2.4)^3.5 ≈ 0.528 of P1.
				Pc = P1 * ((2 / (KFV + 1)) ^ (KFV / (KFV - 1))) 'Critical pressure
				Wt = Phases(1).MolWt
				Z = SourceData.PresIn * Wt / (0.08314 * Tstart * Phases(1).density)
				' Gas flow coefficient. For k = 1.4, (0.8333)^6 ≈ 0.335; times 1.4 and
				' square-rooted that is ≈ 0.685, so Cg ≈ 356.
				Cg = 520 * System.Math.Sqrt(KFV * (2 / (KFV + 1)) ^ ((KFV + 1) / (KFV - 1)))
				Critical = False
				' Flow is critical when the backpressure does not exceed the critical pressure.
				If Pmax2 <= Pc Then Critical = True
				SgLiq = Phases(4).density / 1000
				
				If Year_Renamed = Api520Year.api1976 Then
					Phases2(0).Enthalpy = Phases(0).Enthalpy
					Phases2(0).Composition.Copy(SourceData.Composition)
					Phases2(0).Composition.MassToMoles()
					status = PHFlash(Trim(TrimKey(SourceData.itemName)), VleMethod(SourceData), Solver.Enthalpy, pmax, Vfrac1, Phases2(0), Phases2(1), Phases2(2), Phases2(3), Phases2(4), -32767)
					
					' An isenthalpic flash to the backpressure that yields more vapour than the
					' inlet means the flow flashes, which the 1976 method only reports as a
					' message.
					If Phases2(1).Fraction > Phases(1).Fraction Then
						Call MessageUpdate(0, "Sizing", "API (1976) Should Not Be used For Flashing Two Phase Flow (" & Trim(TrimKey(SourceData.itemName)) & ")")
					End If
				End If
				
				If Year_Renamed = Api520Year.api1993 Then
					Phases2(0).Enthalpy = Phases(0).Enthalpy
					Phases2(0).Composition.Copy(SourceData.Composition)
					Phases2(0).Composition.MassToMoles()
					status = PHFlash(Trim(TrimKey(SourceData.itemName)), VleMethod(SourceData), Solver.Enthalpy, pmax, Vfrac1, Phases2(0), Phases2(1), Phases2(2), Phases2(3), Phases2(4), -32767)
					If Phases2(1).Fraction > 0 Then
						CP = Phases2(1).HeatCap * 0.238845897 / Phases2(1).MolWt
						KFV = Phases2(1).HeatCap / (Phases2(1).HeatCap - 8.314)
						' Pc here is in bar because PresIn is, since it feeds a flash whose
						' pressure is in bar. It is recomputed in psia below.
						Pc = SourceData.PresIn * ((2 / (KFV + 1)) ^ (KFV / (KFV - 1)))
						status = PHFlash(Trim(TrimKey(SourceData.itemName)), VleMethod(SourceData), Solver.Enthalpy, Pc, Vfrac1, Phases2(0), Phases2(1), Phases2(2), Phases2(3), Phases2(4), -32767)
						' When flashing to the critical pressure makes more vapour than at the
						' inlet, the vapour fraction, k, Pc, Cg and the critical test take the
						' downstream vapour's values. Z still uses the inlet vapour density.
						If Phases2(1).Fraction > Phases(1).Fraction Then
							VapFrac = Phases2(1).MolWt * Phases2(1).Fraction / (Phases2(0).MolWt * Phases2(0).Fraction)
							CP = Phases2(1).HeatCap * 0.238845897 / Phases2(1).MolWt
							KFV = Phases2(1).HeatCap / (Phases2(1).HeatCap - 8.314)
							Pc = P1 * ((2 / (KFV + 1)) ^ (KFV / (KFV - 1)))
							Wt = Phases2(1).MolWt
							Z = SourceData.PresIn * Wt / (0.08314 * Tstart * Phases(1).density)
							Cg = 520 * System.Math.Sqrt(KFV * (2 / (KFV + 1)) ^ ((KFV + 1) / (KFV - 1)))
							Critical = False
							If Pmax2 <= Pc Then Critical = True
							SgLiq = Phases(4).density / 1000
						End If
					End If
				End If
				
				' No forward pressure difference means no flow can be rated.
				If Pmax2 >= P1 Then
					RatedValveFlowApi36 = - 32767
				Else
					' Areas are computed per unit flow, so the installed area divided by the mixed
					' area gives the flow directly. Up to 10 passes allow the liquid viscosity
					' factor Kv to settle.
					For iter = 1 To 10
						'Vapour area per unit flow
						If Phases(1).Fraction > 0 Then
							UnitFlow = 1
							If Critical Or ValveType = 0 Then
								If SourceData.KbUser = -32767 Then
									Kb = BPCF(SetPres, ValveType, ValveCount, SourceData, False, Year_Renamed)
								Else
									Kb = SourceData.KbUser
								End If
								Kc = 1
								Kd = 0.975
								AreaVap = UnitFlow / (Cg * Kd * P1 * Kb) * System.Math.Sqrt(TRankine * Z / Wt)
							Else
								' Subcritical vapour flow uses the F2 coefficient built from the
								' pressure ratio r = P2/P1.
								PRatio = Pmax2 / P1
								F2 = System.Math.Sqrt(KFV / (KFV - 1) * PRatio ^ (2 / KFV) * (1 - PRatio ^ ((KFV - 1) / KFV)) / (1 - PRatio))
								Kc = 1
								Kd = 0.975
								AreaVap = UnitFlow / (735 * F2 * Kd * Kc) * System.Math.Sqrt(Z * TRankine / (Wt * P1 * (P1 - Pmax2)))
							End If
						Else
							AreaVap = 0
						End If
						
						'Liquid area per unit flow
						If Phases(1).Fraction < 1 Then
							UnitFlow = 1
							' Volumetric flow of liquid for one unit of mass flow, with the fixed
							' factors giving the units the formula uses.
							QLiq = UnitFlow / 2.2046 / Phases(4).density * 4.40287
							If SourceData.KbUser = -32767 Then
								KbLiq = BPCF(SetPres, ValveType, ValveCount, SourceData, True, Api520Year.api2000)
							Else
								KbLiq = SourceData.KbUser
							End If
							Kc = 1
							Kd = 0.62
							' Kv starts at 1 on the first pass and keeps the value from the
							' viscosity correction after that.
							If iter = 1 Then Kv = 1
							' Overpressure in percent of gauge set pressure. Example: PresIn
							' 12.01325, set 11.01325 and atmospheric 1.01325 give 10%, and
							' KpCalc(10) ≈ 0.61.
							Overpressure = ((SourceData.PresIn - Solver.AtmosphericPressure) / (SetPres - Solver.AtmosphericPressure) - 1) * 100
							Kp = KpCalc(Overpressure)
							AreaLiq = QLiq / (38 * Kd * KbLiq * Kc * Kv * Kp) * System.Math.Sqrt(SgLiq / (P1g - Pmax2g))
						Else
							AreaLiq = 0
						End If
						
						' Areas per unit flow are combined by mass fraction of vapour and liquid.
						AreaMix = VapFrac * AreaVap + (1 - VapFrac) * AreaLiq
						' ValveArea × 0.00155 turns mm² into in². The area over area-per-lb/h
						' gives lb/h, and dividing by 2.2046 gives kg/h.
						RatedValveFlowApi36 = ValveCount * ValveArea * 0.00155 / AreaMix / 2.2046
						
						' No liquid means no viscosity correction, so one pass is final. Otherwise
						' the loop stops when successive flows differ by less than 0.1.
						If AreaLiq = 0 Then Exit For
						If iter > 1 And System.Math.Abs(PreviousFlow - RatedValveFlowApi36) < 0.1 Then Exit For
						PreviousFlow = RatedValveFlowApi36
						
						'Viscosity correction
						If Not AreaLiq = 0 Then
							LiqFlow = RatedValveFlowApi36 * (1 - VapFrac)
							' The liquid's share of the installed area is in proportion to its
							' area per unit flow, and Re is computed on that share.
							AreaL = ValveArea * ValveCount * AreaLiq / (AreaLiq + AreaVap)
							Dia = System.Math.Sqrt(4 * AreaL / 3.141592654)
							Gpm = LiqFlow / 60 / Phases(4).density * 1000
							Re = Gpm * 18800 * SgLiq / (Phases(4).Viscosity * System.Math.Sqrt(AreaL))
							Kv = KvCalc(Re)
							If Kv < 0.29 Then Kv = 0.29
							If Kv > 1 Then Kv = 1
							' If viscosity has no effect on the first pass, the first result
							' already stands.
							If iter = 1 And Kv = 1 Then Exit For
						End If
					Next iter
				End If
			End If
		End If
	End Function
	
	' Rated flow for two-phase flow with incondensible gases by the omega method (API 520 part 1, D.2.3)
	Private Function RatedValveFlowApiD23(ByVal SetPres As Double, ByVal ValveType As Short, ByVal ValveCount As Short, ByVal ValveArea As Double, ByRef SourceData As clsSourceData, ByRef ig() As Boolean) As Double
		Dim AreaIn2 As Double
		Dim HeatCap(4) As Double
		Dim PressRatio As Double
		Dim CritRatio As Double
		Dim VapFrac(4) As Double
		Dim MassFlux As Double
		Dim Enth(4) As Double
		Dim Entr(4) As Double
		Dim MolVol(4) As Double
		Dim Mw(4) As Double
		Dim ObjA(2) As Integer
		Dim iter As Short
		Dim nc As Short
		Dim Kb As Double
		Dim Kc As Double
		Dim Kd As Double
		Dim Omega As Double
		Dim P0 As Double
		Dim P9 As Double
		Dim Pa As Double
		Dim pstart As Double
		Dim Tstart As Double
		Dim Entr0 As Double
		Dim SpVol0 As Double
		Dim SpVol9 As Double
		Dim status As Integer
		Dim comp As clsComposition
		Dim pmax As Double
		
		On Error Resume Next
		' Starts as -32767 so that every early Exit Function reports no result.
		RatedValveFlowApiD23 = -32767
		
		If SourceData.PresRate = -32767 Then
			pmax = SourceData.PresAllow
		Else
			pmax = SourceData.PresRate
		End If
		
		comp = New clsComposition
		comp.Copy(SourceData.Composition)
		comp.MassToMoles()
		nc = Components.Count
		For iter = 1 To nc
			gblFluidComps(iter - 1) = comp(iter)
		Next iter
		
		'Inlet (PT flash)
		pstart = SourceData.PresIn * 100 'To kPa
		VapFrac(0) = -32767
		Entr(3) = -32767
		Enth(3) = -32767
		Tstart = SourceData.tempincalc + 273.15
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, pstart, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 0)
		' A failed flash, or a missing mixture volume or entropy, ends with no result.
		If status <> 0 Or MolVol(3) = -32767 Or Entr(3) = -32767 Then Exit Function
		SpVol0 = MolVol(3) / Mw(3) / 0.0624297 'ft3/lb
		Entr0 = Entr(3)
		
		'Isentropic flash at 90% of the relieving pressure
		P9 = 0.9 * SourceData.PresIn * 100
		VapFrac(0) = -32767
		' Holding the inlet entropy and leaving temperature unknown makes this an isentropic flash
		' to 90% of the relieving pressure.
		Entr(3) = Entr0
		Enth(3) = -32767
		Tstart = -32767
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, P9, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 0)
		If status <> 0 Or MolVol(3) = -32767 Then Exit Function
		SpVol9 = MolVol(3) / Mw(3) / 0.0624297
		
		' Omega from the volume change over a 10% pressure drop. For example, v9/v0 = 1.1 gives
		' Omega = 0.9.
		Omega = 9 * (SpVol9 / SpVol0 - 1)
		P0 = SourceData.PresIn * 14.5037626 'psia
		Pa = pmax * 14.5037626
		' A positive Omega and a backpressure below inlet are required; otherwise no result.
		If Not Omega > 0 Or Not Pa < P0 Then Exit Function
		CritRatio = CPR(Omega)
		If CritRatio = -32767 Then Exit Function
		
		PressRatio = Pa / P0
		' Choked when the critical pressure CritRatio × P0 lies above the backpressure; the
		' critical-flow flux is used then. Otherwise the flux at the actual pressure ratio is
		' used.
		If CritRatio * P0 > Pa Then
			MassFlux = 68.09 * CritRatio * System.Math.Sqrt(P0 / (SpVol0 * Omega))
		Else
			MassFlux = 68.09 * System.Math.Sqrt(-2 * (Omega * System.Math.Log(PressRatio) + (Omega - 1) * (1 - PressRatio))) / (Omega * (1 / PressRatio - 1) + 1) * System.Math.Sqrt(P0 / SpVol0)
		End If
		
		' 645.16 mm² per in² gives the installed area in in².
		AreaIn2 = ValveCount * ValveArea / 645.16
		If SourceData.KbUser = -32767 Then
			Kb = BPCF(SetPres, ValveType, ValveCount, SourceData, False, Api520Year.api2000)
		Else
			Kb = SourceData.KbUser
		End If
		Kc = 1
		Kd = SourceData.HemCd
		' Combines flux, area, the two-phase coefficient HemCd and Kb, then applies the fixed
		' factors before dividing by 2.2046 for kg.
		RatedValveFlowApiD23 = MassFlux * AreaIn2 * Kd * Kb * Kc / 0.04 / 2.2046
	End Function
	
	' Rated flow for two-phase flow by the omega method (API 520 part 1, D.2.1)
	Private Function RatedValveFlowApiD21(ByVal SetPres As Double, ByVal ValveType As Short, ByVal ValveCount As Short, ByVal ValveArea As Double, ByRef SourceData As clsSourceData) As Double
		Dim AreaIn2 As Double
		Dim HeatCap(4) As Double
		Dim CpVap As Double
		Dim CpLiq As Double
		Dim PressRatio As Double
		Dim CritRatio As Double
		Dim VapFrac(4) As Double
		Dim MassFlux As Double
		Dim Enth(4) As Double
		Dim DeltaHvl As Double
		Dim iter As Short
		Dim Choked As Boolean
		Dim FarFromCritical As Boolean
		Dim Flashing As Boolean
		Dim IsPure As Boolean
		Dim WideBoiling As Boolean
		Dim KRatio As Double
		Dim Kb As Double
		Dim Kc As Double
		Dim Kd As Double
		Dim Mw(4) As Double
		Dim nc As Short
		Dim Omega As Double
		Dim P0 As Double
		Dim P9 As Double
		Dim Pa As Double
		Dim Pcrit As Double
		Dim ObjA(2) As Integer
		Dim pstart As Double
		Dim Vf0 As Double
		Dim status As Integer
		Dim Entr(4) As Double
		Dim TRankine As Double
		Dim Tstart As Double
		Dim SpVolMix As Double
		Dim SpVol9 As Double
		Dim DeltaVvl As Double
		Dim MolVol(4) As Double
		
		On Error Resume Next
		Dim SpVolVap As Double
		Dim comp As clsComposition
		Dim MassVapFrac As Double
		Dim pmax As Double
		
		' Uses the rated backpressure when set, otherwise the allowable one.
		If SourceData.PresRate = -32767 Then
			pmax = SourceData.PresAllow
		Else
			pmax = SourceData.PresRate
		End If
		
		comp = New clsComposition
		comp.Copy(SourceData.Composition)
		comp.MassToMoles()
		nc = Components.Count
		For iter = 1 To nc
			gblFluidComps(iter - 1) = comp(iter)
		Next iter
		
		pstart = SourceData.PresIn * 100 'To kPa
		VapFrac(0) = -32767
		Entr(3) = -32767
		Enth(3) = -32767
		Tstart = SourceData.tempincalc + 273.15
		' A PT flash at inlet conditions. Going by the variables it feeds, slots 0 and 4 of the
		' arrays are read as vapour and liquid and slot 3 as the mixture.
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, pstart, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 0)
		If status <> 0 Then
			RatedValveFlowApiD21 = -32767
			Exit Function
		End If
		
		Vf0 = VapFrac(0)
		If MolVol(0) = -32767 Or MolVol(4) = -32767 Then
			RatedValveFlowApiD21 = -32767
			Exit Function
		End If
		' Vapour-minus-liquid specific volume and enthalpy differences, converted to ft³/lb and
		' Btu/lb; used only by the heat-of-vaporisation term of Omega.
		DeltaVvl = (MolVol(0) / Mw(0) - MolVol(4) / Mw(4)) / 0.0624297
		
		If Enth(0) = -32767 Or Enth(4) = -32767 Then
			RatedValveFlowApiD21 = -32767
			Exit Function
		End If
		DeltaHvl = (Enth(0) / Mw(0) - Enth(4) / Mw(4)) * 0.429922614
		
		CpVap = HeatCap(0) * 0.238845897 / Mw(0)
		KRatio = HeatCap(0) / (HeatCap(0) - 8.314)
		CpLiq = HeatCap(4) * 0.238845897 / Mw(4)
		SpVolVap = MolVol(0) / Mw(0) / 0.0624297
		SpVolMix = MolVol(3) / Mw(3) / 0.0624297
		P0 = SourceData.PresIn * 14.5037626
		TRankine = (SourceData.tempincalc + 273.15) * 1.8
		' The mass vapour fraction is taken from the inlet flash before the next flash overwrites
		' the arrays.
		MassVapFrac = VapFrac(0) * Mw(0) / (VapFrac(3) * Mw(3))
		
		'Flash at the backpressure
		pstart = pmax * 100
		' A flash at the backpressure with temperature unknown. Entr is not reset first, so it
		' carries what the inlet flash left in it.
		VapFrac(0) = -32767
		Enth(3) = -32767
		Tstart = -32767
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, pstart, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 0)
		If status <> 0 Then
			RatedValveFlowApiD21 = -32767
			Exit Function
		End If
		
		Flashing = False
		' The flow counts as flashing when the vapour fraction at the backpressure exceeds the
		' inlet value.
		If VapFrac(0) > Vf0 Then Flashing = True
		
		IsPure = CheckPure(comp)
		WideBoiling = CheckWideBoilingRange(comp, Nothing)
		FarFromCritical = CheckFarFromCritical(comp, SourceData.PresIn, SourceData.tempincalc)
		
		If Not Flashing Then
			' Non-flashing flow uses only the vapour compressibility term.
			Omega = MassVapFrac * SpVolVap / (SpVolMix * KRatio)
		Else
			' And binds tighter than Or, so this reads WideBoiling Or (IsPure And Not
			' FarFromCritical). Either case takes Omega from a 90% pressure flash.
			If WideBoiling Or IsPure And Not FarFromCritical Then
				'Flash at 90% of the relieving pressure
				P9 = 0.9 * SourceData.PresIn * 100
				VapFrac(0) = -32767
				Enth(3) = -32767
				Tstart = -32767
				status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, P9, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 0)
				If status <> 0 Then
					RatedValveFlowApiD21 = -32767
					Exit Function
				End If
				SpVol9 = MolVol(3) / (Mw(3) * 0.0624297)
				Omega = 9 * (SpVol9 / SpVolMix - 1)
			Else
				' The remaining flashing cases add a term built from liquid heat capacity,
				' temperature and the ratio of the volume change to the enthalpy change of
				' vaporisation.
				Omega = MassVapFrac * SpVolVap / (SpVolMix * KRatio) + 0.185 * CpLiq * TRankine * P0 / SpVolMix * (DeltaVvl / DeltaHvl) ^ 2
			End If
		End If
		
		Choked = False
		Pa = pmax * 14.5037626
		PressRatio = Pa / P0
		CritRatio = CPR(Omega)
		Pcrit = CritRatio * P0
		' CPR returns -32767 when it fails, which makes Pcrit strongly negative and so the flow is
		' treated as not choked.
		If Pcrit > Pa Then Choked = True
		
		If Choked Then
			MassFlux = 68.09 * CritRatio * System.Math.Sqrt(P0 / (SpVolMix * Omega))
		Else
			MassFlux = 68.09 * System.Math.Sqrt(-2 * (Omega * System.Math.Log(PressRatio) + (Omega - 1) * (1 - PressRatio))) / (Omega * (1 / PressRatio - 1) + 1) * System.Math.Sqrt(P0 / SpVolMix)
		End If
		
		AreaIn2 = ValveCount * ValveArea / 645.16
		If SourceData.KbUser = -32767 Then
			Kb = BPCF(SetPres, ValveType, ValveCount, SourceData, False, Api520Year.api2000)
		Else
			Kb = SourceData.KbUser
		End If
		Kc = 1
		Kd = SourceData.HemCd
		RatedValveFlowApiD21 = MassFlux * AreaIn2 * Kd * Kb * Kc / 0.04 / 2.2046
	End Function
	
	' Rated flow for a fluid entering as liquid (subcooled or saturated) by the omega method
	Private Function RatedValveFlowApiD22(ByVal SetPres As Double, ByVal ValveType As Short, ByVal ValveCount As Short, ByVal ValveArea As Double, ByRef SourceData As clsSourceData) As Double
		Dim AreaIn2 As Double
		Dim HeatCap(4) As Double
		Dim CpLiq As Double
		Dim EffRatio As Double
		Dim PressRatio As Double
		Dim CritRatio As Double
		Dim SatRatio As Double
		Dim TransRatio As Double
		Dim VapFrac(4) As Double
		Dim MassFlux As Double
		Dim Enth(4) As Double
		Dim DeltaHvl As Double
		Dim iter As Short
		Dim Choked As Boolean
		Dim FarFromCritical As Boolean
		Dim LowSubcooling As Double
		Dim IsPure As Boolean
		Dim WideBoiling As Boolean
		Dim Kb As Double
		Dim Kc As Double
		Dim Kd As Double
		Dim Mw(4) As Double
		Dim nc As Short
		Dim Omega As Double
		Dim P0 As Double
		Dim P9 As Double
		Dim Pa As Double
		Dim Pcrit As Double
		Dim ObjA(2) As Integer
		Dim pstart As Double
		Dim Psat As Double
		Dim Gpm As Double
		Dim status As Integer
		Dim RhoLiq9 As Double
		Dim RhoLiq As Double
		Dim Entr(4) As Double
		Dim TRankine As Double
		Dim T9 As Double
		Dim Tstart As Double
		Dim DeltaVvl As Double
		Dim MolVol(4) As Double
		
		On Error Resume Next
		Dim comp As clsComposition
		Dim pmax As Double
		
		If SourceData.PresRate = -32767 Then
			pmax = SourceData.PresAllow
		Else
			pmax = SourceData.PresRate
		End If
		
		comp = New clsComposition
		comp.Copy(SourceData.Composition)
		comp.MassToMoles()
		nc = Components.Count
		For iter = 1 To nc
			gblFluidComps(iter - 1) = comp(iter)
		Next iter
		
		pstart = SourceData.PresIn * 100 'To kPa
		VapFrac(0) = -32767
		Entr(3) = -32767
		Enth(3) = -32767
		Tstart = SourceData.tempincalc + 273.15
		' The last Prop3 argument is 1 here, where the other omega routines pass 0.
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, pstart, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 1)
		If status <> 0 Then
			RatedValveFlowApiD22 = -32767
			Exit Function
		End If
		
		' Liquid density in lb/ft³ and liquid Cp in Btu/lb·R from the liquid slot.
		RhoLiq = Mw(4) / MolVol(4) * 0.0624297 'lb/ft3
		CpLiq = HeatCap(4) / Mw(4) * 0.238845897
		
		IsPure = False
		' Pure means one component above 0.999999 mole fraction.
		For iter = 1 To nc
			If comp(iter) > 0.999999 Then IsPure = True
		Next iter
		WideBoiling = CheckWideBoilingRange(comp, Nothing)
		FarFromCritical = CheckFarFromCritical(comp, SourceData.PresIn, SourceData.tempincalc)
		
		'Bubble point at the inlet temperature
		pstart = -32767
		' A tiny vapour fraction with an unknown pressure asks for the bubble-point pressure at
		' the inlet temperature. It returns in pstart in kPa.
		VapFrac(0) = 0.000001
		Entr(3) = -32767
		Enth(3) = -32767
		Tstart = SourceData.tempincalc + 273.15
		For iter = 1 To nc
			gblFluidComps(iter - 1) = comp(iter)
		Next iter
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, pstart, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 1)
		If status <> 0 Then
			RatedValveFlowApiD22 = -32767
			Exit Function
		End If
		
		' 0.145037626 converts kPa to psia.
		Psat = pstart * 0.145037626 'psia
		' A narrow-boiling or pure fluid far from its critical point gets Omega from saturated
		' properties. Otherwise Omega comes from an isentropic flash.
		If (Not WideBoiling Or IsPure) And FarFromCritical Then
			TRankine = (SourceData.tempincalc + 273.15) * 1.8
			DeltaVvl = (MolVol(0) / Mw(0) - MolVol(4) / Mw(4)) / 0.0624297
			DeltaHvl = (Enth(0) / Mw(0) - Enth(4) / Mw(4)) * 0.429922614
			Omega = 0.185 * RhoLiq * CpLiq * TRankine * Psat * (DeltaVvl / DeltaHvl) ^ 2
		Else
			'Isentropic flash to 90% of the saturation pressure
			P9 = 0.9 * Psat / 0.145037626
			VapFrac(0) = -32767
			' The inlet entropy with temperature unknown makes the flash to 90% of saturation
			' pressure isentropic. The density ratio then gives Omega = 9(ρ/ρ9 - 1).
			Entr(3) = SourceData.Entropy
			Enth(3) = -32767
			T9 = -32767
			For iter = 1 To nc
				gblFluidComps(iter - 1) = comp(iter)
			Next iter
			status = Prop3(VleMethod(SourceData), Solver.Enthalpy, T9, P9, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 0)
			RhoLiq9 = Mw(3) / MolVol(3) * 0.0624297
			Omega = 9 * (RhoLiq / RhoLiq9 - 1)
		End If
		
		' The transition ratio separates low from high subcooling. For example Omega = 0.5 gives
		' 0.5, so Psat above half of P0 is low subcooling.
		TransRatio = 2 * Omega / (1 + 2 * Omega)
		P0 = SourceData.PresIn * 14.5037626
		LowSubcooling = 0
		If Psat > TransRatio * P0 Then LowSubcooling = -1
		
		Choked = False
		Pa = pmax * 14.5037626
		PressRatio = Pa / P0
		' With low subcooling, flashing starts before the throat and the critical ratio comes from
		' the fitted CPRSCLOW. With high subcooling, flow chokes only when Psat exceeds the
		' backpressure.
		If LowSubcooling = -1 Then
			SatRatio = Psat / P0
			CritRatio = CPRSCLOW(Omega, SatRatio)
			Pcrit = CritRatio * P0
			If Pcrit > Pa Then Choked = True
		Else
			If Psat > Pa Then Choked = True
		End If
		
		If LowSubcooling = -1 Then
			If Choked Then
				EffRatio = CritRatio
			Else
				EffRatio = PressRatio
			End If
			' With low subcooling, the flux is evaluated at the critical ratio when choked and at
			' the actual pressure ratio otherwise.
			MassFlux = 68.09 * System.Math.Sqrt(2 * (1 - SatRatio) + 2 * (Omega * SatRatio * System.Math.Log(SatRatio / EffRatio) - (Omega - 1) * (SatRatio - EffRatio))) * System.Math.Sqrt(P0 * RhoLiq) / (Omega * (SatRatio / EffRatio - 1) + 1)
		Else
			If Choked Then
				' With high subcooling, the flux is liquid-only across P0 - Psat when choked and
				' across P0 - Pa otherwise.
				MassFlux = 96.3 * System.Math.Sqrt(RhoLiq * (P0 - Psat))
			Else
				MassFlux = 96.3 * System.Math.Sqrt(RhoLiq * (P0 - Pa))
			End If
		End If
		
		AreaIn2 = ValveCount * ValveArea / 645.16
		If SourceData.KbUser = -32767 Then
			Kb = BPCF(SetPres, ValveType, ValveCount, SourceData, True, Api520Year.api2000)
		Else
			Kb = SourceData.KbUser
		End If
		Kc = 1
		' Inlet pressure clearly above saturation is treated as liquid for the discharge
		' coefficient.
		If P0 - Psat > 0.00001 * Psat Then
			Kd = SourceData.HemCdLiq
		Else
			Kd = SourceData.HemCd
		End If
		' The flux is turned into gallons per minute and then back into mass through the liquid
		' density, ending in kg.
		Gpm = MassFlux * AreaIn2 * Kd * Kb * Kc / (0.3208 * RhoLiq)
		RatedValveFlowApiD22 = Gpm * RhoLiq * 8.020286 / 2.2046
	End Function
	
	' Critical pressure ratio for the omega method (Newton iteration)
	Private Function CPR(ByVal Omega As Double) As Double
		
		On Error Resume Next
		Dim cpg As Double
		Dim Fg As Double
		Dim iter As Short
		Dim Iterstatus As Boolean
		Dim g As Double
		' Stays -32767 unless the Newton iteration below converges.
		CPR = -32767
		g = 0.6
		
		Iterstatus = False
		For iter = 1 To 25
			' Fg is the critical-ratio equation in g for the given Omega, and cpg is first its
			' derivative, then the Newton update. The iteration starts at g = 0.6.
			Fg = g ^ 2 + (Omega ^ 2 - 2 * Omega) * (1 - g) ^ 2 + 2 * Omega ^ 2 * System.Math.Log(g) + 2 * Omega ^ 2 * (1 - g)
			cpg = 2 * g * (1 + Omega ^ 2 - 2 * Omega) + (4 * Omega - 4 * Omega ^ 2) + 2 * Omega ^ 2 / g
			cpg = g - Fg / cpg
			' Converged when a step moves g by less than 0.0001; 25 steps without that give
			' -32767.
			If System.Math.Abs(cpg - g) < 0.0001 Then
				Iterstatus = True
				Exit For
			End If
			g = cpg
		Next iter
		
		If Iterstatus Then
			CPR = cpg
		Else
			CPR = -32767
		End If
	End Function
	
	Function CPRSCLOW(ByVal Omega As Double, ByVal SPR As Double) As Double
		
		On Error Resume Next
		Dim cpg As Double
		
		' A fitted polynomial in Omega and the saturation pressure ratio SPR.
		cpg = 136.77213473775 + 7.31258191857662 * Omega _
		+ -453.254430038981 * SPR _
		+ 0.00156809369262468 * Omega ^ 2 _
		+ 499.380287039532 * SPR ^ 2 _
		+ -14.6094997995992 * Omega * SPR _
		+ 0.00000778189054226064 * Omega ^ 3 _
		+ -182.218400887314 * SPR ^ 3 _
		+ 7.31649715002325 * Omega * SPR ^ 2 _
		+ -0.00223168320781303 * Omega ^ 2 * SPR
		
		' The fit is passed through MinOf2 with 1.
		CPRSCLOW = MinOf2(cpg, 1)
		
	End Function
	
	
	Private Function GetIncondensibleGasesList() As Boolean()
		On Error Resume Next
		Dim c As Short
		Dim i As Short
		Dim ig() As Boolean
		
		i = Components.Count
		' ReDim ig(i) gives slots 0 to i; only 1 to i are set, matching 1-based component
		' positions.
		ReDim ig(i)
		
		For c = 1 To i
			' Components are flagged by their numeric ID; every other ID is left unflagged.
			Select Case CShort(Components.Item(c).ID)
				Case 58
					ig(c) = True ''Nitric oxide
				Case 59
					ig(c) = True ''Nitrous oxide
				Case 57
					ig(c) = True ''Hydrogen
				Case 53
					ig(c) = True ''C1
				Case 52
					ig(c) = True ''Nitrogen
				Case 54
					ig(c) = True ''C2
				Case Else
					ig(c) = False
			End Select
		Next c
		
		GetIncondensibleGasesList = ig
	End Function
	
	Private Function IsFlashingFlow(ByRef SourceData As clsSourceData, ByRef IGases() As Boolean, ByRef Vf As Double) As Boolean
		Dim Vap(4) As Double
		Dim KFactor(4) As Double
		Dim ML_W(4) As Double
		Dim iter As Short
		Dim ML(4) As Double
		Dim nc As Short
		Dim ObjA(2) As Integer
		Dim pstart As Double
		Dim status As Integer
		Dim Mix(4) As Double
		Dim Tstart As Double
		Dim comp As clsComposition
		Dim Liq(4) As Double
		Dim vapw(0) As Double
		Dim liqw(0) As Double
		
		On Error Resume Next
		IsFlashingFlow = False
		Dim PLoss As Double
		
		'-----------------------------------------------------------------------------
		' Is the pressure loss ok
		'------------------------------------------------------------------------------
		If SourceData.PresRate = - 32767 Then
			' The comparison pressure is the rated backpressure when set, otherwise the allowable
			' one.
			PLoss = SourceData.PresAllow
		Else
			PLoss = SourceData.PresRate
		End If
		
		nc = Components.Count
		ReDim vapw(nc)
		For iter = 1 To nc
			If Not IGases(iter) Then
				' Inlet vapour amount per component, composition × quality, with flagged gases
				' counted as zero.
				vapw(iter) = SourceData.Vapour.Composition(iter) * SourceData.Quality
			Else
				vapw(iter) = 0
			End If
		Next iter
		
		pstart = PLoss * 100 'To kPa
		KFactor(0) = - 32767
		' The inlet entropy with temperature unknown makes this an isentropic flash to the
		' backpressure.
		Mix(3) = SourceData.Entropy
		ML_W(3) = - 32767
		Tstart = - 32767
		comp = New clsComposition
		comp.Copy(SourceData.Composition)
		comp.MassToMoles()
		For iter = 1 To nc
			gblFluidComps(iter - 1) = comp(iter)
		Next iter
		
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tstart, pstart, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), KFactor(0), ML_W(0), Mix(0), Vap(0), Liq(0), ML(0), - 32767, PhysPropTol, 0)
		
		' KFactor(0) returns the vapour fraction at the backpressure and is passed back through
		' Vf.
		Vf = KFactor(0)
		ReDim liqw(nc)
		For iter = 1 To nc
			If Not IGases(iter) Then
				' Downstream vapour amount per component, kept in liqw, with flagged gases again
				' zero.
				liqw(iter) = KFactor(0) * gblVapourComps(iter - 1)
			Else
				liqw(iter) = 0
			End If
		Next iter
		' Two phase flow now exists
		For iter = 1 To nc
			' The flow counts as flashing if any unflagged component has more vapour downstream
			' than at the inlet.
			If liqw(iter) > vapw(iter) Then
				IsFlashingFlow = True
				Exit For
			End If
		Next iter
	End Function
	
	
	Private Function EtagFunction(ByVal etag As Double, ByVal Etaa As Double, ByVal Omega As Double, ByVal Alpha0 As Double, ByVal k As Double, ByVal yg0 As Double) As Double
		On Error Resume Next
		Dim avlab As Double
		
		avlab = Etaa - yg0 * etag / (1 - yg0)
		EtagFunction = Alpha0 / k * (1 / etag - 1) - Omega * (1 / avlab - 1)
	End Function
	
	Private Function CheckWideBoilingRange(ByRef x As clsComposition, Optional ByRef IGases As Object = Nothing) As Boolean
		On Error Resume Next
		Dim i As Short
		Dim nc As Short
		Dim DT As Double
		Dim ig() As Boolean
		
		' Builds a 0-based ignore array for GetBoilingPointRange from an optional 1-based list.
		' With none given, nothing is ignored.
		nc = Components.Count
		ReDim ig(nc - 1)
		If IsNothing(IGases) Then
			For i = 0 To nc - 1
				ig(i) = False
			Next i
		Else
			For i = 0 To nc - 1
				ig(i) = IGases(i + 1)
			Next i
		End If
		
		CheckWideBoilingRange = False
		DT = GetBoilingPointRange(x, ig)
		' The range is in kelvin; × 1.8 puts it in Fahrenheit degrees. For example, boiling points
		' of 250 K and 340 K give 162, which is wide.
		If DT * 1.8 >= 150 Then CheckWideBoilingRange = True
		
	End Function
	
	Private Function CheckFarFromCritical(ByRef x As clsComposition, ByVal p As Double, ByVal t As Double) As Boolean
		' Is the pseudo critical point far from the fluid conditions
		' i.e. pseudo Pr <= 0.5 or Tr <= 0.9
		' p = pressure [barsa]
		' t = temperature [Deg C]
		On Error Resume Next
		Dim i As Short
		Dim comp As clsComposition
		Dim nc As Short
		Dim pseudo_pc As Double
		Dim pseudo_pr_Renamed As Double
		Dim pseudo_tc As Double
		Dim bubble_tr As Double
		
		CheckFarFromCritical = False
		
		comp = New clsComposition
		comp.Copy(x)
		comp.MassToMoles()
		nc = Components.Count
		pseudo_pc = 0
		pseudo_tc = 0
		For i = 1 To nc
			' Molar-average critical pressure and temperature, weighted by the fractions of x as
			' passed in.
			pseudo_pc = pseudo_pc + Components.Item(i).pc * x(i)
			pseudo_tc = pseudo_tc + Components.Item(i).Tc * x(i)
		Next i
		pseudo_pc = 100 * pseudo_pc
		
		pseudo_pr_Renamed = p * 100 / pseudo_pc
		
		bubble_tr = (t + 273.15) / pseudo_tc
		CheckFarFromCritical = False
		' True when either reduced temperature or reduced pressure is low enough; both must be
		' high for the point to count as near critical.
		If bubble_tr <= 0.9 Or pseudo_pr_Renamed <= 0.5 Then CheckFarFromCritical = True
	End Function
	
	Private Function CheckH2Rich(ByRef x As clsComposition) As Boolean
		'Flags hydrogen in the fluid (mass fraction of 0.001 or more)
		On Error Resume Next
		Dim i As Short
		Dim comp As clsComposition
		Dim nc As Short
		
		CheckH2Rich = False
		comp = New clsComposition
		comp.Copy(x)
		comp.MolesToMass()
		nc = Components.Count
		For i = 1 To nc
			' Stops at the first component with ID 57, testing its mass fraction in the converted
			' copy.
			If Components.Item(i).ID = 57 Then
				If comp(i) >= 0.001 Then CheckH2Rich = True
				Exit For
			End If
		Next i
	End Function
	
	
	Private Function CheckPure(ByRef x As clsComposition) As Boolean
		'Checks whether a single component makes up practically all of the fluid
		On Error Resume Next
		Dim i As Short
		Dim comp As clsComposition
		Dim nc As Short
		
		CheckPure = False
		comp = New clsComposition
		comp.Copy(x)
		comp.MassToMoles()
		nc = Components.Count
		For i = 1 To nc
			' Tests mole fractions from the converted copy.
			If comp(i) > 0.999999 Then
				CheckPure = True
				Exit For
			End If
		Next i
	End Function
	
	
	Private Function KvCalc(ByVal re As Double) As Double
		On Error Resume Next
		Dim kv As Double
		
		' Viscosity correction from Reynolds number, clamped to 0.29..1. For example Re = 1000
		' gives 1/(0.9935 + 0.091 + 0.0108) ≈ 0.913.
		kv = 1 / (0.9935 + 2.878 / System.Math.Sqrt(re) + 342.75 / re ^ 1.5)
		If kv > 1 Then kv = 1
		If kv < 0.29 Then kv = 0.29
		
		KvCalc = kv
	End Function
	
	Private Function KpCalc(ByVal pop As Double) As Double
		' Returns the overpressure correction factor for liquid flow
		' pop = overpressure (%)
		On Error Resume Next
		Dim k1 As Double
		Dim k2 As Double
		
		' Below 10% overpressure the factor is a flat 0.6. From 25% it is linear (25% gives ≈
		' 1.0). Between the two it follows a curve in pop^1.5, giving ≈ 0.61 at 10% and ≈ 0.99 at
		' 25%.
		If pop < 10 Then
			KpCalc = 0.6
		Else
			If pop >= 25 Then
				k1 = 0.00361597563
				k2 = 0.9095407006
				KpCalc = k1 * pop + k2
			Else
				k1 = -0.00428708748
				k2 = 0.09715687564
				Dim k3 As Double
				k3 = -0.01144063808
				KpCalc = k1 + k2 * pop + k3 * pop ^ 1.5
			End If
		End If
	End Function
	
	Function RatedValveFlowAPI351(ByRef SetPres As Double, ByRef ValveType As Short, ByRef ValveCount As Short, ByRef ValveArea As Double, ByRef SourceData As clsSourceData, Optional ByRef InitProp As Boolean = True) As Double
		'********************************************************************************************************
		' Purpose: Rated flow for vapour and liquid flow, the two-phase case combining
		'          the vapour and liquid areas
		'********************************************************************************************************
		Dim MassFlowAdded As Boolean
		Dim Area As Double
		Dim LiqTerm As Double
		Dim VapTerm As Double
		Dim Cg As Double
		Dim HeatCap(4) As Double
		Dim KRatio As Double
		Dim F2 As Double
		Dim SgLiq As Double
		Dim Kb As Double
		Dim Kd As Double
		Dim Kv As Double
		Dim Critical As Boolean
		Dim Dia As Double
		Dim VapFrac(4) As Double
		Dim Enth(4) As Double
		Dim iComp As Integer
		Dim iter As Integer
		Dim LiqDens As Double
		Dim LiqVisc As Double
		Dim LiqMw As Double
		Dim Mw(4) As Double
		Dim VapMw As Double
		Dim Pcrit As Double
		Dim Pflash As Double
		Dim ObjA(2) As Integer
		Dim pstart As Double
		Dim P1 As Double
		Dim Gpm As Double
		Dim P2 As Double
		Dim PRatio As Double
		Dim Re As Double
		Dim FlowGuess As Double
		Dim status As Integer
		Dim Entr(4) As Double
		Dim MolVol(4) As Double
		Dim TRankine As Double
		Dim Tflash As Double
		Dim TwoPhase As Boolean
		Dim Velocity As Double
		Dim FlowLb As Double
		Dim LiqFlow As Double
		Dim TotalFlow As Double
		Dim VapFlow As Double
		Dim Z As Double
		Dim comp As New clsComposition
		
		On Error Resume Next
		Dim NoFlow As Boolean
		Dim Initialise_Renamed As Boolean
		
		If InitProp Then Initialise_Renamed = modPhysProp.Initialise(False)
		
		SourceData.Calculate(False, True, False)
		NoFlow = False
		
		' k from SourceData.CpF. The critical throat pressure then decides whether the vapour
		' flashes to the critical pressure or to PresAllow.
		KRatio = SourceData.CpF / (SourceData.CpF - 8.314)
		Pcrit = SourceData.PresIn * (2 / (KRatio + 1)) ^ (KRatio / (KRatio - 1))
		If SourceData.PresAllow <= Pcrit Then
			Critical = True
			Pflash = Pcrit
		Else
			Critical = False
			Pflash = SourceData.PresAllow
		End If
		
		'Isenthalpic flash to the throat pressure
		pstart = Pflash * 100
		VapFrac(0) = -32767
		Entr(3) = -32767
		' Fixing the inlet enthalpy with temperature unknown makes this an isenthalpic flash to
		' the throat pressure; Tflash returns the throat temperature.
		Enth(3) = SourceData.Enthalpy
		Tflash = -32767
		comp.Copy(SourceData.Composition)
		comp.MassToMoles()
		For iComp = 1 To Components.Count
			gblFluidComps(iComp - 1) = comp(iComp)
		Next iComp
		status = Prop3(VleMethod(SourceData), Solver.Enthalpy, Tflash, pstart, gblFluidComps(0), gblVapourComps(0), gblLightComps(0), gblHeavyComps(0), gblMixedComps(0), ObjA(0), VapFrac(0), Enth(0), Entr(0), HeatCap(0), MolVol(0), Mw(0), -32767, PhysPropTol, 0)
		
		TwoPhase = False
		' Only a vapour fraction strictly between 0 and 1 takes the two-phase branch.
		If VapFrac(0) > 0 And VapFrac(0) < 1 Then TwoPhase = True
		
		'Avoid a zero relieving flow
		MassFlowAdded = False
		' A flow of 1 replaces zero so the split into vapour and liquid flow is defined. It is
		' removed again before returning.
		If SourceData.MassFlow = 0 Then
			MassFlowAdded = Not MassFlowAdded
			SourceData.MassFlow = SourceData.MassFlow + 1
		End If
		
		If TwoPhase Then
			VapMw = 0
			For iComp = 1 To Components.Count
				' Vapour molecular weight from the vapour composition of the throat flash.
				VapMw = VapMw + Components.Item(iComp).MolWt * gblVapourComps(iComp - 1)
			Next iComp
			Z = Pflash * MolVol(0) / (0.08314 * Tflash)
			' Vapour mass flow is the molar flow × vapour mole fraction × vapour molecular weight.
			VapFlow = SourceData.MassFlow / SourceData.MolWt * VapFrac(0) * VapMw
			KRatio = HeatCap(3) / (HeatCap(3) - 8.314)
			LiqMw = 0
			For iComp = 1 To Components.Count
				LiqMw = LiqMw + Components.Item(iComp).MolWt * gblMixedComps(iComp - 1)
			Next iComp
			LiqDens = LiqMw / MolVol(4)
			TotalFlow = SourceData.MassFlow
			LiqFlow = TotalFlow - VapFlow
			' The liquid viscosity is calculated from the flash unless the source supplies one;
			' -32767 means none.
			If SourceData.LiqVisc = -32767 Then
				status = ViscLiquid(gblMixedComps(0), pstart, Tflash, Mw(4) / MolVol(4), LiqVisc)
			Else
				LiqVisc = SourceData.LiqVisc
			End If
		Else
			' Single phase: quality 1 rates all flow as vapour at inlet conditions, and anything
			' else rates all of it as liquid with the source's liquid properties.
			If SourceData.Quality = 1 Then
				VapMw = SourceData.MolWt
				VapFlow = SourceData.MassFlow
				TotalFlow = SourceData.MassFlow
				LiqFlow = 0
				KRatio = SourceData.cp / (SourceData.cp - 8.314)
				Z = SourceData.Z
				Tflash = SourceData.tempincalc + 273.16
				Pflash = SourceData.PresIn
			Else
				LiqMw = SourceData.MolWt
				LiqFlow = SourceData.MassFlow
				TotalFlow = SourceData.MassFlow
				VapFlow = 0
				LiqDens = SourceData.LiqDens
				LiqVisc = SourceData.LiqVisc
			End If
		End If
		
		'Vapour term
		VapTerm = 0
		If VapFlow > 0 Then
			' Critical flow, or any type 0 valve, uses the critical vapour formula. Only type 0
			' valves get a backpressure factor Kb from BPCF.
			If Critical Or ValveType = 0 Then
				Cg = 520 * System.Math.Sqrt(KRatio * (2 / (KRatio + 1)) ^ ((KRatio + 1) / (KRatio - 1)))
				Kd = 0.975
				If ValveType = 0 Then
					If SourceData.KbUser = -32767 Then
						Kb = BPCF(SetPres, ValveType, ValveCount, SourceData, False, Api520Year.api1976)
					Else
						Kb = SourceData.KbUser
					End If
				ElseIf ValveType = 1 Then
					Kb = 1
				Else
					Kb = 1
				End If
				FlowLb = VapFlow * 2.2046
				P1 = Pflash * 14.5037626
				TRankine = Tflash * 1.8
				VapTerm = FlowLb / (Cg * Kd * P1 * Kb) * System.Math.Sqrt(TRankine * Z / VapMw)
			Else
				P1 = Pflash * 14.5037626
				P2 = SourceData.PresAllow * 14.5037626
				' Subcritical vapour needs a forward pressure difference. Without one, NoFlow
				' forces a zero result and a huge term keeps the arithmetic finite.
				If P1 > P2 Then
					FlowLb = VapFlow * 2.2046
					PRatio = P2 / P1
					Kd = 0.975
					F2 = System.Math.Sqrt(KRatio / (KRatio - 1) * PRatio ^ (2 / KRatio) * (1 - PRatio ^ ((KRatio - 1) / KRatio)) / (1 - PRatio))
					TRankine = Tflash * 1.8
					VapTerm = FlowLb / (735 * F2 * Kd) * System.Math.Sqrt(Z * TRankine / (VapMw * P1 * (P1 - P2)))
				Else
					NoFlow = True
					VapTerm = 10000000000.0
				End If
			End If
		End If
		
		'Liquid term
		LiqTerm = 0
		If LiqFlow > 0 Then
			' The liquid is rated from inlet pressure to PresAllow, not from the throat pressure.
			P1 = SourceData.PresIn * 14.5037626
			P2 = SourceData.PresAllow * 14.5037626
			If ValveType = 0 Then
				If SourceData.KbUser = -32767 Then
					Kb = BPCF(SetPres, ValveType, ValveCount, SourceData, True, Api520Year.api1976)
				Else
					Kb = SourceData.KbUser
				End If
			ElseIf ValveType = 1 Then
				Kb = 1
			Else
				Kb = 1
			End If
			FlowGuess = LiqFlow
			For iter = 1 To 10
				' The equivalent diameter in m from the total area in mm² (×1e-6); velocity comes
				' from kg/h over density and flow area.
				Dia = System.Math.Sqrt(0.000004 * ValveCount * ValveArea / 3.141592654)
				Velocity = FlowGuess / (3600 * LiqDens * 3.141592654 * Dia ^ 2 / 4)
				Re = LiqDens * Dia * Velocity / (LiqVisc * 0.001)
				' Kv is a quartic fit in ln(Re), clamped to 0.29..1. The loop runs all 10 passes.
				Kv = -2.181 + 2.603 * System.Math.Log(Re) - 0.8 * System.Math.Log(Re) ^ 2 + 0.107 * System.Math.Log(Re) ^ 3 - 0.005 * System.Math.Log(Re) ^ 4
				If Kv < 0.29 Then Kv = 0.29
				If Kv > 1 Then Kv = 1
				Kd = 0.65
				SgLiq = LiqDens / 1000
				FlowLb = LiqFlow * 2.2046
				Gpm = LiqFlow / 3600 / LiqDens * 15850
				If P1 > P2 Then
					' Liquid area needed in in² for this flow, with Kd 0.65 and the viscosity
					' factor.
					LiqTerm = Gpm / (38 * Kd * Kb * Kv) * System.Math.Sqrt(SgLiq / (P1 - P2))
				Else
					NoFlow = True
					LiqTerm = 10000000000.0
				End If
				Area = ValveCount * ValveArea * 0.00155
				' The terms are areas needed for the actual vapour and liquid flows. Installed
				' area over their sum scales the total flow, so needing twice the installed area
				' halves the rated flow.
				RatedValveFlowAPI351 = TotalFlow * Area / (VapTerm + LiqTerm)
				FlowGuess = RatedValveFlowAPI351
			Next iter
		End If
		
		' Any stage without a forward pressure difference sets the rated flow to 0.
		If NoFlow Then
			RatedValveFlowAPI351 = 0
		Else
			Area = ValveCount * ValveArea * 0.00155
			RatedValveFlowAPI351 = TotalFlow * Area / (VapTerm + LiqTerm)
		End If
		
		' Restores the caller's zero mass flow that was raised to 1 above.
		If MassFlowAdded Then
			SourceData.MassFlow = SourceData.MassFlow - 1
		End If
		
		' Closes the property package only if this call opened it.
		If InitProp And Initialise_Renamed Then modPhysProp.Terminate()
	End Function
	
End Module
