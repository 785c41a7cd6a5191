' Resets the application's shared model to an empty document holding one default scenario. NewFile
' refuses to run while lclActive is set, clears the file name, and calls ClearObjects to dispose
' and rebuild the global Solver, Scenarios, Nodes, Pipes, Preferences and Components. It then adds
' a scenario and makes it current. Its error handler resumes at the next statement, so a failing
' step is skipped and the function still returns True.
Option Strict Off
Option Explicit On
Public Class clsFiler
	
	Const Ver As Integer = 2
	Dim lclVersion As Integer
	
	Dim lclActive As Boolean
	Public ReadOnly Property Active() As Boolean
		Get
			Active = lclActive
		End Get
	End Property
	Dim lclDataBlock() As Byte
	Dim lclDataPos As Integer
	Dim lclFileName As String
	Public Property FileName() As String
		Get
			FileName = lclFileName
		End Get
		Set(ByVal Value As String)
			lclFileName = Value
		End Set
	End Property
	
	
	Dim readonly_Renamed As Boolean
	
	Public LastDir As String
	
	Dim PFDopen As Boolean
	Public old305 As Boolean
	Private Structure TableView
		Dim Left_Renamed As Integer
		Dim Top As Integer
		Dim Width As Integer
		Dim height As Integer
		Dim Visible As Boolean
		Dim Col As Integer
		Dim row As Integer
	End Structure
	
	
	Private Sub Class_Initialize_Renamed()
		On Error Resume Next
		lclActive = False
	End Sub
	
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	Public Function NewFile(ByRef AutoPrompt As Boolean) As Boolean
		
		On Error GoTo L0
		
		
		' A call made while another is in progress returns False and leaves the model untouched.
		If lclActive Then
			NewFile = False
			Exit Function
		End If
		lclActive = True
		
		readonly_Renamed = False
		
		If AutoPrompt Then
			lclActive = True
		End If
		
		Filer.FileName = vbNullString
		
		ClearObjects()
		
		Dim X As New clsScenario
		
		
		X.itemName = "Default Scenario"
		Scenarios.Add(X, "", -32767, -32767)

		' Index 1 is the scenario just added to the freshly created collection.
		Scenarios.Current = 1
		NewFile = True
		
		
		' The L0 handler resumes after any failing statement, so execution still reaches here and
		' clears the flag.
		lclActive = False
		Exit Function
		
L0: 
		Resume Next
	End Function
	
	Public Sub ClearObjects()
		
		On Error Resume Next
		
		
		Cooperate()
		
		If Not Solver Is Nothing Then
			Solver.Dispose()
			Solver = Nothing
		End If
		' The collections are disposed before their references are set to Nothing below;
		' Preferences and Components are only dropped, not disposed.
		If Not Scenarios Is Nothing Then Scenarios.Dispose()
		If Not Nodes Is Nothing Then Nodes.Dispose()
		If Not Pipes Is Nothing Then Pipes.Dispose()
		
		
		Preferences = Nothing
		Solver = Nothing
		Components = Nothing
		Pipes = Nothing
		Nodes = Nothing
		Scenarios = Nothing
		
		
		
		' Each shared object is rebuilt empty; Scenarios must exist before NewFile adds the
		' default scenario.
		Preferences = New clsPreferences
		Solver = New clsSolver
		Pipes = New clsPipes
		Nodes = New clsNodes
		Scenarios = New clsScenarios
		Components = New clsComponents
		
		Cooperate()
		
	End Sub
	
	Private Sub Class_Terminate_Renamed()
		On Error Resume Next
	End Sub
	Protected Overrides Sub Finalize()
		Class_Terminate_Renamed()
		MyBase.Finalize()
	End Sub
End Class
