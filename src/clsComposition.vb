''' <summary>
''' Holds one fraction per component, in the order of the global Components collection, on a molar
''' (Basis 0) or mass (Basis 1) basis. The value -32767 marks an unknown fraction. The constructor
''' and Clear fill with it, MolWt, Normalise and sum stop early on it, and ZeroUnknown turns it into
''' zero. clsComponents calls AddComponent and DeleteComponent so the array length tracks the
''' component list. MolWt, MassToMoles and MolesToMass read each component's MolWt by walking
''' Components in step with the fraction index.
''' </summary>
Public Class clsComposition
    Private Const Ver As Integer = 1
    Public Basis As Integer '0 = Molar, 1 = Mass
    Private lclFractionCount As Integer
    Private lclFractions() As Double
    ''' <summary>
    ''' The first fraction becomes 1.0 so a single-component mixture is pure; later ones are
    ''' appended as 0.0, leaving the sum unchanged.
    ''' </summary>
    Public Sub AddComponent()
        On Error Resume Next
        lclFractionCount = lclFractionCount + 1
        ReDim Preserve lclFractions(lclFractionCount - 1)
        If lclFractionCount = 1 Then
            lclFractions(0) = 1.0#
        Else
            lclFractions(lclFractionCount - 1) = 0.0#
        End If
    End Sub
    Public Sub Clear()
        On Error Resume Next
        Dim I As Integer
        For I = 0 To lclFractionCount - 1
            lclFractions(I) = -32767.0#
        Next
    End Sub
    Public Sub Copy(ByRef From As clsComposition)
        On Error Resume Next
        Dim I As Integer
        With From
            ' Copies only as many fractions as this composition already holds, reading From
            ' through its 1-based Fraction property.
            For I = 0 To lclFractionCount - 1
                lclFractions(I) = .Fraction(I + 1)
            Next
            Basis = .Basis
        End With
    End Sub
    Public Function ComponentCount() As Integer
        On Error Resume Next
        ComponentCount = lclFractionCount
    End Function
    ''' <summary>
    ''' Index is 1-based, and later entries shift down one place. For example, deleting 2 from [0.2,
    ''' 0.3, 0.5] leaves [0.2, 0.5], which Normalise scales to about [0.286, 0.714].
    ''' </summary>
    Public Sub DeleteComponent(ByRef Index As Integer)
        On Error Resume Next
        lclFractionCount = lclFractionCount - 1
        If lclFractionCount > 0 Then
            Dim I As Integer
            For I = Index To lclFractionCount
                lclFractions(I - 1) = lclFractions(I)
            Next
            ReDim Preserve lclFractions(lclFractionCount - 1)
        Else
            ' With no components left, the array is released entirely.
            lclFractions = Nothing
        End If
        Call Normalise()
    End Sub
    Public Sub DeleteAllComponent()
        On Error Resume Next
        lclFractionCount = 0
        lclFractions = Nothing
        Call Normalise()
    End Sub
    ''' <summary>
    ''' Index is 1-based, while the backing array is 0-based.
    ''' </summary>
    Default Public Property Fraction(ByVal Index As Integer) As Double
        Get
            Fraction = lclFractions(Index - 1)
        End Get
        Set(ByVal Value As Double)
            lclFractions(Index - 1) = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the internal array itself, so writes through it change this composition.
    ''' </summary>
    Public ReadOnly Property FractionArray() As Double()
        Get
            FractionArray = lclFractions
        End Get
    End Property
    ''' <summary>
    ''' Arr is 0-based and must hold at least ComponentCount values.
    ''' </summary>
    Public Sub FractionsFromArray(ByRef Arr() As Double)
        Dim C As Integer
        For C = 0 To lclFractionCount - 1
            lclFractions(C) = Arr(C)
        Next
    End Sub
    ''' <summary>
    ''' On a molar basis the result is sum(x*MW)/sum(x): for x = 0.5 and 0.5 with MW 16 and 44 that
    ''' gives 30. On a mass basis it is sum(w)/sum(w/MW): for w = 0.5 and 0.5 that gives about
    ''' 23.47. Any unknown fraction returns the marker.
    ''' </summary>
    Public Function MolWt() As Double
        On Error Resume Next
        MolWt = -32767.0#
        If lclFractionCount = 0 Then MolWt = -32767.0#
        Dim Component As clsComponent
        Dim I As Integer
        For I = 0 To lclFractionCount - 1
            If lclFractions(I) = -32767.0# Then Exit Function
        Next
        Dim Total As Double
        Total = 0.0#
        I = 0
        For Each Component In Components
            If Basis = 0 Then ' molar
                Total = Total + lclFractions(I)
            Else
                Total = Total + lclFractions(I) / Component.MolWt
            End If
            I = I + 1
        Next Component
        ' A zero total would divide by zero, so the marker is returned instead.
        If Total = 0 Then Exit Function
        MolWt = 0#
        I = 0
        For Each Component In Components
            If Basis = 0 Then ' molar
                MolWt = MolWt + lclFractions(I) * Component.MolWt
            Else
                MolWt = MolWt + lclFractions(I)
            End If
            I = I + 1
        Next Component
        MolWt = MolWt / Total
    End Function
    ''' <summary>
    ''' Each mass fraction becomes (w/MW)/sum(w/MW), skipping unknowns. For mass fractions 0.5 and
    ''' 0.5 with MW 16 and 44, this gives about 0.733 and 0.267.
    ''' </summary>
    Public Sub MassToMoles()
        On Error Resume Next
        If Basis = 0 Then Exit Sub
        Dim I As Integer
        Dim Component As clsComponent
        Dim Total As Double
        Total = 0.0#
        I = 0
        For Each Component In Components
            If lclFractions(I) <> -32767.0# Then
                Total = Total + lclFractions(I) / Component.MolWt
            End If
            I = I + 1
        Next Component
        I = 0
        For Each Component In Components
            If lclFractions(I) <> -32767.0# Then
                lclFractions(I) = lclFractions(I) / Component.MolWt / Total
            End If
            I = I + 1
        Next Component
        Basis = 0
    End Sub
    ''' <summary>
    ''' Each mole fraction becomes x*MW/sum(x*MW), skipping unknowns, and Basis is then set to mass.
    ''' </summary>
    Public Sub MolesToMass()
        On Error Resume Next
        If Basis = 1 Then Exit Sub
        Dim I As Integer
        Dim Component As clsComponent
        Dim Total As Double
        Total = 0.0#
        I = 0
        For Each Component In Components
            If lclFractions(I) <> -32767.0# Then
                Total = Total + lclFractions(I) * Component.MolWt
            End If
            I = I + 1
        Next Component
        I = 0
        For Each Component In Components
            If lclFractions(I) <> -32767.0# Then
                lclFractions(I) = lclFractions(I) * Component.MolWt / Total
            End If
            I = I + 1
        Next Component
        Basis = 1
    End Sub
    ''' <summary>
    ''' Scales the fractions to sum to 1, but leaves them untouched if any is unknown. For example,
    ''' [2, 2] becomes [0.5, 0.5].
    ''' </summary>
    Public Sub Normalise()
        On Error Resume Next
        Dim C As Integer
        For C = 0 To lclFractionCount - 1
            If lclFractions(C) = -32767.0# Then Exit Sub
        Next
        Dim Total As Double
        Total = 0.0#
        For C = 0 To lclFractionCount - 1
            Total = Total + lclFractions(C)
        Next
        ' A sum within 1e-8 of one counts as already normalised.
        If Math.Abs(Total - 1.0#) < 0.00000001 Then Exit Sub
        ' An all-zero composition is made pure in the first component rather than divided by zero.
        If Total = 0.0# Then
            If lclFractionCount > 0 Then lclFractions(0) = 1.0#
        Else
            For C = 0 To lclFractionCount - 1
                lclFractions(C) = lclFractions(C) / Total
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns -32767 if any fraction is -32767 or -32768; otherwise it returns the plain sum.
    ''' </summary>
    Public Function sum() As Double
        On Error Resume Next
        Dim C As Integer
        For C = 0 To lclFractionCount - 1
            Dim v As Double = lclFractions(C)
            If v = -32767.0# Or v = -32768.0# Then sum = -32767.0# : Exit Function
        Next
        sum = 0.0#
        For C = 0 To lclFractionCount - 1
            sum = sum + lclFractions(C)
        Next
    End Function
    Public Sub ZeroUnknown()
        On Error Resume Next
        Dim I As Integer
        For I = 0 To lclFractionCount - 1
            If lclFractions(I) = -32767.0# Then lclFractions(I) = 0.0#
        Next
    End Sub
    ''' <summary>
    ''' True when any mole fraction exceeds 0.95. A mass-basis composition is first converted on a
    ''' copy, so this one keeps its basis.
    ''' </summary>
    Public Function IsAlmostPure() As Boolean
        On Error Resume Next
        Dim I As Short
        If Basis = 1 Then ' Mass
            Dim ltComp As clsComposition, lmComp As New clsComposition
            ltComp = lmComp
            ltComp.Copy(Me) : ltComp.MassToMoles()
            For I = 1 To ltComp.ComponentCount
                If ltComp.Fraction(I) > 0.95 Then Return True
            Next
        Else
            For I = 1 To lclFractionCount
                If lclFractions(I - 1) > 0.95 Then Return True
            Next
        End If
        Return False
    End Function
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        Basis = 0
        ' The size comes from the current global component count, and every fraction starts as the
        ' unknown marker.
        lclFractionCount = Components.Count
        If lclFractionCount > 0 Then
            ReDim lclFractions(lclFractionCount - 1)
            Dim I As Integer
            For I = 0 To lclFractionCount - 1
                lclFractions(I) = -32767.0#
            Next
        End If
    End Sub
    Public Sub New()
        Call Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        lclFractions = Nothing
    End Sub
End Class
