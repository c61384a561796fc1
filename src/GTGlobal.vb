' Exposes the shared GGTransmission instance. The first construction creates that instance and
' sets InitOK to False, and later constructions reuse it unchanged.
Option Strict Off
Option Explicit On
Public Class GTGlobal
	Public ReadOnly Property GT() As GGTransmission
		Get
			Return GGlobal.GTI
		End Get
	End Property
	
	
	Private Sub Class_Initialize()
		If GGlobal.GTI Is Nothing Then
			GGlobal.GTI = New GGTransmission
			GGlobal.InitOK = False
		End If
	End Sub
	Public Sub New()
		Class_Initialize()
	End Sub
	
End Class
