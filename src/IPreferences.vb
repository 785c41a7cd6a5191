''' <summary>
''' Copies preference values from an FNetActXPrefInputData record onto a clsPreferences object that
''' friend code attaches through PreferencesRef. SetInputData depends on that reference being set
''' first, because each copy goes through myPreferences.
''' </summary>
Public Class IPreferences
    Private myPreferences As clsPreferences

    ' Not exposed through OM
    Friend Property PreferencesRef() As clsPreferences
        Get
            PreferencesRef = Me.myPreferences
        End Get
        Set(ByVal Value As clsPreferences)
            Me.myPreferences = Value
        End Set
    End Property

    Public Sub SetInputData(ByRef prefData As FNetActXPrefInputData)
        myPreferences.DefaultMaterial = prefData.DefaultMaterial
        myPreferences.DefaultSsRoughness = prefData.DefaultSsRoughness
        myPreferences.DefaultCsRoughness = prefData.DefaultCsRoughness
        myPreferences.ShowTotalPressure = prefData.ShowTotalPressure
        myPreferences.ViewPhaseProperties = prefData.ViewPhaseProperties
        myPreferences.AutoFlashSources = prefData.AutoFlashSources
        ' The two Miller values are written to names outside myPreferences, not to members of the
        ' attached preferences object.
        BadMillerK = prefData.BadMillerK
        MillerMode = prefData.MillerMode
    End Sub

    Private Sub Class_Terminate_Renamed()

        myPreferences = Nothing

    End Sub
End Class
