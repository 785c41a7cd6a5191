''' <summary>
''' Holds one phase's composition and physical properties, using -32767 to mark any property not yet
''' set. Construction and Clear both reset every property to that marker, and Copy takes values from
''' another phase into this instance's existing composition object.
''' </summary>
Public Class clsPhase
    Private Const Ver As Integer = 1
    Private lclVersion As Integer
    Public Composition As clsComposition
    Public density As Double    'lbm/ft³ or kg/m³
    Public Enthalpy As Double
    Public Entropy As Double
    Public Fraction As Double
    Public HeatCap As Double    'J/kg/K
    Public MolWt As Double
    Public SurfTen As Double    'dynes/cm
    Public ThermCond As Double  'w/m/K
    Public Viscosity As Double  'Pas
    Public Zfactor As Double    'Z-factor
    Public Sub Clear()
        ' Reuses the existing composition object rather than creating a new one.
        Composition.Clear()
        density = -32767
        Enthalpy = -32767
        Entropy = -32767
        Fraction = -32767
        HeatCap = -32767
        MolWt = -32767
        SurfTen = -32767
        ThermCond = -32767
        Viscosity = -32767
        Zfactor = -32767
    End Sub
    Public Sub Copy(ByRef From As clsPhase)
        ' Any failing assignment, such as one on a Nothing source, is skipped, so a copy can
        ' finish partly done without raising an error.
        On Error Resume Next
        With From
            Composition.Copy(.Composition)
            density = .density
            Enthalpy = .Enthalpy
            Entropy = .Entropy
            Fraction = .Fraction
            HeatCap = .HeatCap
            MolWt = .MolWt
            SurfTen = .SurfTen
            ThermCond = .ThermCond
            Viscosity = .Viscosity
            Zfactor = .Zfactor
        End With
    End Sub

    ''' <summary>
    ''' Gives each phase its own composition object, which Clear depends on being set.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        lclVersion = Ver
        Composition = New clsComposition
        density = -32767
        Enthalpy = -32767
        Entropy = -32767
        Fraction = -32767
        HeatCap = -32767
        MolWt = -32767
        SurfTen = -32767
        ThermCond = -32767
        Viscosity = -32767
        Zfactor = -32767
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        Composition = Nothing
    End Sub

End Class
