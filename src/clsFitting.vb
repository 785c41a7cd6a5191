Option Strict Off
Option Explicit On

''' <summary>
''' Holds a fitting's description and its two loss coefficients; values are stored as given, with no
''' range or sign check.
''' </summary>
Public Class clsFitting
	
	Const Ver As Integer = 1
	
	Dim lclVersion As Integer
	
	
	
	Dim lclDescription As String
	''' <summary>
	''' Each accessor ignores errors instead of raising them to the caller.
	''' </summary>
	Public Property Description() As String
		Get
			On Error Resume Next    'NOTE: Once entering component mode, fittings get all scrambled.
			Description = lclDescription
		End Get
		Set(ByVal Value As String)
			On Error Resume Next    'NOTE: Once entering component mode, fittings get all scrambled.
			lclDescription = Value
		End Set
	End Property
	Dim lclKoffset As Double
	Public Property Koffset() As Double
		Get
			On Error Resume Next    'NOTE: Once entering component mode, fittings get all scrambled.
			Koffset = lclKoffset
		End Get
		Set(ByVal Value As Double)
			On Error Resume Next    'NOTE: Once entering component mode, fittings get all scrambled.
			lclKoffset = Value
		End Set
	End Property
	Dim lclKmultiplier As Double
	Public Property Kmultiplier() As Double
		Get
			On Error Resume Next    'NOTE: Once entering component mode, fittings get all scrambled.
			Kmultiplier = lclKmultiplier
		End Get
		Set(ByVal Value As Double)
			On Error Resume Next    'NOTE: Once entering component mode, fittings get all scrambled.
			lclKmultiplier = Value
		End Set
	End Property
End Class
