' Holds a named flow path linked to a unit-operation object, with an upper-case Key kept in step
' with itemName. Dispose drops the obj reference and also runs on finalization.
Option Strict Off
Option Explicit On
Public Class clsFlowPath
	Dim lclItemName As String
	Public Property itemName() As String
		Get
			itemName = lclItemName
		End Get
		Set(ByVal Value As String)
			lclItemName = Value
			' Key changes only through this setter, so "Pump1" gives Key "PUMP1".
			lclKey = UCase(Value)
		End Set
	End Property
	
	Dim lclKey As String
	ReadOnly Property Key() As String
		Get
			Key = lclKey
		End Get
	End Property
	Public Function ViewName() As String
		ViewName = TrimKey(lclItemName)
	End Function
	
	Public ItemType As Integer
	Public obj As IUnitOp
	
	
	Private Sub Class_Terminate_Renamed()
		Dispose()
	End Sub
	Protected Overrides Sub Finalize()
		Class_Terminate_Renamed()
		MyBase.Finalize()
	End Sub
	Public Sub Dispose()
		On Error Resume Next
		obj = Nothing
	End Sub
	
End Class
