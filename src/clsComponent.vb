Option Strict Off
Option Explicit On
Public Class clsComponent
	
    ''' <summary>
    ''' All component data sits in this one structure, so ClearObject, Copy and ReadFromText each
    ''' deal with a single block. The Estimate methods read and write its fields directly rather
    ''' than going through the properties.
    ''' </summary>
    Private Structure CompDataBlock
        Dim itemName As String
        Dim Id As Integer
        Dim ItemType As String
        Dim MolWt As Double
        Dim Nbp As Double
        Dim StdDensity As Double
        Dim WatsonK As Double
        Dim pc As Double
        Dim Tc As Double
        Dim Vc As Double
        Dim Vchar As Double
        Dim Omega As Double
        Dim OmegaSrk As Double
        Dim Ha As Double
        Dim Hb As Double
        Dim Hc As Double
        Dim Hd As Double
        Dim He As Double
        Dim Hf As Double
        Dim S As Double
        Dim ViscA As Double
        Dim ViscB As Double
    End Structure

    Const Ver As Integer = 1
	
	'The barest minimum data for a Hydrocarbon should consist of any three of the following:
	'Density, Molecular Weight, True Boiling Point (NBP)
    Dim lclDataBlock As CompDataBlock
	
    Public iItemType As Integer
	
	''' <summary>
	''' The constructor creates this object and points its ComponentRef back at this instance, so it
	''' exists even when deserialized data lacks one.
	''' </summary>
	Public Component As IComponent
	
    ''' <summary>
    ''' Each property reads or writes its field in lclDataBlock with no checks. A numeric value of
    ''' -32767 marks a field as unknown, and that is the test EstimateUnknown uses to decide what to
    ''' fill in.
    ''' </summary>
    Public Property Ha As Double
        Get
            Ha = lclDataBlock.Ha
        End Get
        Set(value As Double)
            lclDataBlock.Ha = value
        End Set
    End Property

    Public Property Hb As Double
        Get
            Hb = lclDataBlock.Hb
        End Get
        Set(value As Double)
            lclDataBlock.Hb = value
        End Set
    End Property

    Public Property Hc As Double
        Get
            Hc = lclDataBlock.Hc
        End Get
        Set(value As Double)
            lclDataBlock.Hc = value
        End Set
    End Property

    Public Property Hd As Double
        Get
            Hd = lclDataBlock.Hd
        End Get
        Set(value As Double)
            lclDataBlock.Hd = value
        End Set
    End Property

    Public Property He As Double
        Get
            He = lclDataBlock.He
        End Get
        Set(value As Double)
            lclDataBlock.He = value
        End Set
    End Property

    Public Property Hf As Double
        Get
            Hf = lclDataBlock.Hf
        End Get
        Set(value As Double)
            lclDataBlock.Hf = value
        End Set
    End Property

    Public Property Id As Integer
        Get
            Id = lclDataBlock.Id
        End Get
        Set(value As Integer)
            lclDataBlock.Id = value
        End Set
    End Property

    Public Property itemName As String
        Get
            itemName = lclDataBlock.itemName
        End Get
        Set(value As String)
            lclDataBlock.itemName = value
        End Set
    End Property

    Public Property ItemType As String
        Get
            ItemType = lclDataBlock.ItemType
        End Get
        Set(value As String)
            lclDataBlock.ItemType = value
        End Set
    End Property

    Public Property MolWt As Double
        Get
            MolWt = lclDataBlock.MolWt
        End Get
        Set(value As Double)
            lclDataBlock.MolWt = value
        End Set
    End Property

    Public Property Nbp As Double
        Get
            Nbp = lclDataBlock.Nbp
        End Get
        Set(value As Double)
            lclDataBlock.Nbp = value
        End Set
    End Property

    Public Property Omega As Double
        Get
            Omega = lclDataBlock.Omega
        End Get
        Set(value As Double)
            lclDataBlock.Omega = value
        End Set
    End Property

    Public Property OmegaSrk As Double
        Get
            OmegaSrk = lclDataBlock.OmegaSrk
        End Get
        Set(value As Double)
            lclDataBlock.OmegaSrk = value
        End Set
    End Property

    Public Property pc As Double
        Get
            pc = lclDataBlock.pc
        End Get
        Set(value As Double)
            lclDataBlock.pc = value
        End Set
    End Property

    Public Property S As Double
        Get
            S = lclDataBlock.S
        End Get
        Set(value As Double)
            lclDataBlock.S = value
        End Set
    End Property

    Public Property StdDensity As Double
        Get
            StdDensity = lclDataBlock.StdDensity
        End Get
        Set(value As Double)
            lclDataBlock.StdDensity = value
        End Set
    End Property

    Public Property Tc As Double
        Get
            Tc = lclDataBlock.Tc
        End Get
        Set(value As Double)
            lclDataBlock.Tc = value
        End Set
    End Property

    Public Property Vc As Double
        Get
            Vc = lclDataBlock.Vc
        End Get
        Set(value As Double)
            lclDataBlock.Vc = value
        End Set
    End Property

    Public Property Vchar As Double
        Get
            Vchar = lclDataBlock.Vchar
        End Get
        Set(value As Double)
            lclDataBlock.Vchar = value
        End Set
    End Property

    Public Property ViscA As Double
        Get
            ViscA = lclDataBlock.ViscA
        End Get
        Set(value As Double)
            lclDataBlock.ViscA = value
        End Set
    End Property

    Public Property ViscB As Double
        Get
            ViscB = lclDataBlock.ViscB
        End Get
        Set(value As Double)
            lclDataBlock.ViscB = value
        End Set
    End Property

    Public Property WatsonK As Double
        Get
            WatsonK = lclDataBlock.WatsonK
        End Get
        Set(value As Double)
            lclDataBlock.WatsonK = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the component to the all-unknown state: no name, Id -1, type "HC", and every numeric
    ''' property set to the -32767 marker. After this, EstimateUnknown will treat each field as
    ''' missing.
    ''' </summary>
    Public Sub ClearObject()
		
        With lclDataBlock
            .itemName = vbNullString
            .Id = -1
            .ItemType = "HC"
            .Ha = -32767
            .Hb = -32767
            .Hc = -32767
            .Hd = -32767
            .He = -32767
            .Hf = -32767
            .MolWt = -32767
            .Nbp = -32767
            .Omega = -32767
            .OmegaSrk = -32767
            .pc = -32767
            .S = -32767
            .StdDensity = -32767
            .Tc = -32767
            .Vc = -32767
            .Vchar = -32767
            .ViscA = -32767
            .ViscB = -32767
            .WatsonK = -32767
        End With
		
	End Sub
	
    ''' <summary>
    ''' Copies every data field from From, including Id and itemName. The Component reference and
    ''' iItemType are left as they are on this instance.
    ''' </summary>
    Public Sub Copy(ByRef From As clsComponent)
        With From
            lclDataBlock.ItemType = .ItemType
            lclDataBlock.Ha = .Ha
            lclDataBlock.Hb = .Hb
            lclDataBlock.Hc = .Hc
            lclDataBlock.Hd = .Hd
            lclDataBlock.He = .He
            lclDataBlock.Hf = .Hf
            lclDataBlock.Id = .Id
            lclDataBlock.MolWt = .MolWt
            lclDataBlock.itemName = .itemName
            lclDataBlock.Nbp = .Nbp
            lclDataBlock.Omega = .Omega
            lclDataBlock.OmegaSrk = .OmegaSrk
            lclDataBlock.pc = .pc
            lclDataBlock.S = .S
            lclDataBlock.StdDensity = .StdDensity
            lclDataBlock.Tc = .Tc
            lclDataBlock.Vc = .Vc
            lclDataBlock.Vchar = .Vchar
            lclDataBlock.ViscA = .ViscA
            lclDataBlock.ViscB = .ViscB
            lclDataBlock.WatsonK = .WatsonK

        End With
	End Sub
	
    ''' <summary>
    ''' Recomputes the critical and derived properties from Nbp, StdDensity and MolWt, overwriting
    ''' whatever values they held, unlike EstimateUnknown. WatsonK must already be set, because the
    ''' heavy-fraction Omega branch reads it. The result is always True.
    ''' </summary>
    Public Function EstimateCritical() As Boolean

        EstimateCritical = True
        Dim MW2, MW3, MW4, MW5, Sg3, CMW2, CMW3, CMW4, CMW5 As Double
        Dim Ln, Lok, D, D2, D3, D4, D5, d6 As Double

            ' Ln is the gravity ratio, StdDensity divided by 997.98, that every Tc and Pc
            ' correlation here takes as sg.
            Ln = lclDataBlock.StdDensity / 997.98

            MW2 = lclDataBlock.MolWt ^ 2
            MW3 = MW2 * lclDataBlock.MolWt
            MW4 = MW2 * MW2
            MW5 = MW2 * MW3
            CMW2 = MW3 * MW3

        ' Tc is changed only when the shared Components setting selects the API or Cavett method;
        ' any other setting keeps the stored Tc.
        If Components.TcEstimate = clsComponents.TcEstimateType.TceApi Then
            lclDataBlock.Tc = TcApi(lclDataBlock.Nbp, Ln)
        ElseIf Components.TcEstimate = clsComponents.TcEstimateType.TceCavett Then
            lclDataBlock.Tc = TcCavett(lclDataBlock.Nbp, Ln)
        End If

        ' Pc falls back to Lee-Kesler whenever the setting is neither API nor Cavett.
        If Components.PcEstimate = clsComponents.PcEstimateType.PceApi Then
            lclDataBlock.pc = PcApi(lclDataBlock.Nbp, Ln)
        ElseIf Components.PcEstimate = clsComponents.PcEstimateType.PceCavett Then
            lclDataBlock.pc = PcCavett(lclDataBlock.Nbp, Ln)
        Else
        lclDataBlock.pc = PcLeeKesler(lclDataBlock.Nbp, Ln)
        End If

            Dim nbpr As Double

            ' The reduced boiling point needs Tc from the step above, so Tc must be estimated
            ' first.
            nbpr = lclDataBlock.Nbp / lclDataBlock.Tc

            ' Only when both the reduced boiling point exceeds 0.8 and Nbp exceeds 800 is the
            ' WatsonK-based Omega form used. Every other component takes the vapour-pressure form
            ' below.
            If (nbpr > 0.8) And lclDataBlock.Nbp > 800.0# Then

                Dim Omega5 As Double
                Dim Omega6 As Double

                Omega5 = -7.904 + 0.1352 * lclDataBlock.WatsonK - 0.007465 * lclDataBlock.WatsonK * lclDataBlock.WatsonK + 8.359 * nbpr
                Omega6 = (1.408 - 0.01063 * lclDataBlock.WatsonK) / nbpr
                lclDataBlock.Omega = Omega5 + Omega6

            Else

                Dim Omega7 As Double
                Dim Omega8 As Double

                ' Math.Log divided by 2.303 approximates log10, and pc is divided by 1.01325, one
                ' atmosphere in units of 100 kPa. Worked example: pc 20, Tc 600 and Nbp 400 give
                ' Omega7 = 3/7 × 1.295 = 0.555, then Omega8 = 0.555 / 0.5 = 1.110, so Omega =
                ' 0.110.
                Omega7 = (3.0# / 7.0) * (Math.Log(lclDataBlock.pc / 1.01325) / 2.303)
                Omega8 = Omega7 / (lclDataBlock.Tc / lclDataBlock.Nbp - 1.0#)
                lclDataBlock.Omega = Omega8 - 1

            End If

            ' Vc must follow Omega, because the Pitzer estimate uses it, and must precede the
            ' Vchar fallback, which can copy Vc.
            If Components.VcEstimate = clsComponents.VcEstimateType.VcePitzer Then
            lclDataBlock.Vc = VcPitzer(lclDataBlock.pc, lclDataBlock.Tc, lclDataBlock.Omega)
            End If

            ' The heat-capacity coefficients depend on StdDensity, WatsonK and MolWt, none of
            ' which change in this method.
            EstimateHiCoeffs()

            lclDataBlock.S = 1.0#
            lclDataBlock.OmegaSrk = lclDataBlock.Omega

            Dim vcharEst As Double

            ' PureVchar receives the current properties and returns its estimate through vcharEst.
            ' A result that is not positive falls back to Vc.
            PureVchar(lclDataBlock.StdDensity, lclDataBlock.OmegaSrk, lclDataBlock.MolWt, lclDataBlock.Tc, lclDataBlock.pc, lclDataBlock.Nbp, lclDataBlock.Omega, vcharEst)

            If vcharEst > 0.0# Then
                lclDataBlock.Vchar = vcharEst
            Else
                'Default Vchar to Vc
            lclDataBlock.Vchar = lclDataBlock.Vc

            End If

            ' The viscosity coefficients come last because ViscParam is given nearly every other
            ' property computed above.
            EstimateViscCoeffs()

        Return EstimateCritical
	End Function
	
	''' <summary>
	''' Fills in only the fields still holding -32767, deriving missing MolWt, Nbp and StdDensity
	''' from whichever of them is known, then the critical, thermal and viscosity properties. It
	''' returns False only when all three base values are unknown, and leaves the block untouched in
	''' that case.
	''' </summary>
	Public Function EstimateUnknown() As Boolean
		
		EstimateUnknown = True
		
        Dim UnknownMWt As Boolean
        Dim Tsum As Short
        Dim TOmega As Double
        Dim TMolWt As Short
        Dim TNbp As Short
        Dim TStdDensity As Short
        Dim TWatsonK As Short
        Dim G1, G2, D, D2, D3, D4, D5, D6, D7 As Double
        Dim vcharEst, NbpR, Ln As Double
        Dim CMW2, CMW3, CMW4, CMW5, CMW6 As Double
        Dim MW2, MW3, MW4, MW5 As Double

        UnknownMWt = False

        ' Each T flag is 0 when its field is known and -1 when it holds the marker.
        TNbp = 0
        TStdDensity = 0
        TWatsonK = 0

            'determine whether required data is known or unknown

            'molecular weight
        If lclDataBlock.MolWt = -32767 Then
            UnknownMWt = True
        End If

        'Nbp
        If lclDataBlock.Nbp = -32767 Then
            TNbp = -1
        End If

        'Std density
        If lclDataBlock.StdDensity = -32767 Then
            TStdDensity = -1
        End If

        'watson k
        If lclDataBlock.WatsonK = -32767 Then
            TWatsonK = -1
        End If

        ' CShort(True) is -1, so the sum reaches -3 only when MolWt, Nbp and StdDensity are all
        ' unknown. With two unknown, for example MolWt and StdDensity, the sum is -2, estimation
        ' continues, and MolWt is taken from Nbp below.
        If CShort(UnknownMWt) + TNbp + TStdDensity = -3 Then
            'cant determine mwt from nbp and std density
            'so only options are to estimate mwt or fail
            EstimateUnknown = False
            Exit Function
        End If

            '*** if SPGR Unknown then estimate it from molecular weight or NBP
            If UnknownMWt Then
                ' The branch order picks MolWt from both Nbp and density, from density alone, or
                ' from Nbp alone. The final Else is reached only when Nbp is known and density is
                ' not.
                If TNbp = 0 And TStdDensity = 0 Then

                Ln = lclDataBlock.StdDensity / 997.98
                lclDataBlock.MolWt = 219.05 * Math.Exp(0.003924 * lclDataBlock.Nbp) * Math.Exp(-3.07 * Ln) * lclDataBlock.Nbp ^ 0.118 * Ln ^ 1.88

            ElseIf TNbp = -1 And TStdDensity = 0 Then

                '*** estimate molecular weight from density (g/cc), no NBP available
                Ln = lclDataBlock.StdDensity / 1000
                ' This polynomial takes density in g/cc, hence the division by 1000 rather than by
                ' 997.98.
                lclDataBlock.MolWt = -5385.25297 + 57591.40712 * Ln - 239849.68826 * Ln * Ln + 488653.10123 * Ln * Ln * Ln - 487405.21127 * Ln * Ln * Ln * Ln + 191114.39688 * Ln * Ln * Ln * Ln * Ln

            Else
                '*** Molecular weight from NBP
                D = lclDataBlock.Nbp - 273.16
                    ' D is Nbp less 273.16, so the polynomial works on the boiling point in
                    ' Celsius.
                    lclDataBlock.MolWt = 58.03859 + 0.36727 * D + 0.0006482 * D * D - 2.247e-07 * D * D * D + 3.558e-10 * D * D * D * D + 9.335e-12 * D * D * D * D * D
                End If
            End If

                '*** powers of molecular weight for future use
                CMW2 = lclDataBlock.MolWt ^ 2
                CMW3 = CMW2 * lclDataBlock.MolWt
                CMW4 = CMW2 * CMW2
                CMW5 = CMW2 * CMW3
                MW2 = CMW3 * CMW3

            '*** if NBP Unknown then estimate it
            If TNbp = -1 Then
                ' Below MolWt 120 a polynomial is used. Above it, a power law applies, equal to
                ' 19.12 × MolWt^0.6358: MolWt 200 gives exp(0.6358 × 5.298 + 2.951) ≈ 556.
                If lclDataBlock.MolWt < 120.0# Then
                lclDataBlock.Nbp = 3.17432 + 8.39659 * lclDataBlock.MolWt - 0.10822 * CMW2 + 0.00101 * CMW3 - 4.896E-06 * CMW4 + 8.438E-09 * CMW5
                Else
                lclDataBlock.Nbp = Math.Exp(0.6358 * Math.Log(lclDataBlock.MolWt) + 2.951)
                End If
            End If

            If TStdDensity = -1 Then
                If (lclDataBlock.MolWt < 120.0#) Then
                Ln = 0.05196 + 0.01509 * lclDataBlock.MolWt - 0.0001329 * CMW2 + 0.0000005369 * CMW3 - 7.808E-10 * CMW4
                Else
                ' Ln here is the gravity ratio from MolWt. For MolWt 200 it is 0.82 − 0.0031 −
                ' 0.0527 ≈ 0.764, which becomes a density of about 763 after scaling by 997.98.
                Ln = 0.82 - 0.6178 * Math.Exp(-lclDataBlock.MolWt / 37.83) - 0.1649 * Math.Exp(-lclDataBlock.MolWt / 175.3)
                End If

                lclDataBlock.StdDensity = Ln * 997.98

            End If

            '*** estimate watsonK from density (g/cc) and NBP (K) if unknown
            Ln = lclDataBlock.StdDensity / 997.98

        ' WatsonK is estimated only after Nbp and StdDensity have been filled, since
        ' EstimateWatsonK uses both. Ln is recomputed just above for the same reason, so that Tc
        ' and Pc see any estimated density.
        If TWatsonK = -1 Then EstimateWatsonK()
            '*** define Tc
        If lclDataBlock.Tc = -32767 Then
            If Components.TcEstimate = clsComponents.TcEstimateType.TceApi Then
                lclDataBlock.Tc = TcApi(lclDataBlock.Nbp, Ln)
            ElseIf Components.TcEstimate = clsComponents.TcEstimateType.TceCavett Then
                lclDataBlock.Tc = TcCavett(lclDataBlock.Nbp, Ln)
            End If
        End If

            '*** define Pc
        If lclDataBlock.pc = -32767 Then

            If Components.PcEstimate = clsComponents.PcEstimateType.PceApi Then
                lclDataBlock.pc = PcApi(lclDataBlock.Nbp, Ln)
            ElseIf Components.PcEstimate = clsComponents.PcEstimateType.PceCavett Then
                lclDataBlock.pc = PcCavett(lclDataBlock.Nbp, Ln)
            Else
            lclDataBlock.pc = PcLeeKesler(lclDataBlock.Nbp, Ln)
            End If

        End If

            '***  estimate omega if Unknown
            If lclDataBlock.Omega = -32767 Then

                ' Tc must already be known or estimated here; Omega uses the same two-branch rule
                ' as EstimateCritical.
                NbpR = lclDataBlock.Nbp / lclDataBlock.Tc

                If (NbpR > 0.8) And lclDataBlock.Nbp > 800.0# Then

                    Dim Omega5 As Double
                    Dim Omega6 As Double

                    Omega5 = -7.904 + 0.1352 * lclDataBlock.WatsonK - 0.007465 * lclDataBlock.WatsonK * lclDataBlock.WatsonK + 8.359 * NbpR
                    Omega6 = (1.408 - 0.01063 * lclDataBlock.WatsonK) / NbpR
                    lclDataBlock.Omega = Omega5 + Omega6

                Else

                    Dim Omega7 As Double
                    Dim Omega8 As Double

                    Omega7 = (3.0# / 7.0) * (Math.Log(lclDataBlock.pc / 1.01325) / 2.303)
                    Omega8 = Omega7 / (lclDataBlock.Tc / lclDataBlock.Nbp - 1.0#)
                    lclDataBlock.Omega = Omega8 - 1

                End If
            End If

            '*** compute Vc if Unknown
        If lclDataBlock.Vc = -32767 Then
            If Components.VcEstimate = clsComponents.VcEstimateType.VcePitzer Then
                lclDataBlock.Vc = VcPitzer(lclDataBlock.pc, lclDataBlock.Tc, lclDataBlock.Omega)
            End If
        End If

        ' If either Ha or Hb is missing, all six heat coefficients are regenerated, replacing any
        ' known Hc to Hf.
        If (lclDataBlock.Ha = -32767) Or (lclDataBlock.Hb = -32767) Then

                EstimateHiCoeffs()

            End If

            If lclDataBlock.S = -32767 Then lclDataBlock.S = 1.0#

            If lclDataBlock.OmegaSrk = -32767 Then lclDataBlock.OmegaSrk = lclDataBlock.Omega


            ' The fallback to Vc relies on Vc having been filled in above when it was unknown.
            If lclDataBlock.Vchar = -32767 Then
                PureVchar(lclDataBlock.StdDensity, lclDataBlock.OmegaSrk, lclDataBlock.MolWt, lclDataBlock.Tc, lclDataBlock.pc, lclDataBlock.Nbp, lclDataBlock.Omega, vcharEst)

                If vcharEst > 0.0# Then
                    lclDataBlock.Vchar = vcharEst
                Else
                    lclDataBlock.Vchar = lclDataBlock.Vc
                End If

            End If

        ' This comes after every other fill so that ViscParam sees completed properties.
        If (lclDataBlock.ViscA = -32767) Or (lclDataBlock.ViscB = -32767) Then

                EstimateViscCoeffs()

            End If

	End Function
	
	Private Sub Class_Initialize_Renamed()
		
        ' The object is created before ClearObject runs, so a freshly built component has both a
        ' valid Component and all data fields set to unknown.
        Component = New IComponent

        'Earlier versions did not have an IComponent field
        'so we cannot deserialize into a null object
        'It's therefore created during construction so that
        'if a special version does not have one then we still have
        'a valid object
        Component.ComponentRef = Me

        ClearObject()

    End Sub
	
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	''' <summary>
	''' Builds cubic heat-capacity coefficients Ha to Hd from API gravity and WatsonK, scaled per
	''' mole, and sets He and Hf to zero. Density is floored at 600 and WatsonK clamped to the range
	''' 10 to 12.8, so out-of-range inputs give the coefficients of the nearest bound.
	''' </summary>
	Private Sub EstimateHiCoeffs()
		
		Dim r, Kw As Double
        Dim vciso, hciso As Double
        Dim den, Tr, hcplp3, dcplp3 As Double
		Dim Sg3, Sg4, T0 As Double
		Dim Tr2, Tr3, Tr4 As Double
		
        den = lclDataBlock.StdDensity

        If den < 600.0# Then
        den = 600.0#
        End If

        ' r is the API gravity, 141.5 divided by the gravity ratio, minus 131.5. Despite their
        ' names, Tr and Tr2 hold Kw squared and cubed, while Tr3 and Tr4 hold T0 squared and
        ' cubed.
        r = 141.5 / (den / 997.98) - 131.5
        Sg3 = r * r
        Sg4 = r * Sg3
        Kw = lclDataBlock.WatsonK
        If Kw < 10.0# Then
            Kw = 10.0#
        ElseIf Kw > 12.8 Then
            Kw = 12.8
        End If

        Tr = Kw * Kw
        Tr2 = Tr * Kw
        T0 = 459.67
        Tr3 = T0 * T0
        Tr4 = Tr3 * T0

        hcplp3 = 9.1745019E-11 * r - 5.6334748E-08
        dcplp3 = 0.00031073165 - 0.00000005832381 * r
        hciso = -0.8186204 - 0.000028568654 * r + 0.0000017024654 * Sg3
        hciso = hciso - 0.000000014886832 * Sg4 - 0.00030836492 * Tr2
        hciso = hciso + 0.088395563 * Kw + 0.0042934703 * Tr
        vciso = 3.5442502 * r - 0.052716944 * Sg3 + 0.00035353777 * Sg4
        vciso = vciso - 8.9530784 * Tr + 0.35118581 * Tr2
        vciso = vciso + (43.401618 - 0.0059563889 * r) * Kw + 188.25
        ' These steps rewrite a cubic in t as a cubic in t + 459.67, moving from Fahrenheit to
        ' Rankine. The constant term must be formed first, because hciso and dcplp3 are
        ' overwritten in the two lines after it.
        vciso = vciso - hciso * T0 + dcplp3 * Tr3 - hcplp3 * Tr4
        hciso = hciso - dcplp3 * 2.0# * T0 + hcplp3 * 3.0# * Tr3
        dcplp3 = dcplp3 - hcplp3 * 3.0# * T0
        hcplp3 = hcplp3
        ' 2.326 converts Btu/lb to kJ/kg. Each further 1.8 factor converts one power of
        ' per-degree-Rankine to per-Kelvin, and MolWt turns the mass basis into a molar one.
        lclDataBlock.Ha = vciso * 2.326 * lclDataBlock.MolWt
        lclDataBlock.Hb = hciso * 2.326 * 1.8 * lclDataBlock.MolWt
        lclDataBlock.Hc = dcplp3 * 2.326 * 1.8 * 1.8 * lclDataBlock.MolWt
        lclDataBlock.Hd = hcplp3 * 2.326 * 1.8 * 1.8 * 1.8 * lclDataBlock.MolWt
        lclDataBlock.He = 0.0#
        lclDataBlock.Hf = 0.0#
	End Sub
	
	''' <summary>
	''' Sets Nbp from MolWt with the same split at 120 that EstimateUnknown uses. On a runtime
	''' error, Resume Next skips the failing statement, so Nbp can keep its previous value.
	''' </summary>
	Private Sub EstimateNbp()
		
		On Error GoTo CatchError
		
        Dim CMW2, CMW3, CMW4, CMW5 As Double
		Dim tmwt As Double
		
		
        tmwt = lclDataBlock.MolWt
        CMW2 = tmwt * tmwt
        CMW3 = CMW2 * tmwt
        CMW4 = CMW2 * CMW2
        CMW5 = CMW2 * CMW3
        If tmwt < 120.0# Then
		lclDataBlock.Nbp = 3.17432 + 8.39659 * tmwt - 0.10822 * CMW2 + 0.00101 * CMW3 - 4.896E-06 * CMW4 + 8.438E-09 * CMW5
		Else
		lclDataBlock.Nbp = Math.Exp(0.6358 * Math.Log(tmwt) + 2.951)
		End If
		
		Exit Sub
		
CatchError: 
		'triggered if a math error occurs in computing NBP
		Resume Next
	End Sub
	
	Private Sub EstimateStdDensity()
		
        Dim tmwt As Double
        Dim CMW2, CMW3, CMW4, CMW5, CMW6 As Double
        Dim denr As Double

        tmwt = lclDataBlock.MolWt
        CMW2 = tmwt * tmwt
        CMW3 = CMW2 * tmwt
        ' CMW4 to CMW6 are built by repeated multiplication, giving MolWt to the 4th, 5th and 6th
        ' powers.
        CMW4 = tmwt * CMW3
        CMW5 = tmwt * CMW4
        CMW6 = tmwt * CMW5
         
     
        ' Unlike EstimateUnknown, which uses an exponential form above MolWt 120, this uses a
        ' sixth-order polynomial there. denr is a gravity ratio, turned into density by the same
        ' 997.98 factor.
        If (tmwt < 120.0#) Then
            denr = 0.05196 + 0.01509 * tmwt - 0.0001329 * CMW2 + 0.0000005369 * CMW3 - 7.808E-10 * CMW4
        Else
        denr = 0.04981 + 0.01558 * tmwt - 0.0001524 * CMW2 + 8.118E-07 * CMW3 - 2.39E-09 * CMW4 + 3.651E-12 * CMW5 - 2.257E-15 * CMW6
        End If


        lclDataBlock.StdDensity = denr * 997.98
		
	End Sub
	
    Private Sub EstimateViscCoeffs()


        Dim For_Come As Integer
        Dim S As Short

        For_Come = 0
        ' For_Come is passed to ViscParam as 1 only when ItemType, trimmed, is exactly "HC", and
        ' as 0 otherwise.
        If Trim(lclDataBlock.ItemType) = "HC" Then
            For_Come = 1
        End If
        ' Every property, including ViscA and ViscB, is passed in from lclDataBlock; the viscosity
        ' fields are handed to ViscParam together with the rest.
        S = ViscParam(For_Come, lclDataBlock.MolWt, lclDataBlock.Tc, lclDataBlock.pc, lclDataBlock.Vc, lclDataBlock.Vchar, lclDataBlock.Omega, lclDataBlock.OmegaSrk, lclDataBlock.Nbp, lclDataBlock.StdDensity, lclDataBlock.ViscA, lclDataBlock.ViscB)

    End Sub
	
	Private Sub EstimateWatsonK()
		
        ' Nbp × 1.8 gives the boiling point in Rankine, and its cube root is divided by the
        ' gravity ratio. For Nbp 500 and a ratio of 0.8, this gives 900^(1/3) / 0.8 ≈ 12.07.
        lclDataBlock.WatsonK = ((lclDataBlock.Nbp * 1.8) ^ 0.33333) / (lclDataBlock.StdDensity / 997.98)
		
	End Sub
	
    ''' <summary>
    ''' Reads fields in a fixed sequence from a file already open as FileNo, so the file must list
    ''' them in exactly this order with ItemType last. Id is not read and keeps its current value.
    ''' </summary>
    Sub ReadFromText(ByRef FileNo As Short)

        Input(FileNo, lclDataBlock.itemName)
        Input(FileNo, lclDataBlock.MolWt)
        Input(FileNo, lclDataBlock.Tc)
        Input(FileNo, lclDataBlock.pc)
        Input(FileNo, lclDataBlock.Vc)
        Input(FileNo, lclDataBlock.Vchar)
        Input(FileNo, lclDataBlock.Omega)
        Input(FileNo, lclDataBlock.OmegaSrk)
        Input(FileNo, lclDataBlock.Ha)
        Input(FileNo, lclDataBlock.Hb)
        Input(FileNo, lclDataBlock.Hc)
        Input(FileNo, lclDataBlock.Hd)
        Input(FileNo, lclDataBlock.He)
        Input(FileNo, lclDataBlock.Hf)
        Input(FileNo, lclDataBlock.S)
        Input(FileNo, lclDataBlock.Nbp)
        Input(FileNo, lclDataBlock.StdDensity)
        Input(FileNo, lclDataBlock.WatsonK)
        Input(FileNo, lclDataBlock.ViscA)
        Input(FileNo, lclDataBlock.ViscB)

        Input(FileNo, lclDataBlock.ItemType)

    End Sub
	
    Private Sub Class_Terminate_Renamed()
        Component = Nothing

    End Sub
	
    ''' <summary>
    ''' On a runtime error the assignment is skipped and the function returns 0. Nbp is raised to a
    ''' negative power and sg to a positive one, so Pc falls as the boiling point rises and grows
    ''' with gravity.
    ''' </summary>
    Private Function PcApi(ByRef Nbp As Double, ByRef sg As Double) As Double
        On Error Resume Next
        PcApi = 55303000.0# * Nbp ^ -2.3125 * sg ^ 2.3201
    End Function
    Private Function PcCavett(ByRef Nbp As Double, ByRef sg As Double) As Double


        On Error Resume Next


        Dim Pc2, pc As Double
        Dim Nbpf, Tr, Api2 As Double

        ' Nbpf is Nbp converted from Kelvin to Fahrenheit, built from the stored field. The shown
        ' callers pass that same field as Nbp. The variable pc holds Nbpf cubed, and Pc2 holds the
        ' API gravity.
        Nbpf = (lclDataBlock.Nbp - 273.15) * 1.8 + 32.0#
        Tr = Nbpf * Nbpf
        pc = Tr * Nbpf
        Pc2 = 141.5 / sg - 131.5

        Api2 = Pc2 * Pc2

        ' Below 1075 °F the fit gives log10 of Pc in psia, which is converted to kPa and then to
        ' units of 100 kPa. Above that, the value is 1.127 times the Lee-Kesler result.
        If Nbpf < 1075.0# Then

            PcCavett = 2.8290406 + 0.00094129109 * Nbpf - 0.0000030474749 * Tr - 0.00002087611 * Pc2 * Nbpf + 0.0000000015184103 * pc + 0.000000011047899 * Pc2 * Tr - 0.000000048271599 * Api2 * Nbpf + 0.00000000013949619 * Api2 * Tr

            PcCavett = 10.0# ^ PcCavett
            PcCavett = PcCavett * 6.894759

            'kPa to 10^2 kPa
            PcCavett = 0.01 * PcCavett

        Else

            PcCavett = 1.127 * PcLeeKesler(Nbp, sg)

        End If

    End Function

    Private Function PcLeeKesler(ByRef Nbp As Double, ByRef sg As Double) As Double


        On Error Resume Next

        Dim vol, Tr2, Tr3, Tr4 As Double
        Dim pc2 As Double
        Dim Nbpf As Double

        ' The exponent is built on the Rankine temperature Tr2. Tr3 and Tr4 are its square and
        ' cube, and pc2 is sg squared.
        Nbpf = (lclDataBlock.Nbp - 273.15) * 1.8 + 32.0#

        'convert to degrees Rankine
        'it is a fahrenheit correlation
        Tr2 = Nbpf + 459.67
        Tr3 = Tr2 * Tr2
        Tr4 = Tr3 * Tr2
        pc2 = sg * sg
        vol = 8.3634 - 0.0566 / sg
        vol = vol - (0.24244 + 2.2898 / sg + 0.11857 / pc2) * 0.001 * Tr2
        vol = vol + (1.4685 + 3.648 / sg + 0.47277 / pc2) * 0.0000001 * Tr3
        vol = vol - (0.42019 + 1.6977 / pc2) * 0.0000000001 * Tr4
        ' Math.Exp yields Pc in psia. For example, 300 psia becomes 2068 kPa and is returned as
        ' 20.68.
        vol = Math.Exp(vol)


        'convert from psia to kPa
        vol = vol * 6.894759

        'kPa to 10^2 kPa
        PcLeeKesler = 0.01 * vol

    End Function

    Private Function TcApi(ByRef Nbp As Double, ByRef sg As Double) As Double

        On Error Resume Next
        ' This is a power law in Nbp and the gravity ratio. For Nbp 400 and sg 0.75, it gives
        ' about 19.06 × 33.98 × 0.902 ≈ 584.
        TcApi = 19.0623 * Nbp ^ 0.58848 * sg ^ 0.3596

    End Function
    Private Function TcCavett(ByRef Nbp As Double, ByRef sg As Double) As Double


        On Error Resume Next

        Dim tc1, tc2, tc3, Api, Api2 As Double

        ' tc2 is Nbp in Fahrenheit, so 373.15 becomes 212, with tc1 and tc3 its square and cube.
        ' Api is the API gravity computed from sg.
        tc2 = (Nbp - 273.15) * 1.8 + 32.0#
        tc1 = tc2 * tc2
        tc3 = tc1 * tc2
        Api = 141.5 / sg - 131.5

        Api2 = Api * Api

        TcCavett = 768.07121 + 1.7133693 * tc2 - 0.0010834003 * tc1 - 0.0089212579 * Api * tc2 _
                + 0.00000038890584 * tc3 + 0.000005309492 * Api * tc1 + 0.0000000327116 * Api2 * tc1

        'even tho its cent - deg fahrenheit, convert from fahrenheit to cent
        TcCavett = TcCavett / 1.8

    End Function
    Private Function VcPitzer(ByRef pc As Double, ByRef Tc As Double, ByRef Omega As Double) As Double
        On Error Resume Next
        'Vc = R*Tc/Pc
        Dim pc2, Pc1 As Double
        ' Pc1 converts pc back from units of 100 kPa to kPa, and pc2 is a critical compressibility
        ' that falls linearly with Omega. For example, Omega 0.3, Tc 600 and pc 20 give 0.267 ×
        ' 600 × 8.314 / 2000 ≈ 0.666.
        Pc1 = pc * 100.0#
        pc2 = 0.291 - 0.08 * Omega
        VcPitzer = pc2 * Tc * 8.314 / Pc1
    End Function
End Class
