' Serves as the COM entry object. Constructing it runs the program's global start-up and opens a
' new file. It then exposes the shared solver, the preferences and one wrapper collection per kind
' of network item as public fields. After that, callers may register a solver status callback and
' an initialisation callback, and both are kept in module-level variables. Errors inside these
' routines are re-raised under fixed codes from 3001 to 3004, so the original error text does not
' reach the caller.
Option Strict On
Option Explicit On

Imports ZenviDex.Enums
Imports System.Runtime.InteropServices

<ProgId("ZenviDex.Application")> Public Class Application
    Public Bleeds As IBleeds
    Public Components As IComponents
    Public Connectors As IConnectors
    Public ControlValves As IControlValves
    Public HorizontalSeparators As IHorizontalSeparators
    Public OrificePlates As IOrificePlates
    Public Pipes As IPipes
    Public ReliefValves As IReliefValves
    Public Scenarios As IScenarios
    Public Solver As ISolver
    Public PreferencesRef As IPreferences
    Public Tees As ITees
    Public Tips As ITips
    Public VerticalSeparators As IVerticalSeparators

    ''' <summary>
    ''' Start-up order matters here. Main, modIface.Initialise and a fresh file all run before
    ''' Solver and PreferencesRef are copied from module-level objects and before the wrapper
    ''' collections are created. Any failure along the way is reported only as error 3001.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error GoTo Errh
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        Main()
        modIface.Initialise()
        Filer.NewFile(False)
        Solver = modGlobal.Solver.Solver
        PreferencesRef = Preferences.myPreferencesRef
        Components = New IComponents
        Scenarios = New IScenarios
        Bleeds = New IBleeds
        Connectors = New IConnectors
        ControlValves = New IControlValves
        HorizontalSeparators = New IHorizontalSeparators
        OrificePlates = New IOrificePlates
        Pipes = New IPipes
        ReliefValves = New IReliefValves
        Tees = New ITees
        Tips = New ITips
        VerticalSeparators = New IVerticalSeparators
        System.Windows.Forms.Application.DoEvents()
        Exit Sub
Errh:
        Err.Raise(vbObjectError + 3001, "FlarenetV8.8.Application", "Initialisation Error")
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Releases the public references; a failure here is reported as 3002.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error GoTo Errh
        Bleeds = Nothing
        Components = Nothing
        Connectors = Nothing
        ControlValves = Nothing
        HorizontalSeparators = Nothing
        OrificePlates = Nothing
        Pipes = Nothing
        ReliefValves = Nothing
        Scenarios = Nothing
        Solver = Nothing
        Tees = Nothing
        Tips = Nothing
        VerticalSeparators = Nothing
        Exit Sub
Errh:
        Err.Raise(vbObjectError + 3002, "FlarenetV8.8.Application", "Termination Error")
    End Sub

    Public Property Visible() As Boolean
        Get
            On Error GoTo Errh
            Visible = IsVisible
            Exit Property
Errh:
            Err.Raise(vbObjectError + 3003, "FlarenetV8.8.Application", "Unexpected Error")
        End Get
        Set(ByVal Value As Boolean)
            On Error GoTo Errh
            IsVisible = Value
            Exit Property
Errh:
            Err.Raise(vbObjectError + 3003, "FlarenetV8.8.Application", "Unexpected Error")
        End Set
    End Property

    ''' <summary>
    ''' The On Error GoTo 0 inside the Nothing branch turns the handler off first. A Nothing
    ''' callback therefore reaches the caller as 3004 instead of being turned into 3003 by Errh.
    ''' </summary>
    Public Sub SetSolverCallback(ByRef Status As ICallBack)
        On Error GoTo Errh
        If Status Is Nothing Then
            On Error GoTo 0
            Err.Raise(vbObjectError + 3004, "FlarenetV8.8.Application", "Unable To Set Solver callback")
        Else
            modGlobal.Status = Status
        End If
        Exit Sub
Errh:
        Err.Raise(vbObjectError + 3003, "FlarenetV8.8.Application", "Unexpected Error")
    End Sub

    ''' <summary>
    ''' Passes straight to modGlobal.Scenarios.DirtyAll; the Scenarios field on this class is not
    ''' involved.
    ''' </summary>
    Public Sub DirtyAllScenarios()
        On Error GoTo Errh
        modGlobal.Scenarios.DirtyAll()
        Exit Sub
Errh:
        Err.Raise(vbObjectError + 3003, "FlarenetV8.8.Application", "Unexpected Error")
    End Sub

    ''' <summary>
    ''' A Nothing argument is refused by raising an error; otherwise the object is stored in
    ''' ILicenseCheck.
    ''' </summary>
    Public Sub SetInitialisationCallback(ByRef InitApp As Initialisation.IInitApplication)
        On Error GoTo Errh
        If InitApp Is Nothing Then
            Err.Raise(vbObjectError + 3004, "FlarenetV8.8.Application", "Initialisation Failed")
        Else
            ILicenseCheck = InitApp
        End If
        Exit Sub
Errh:
        Err.Raise(vbObjectError + 3003, "FlarenetV8.8.Application", "Unexpected Error")
    End Sub

End Class
