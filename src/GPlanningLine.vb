' One decoded planning entry. CashDesks starts empty so that decoding can add to it directly.
Option Strict Off
Option Explicit On
Public Class GPlanningLine
	Public strModel As String
	Public nDir As GDeclaration.ETransDir
	Public CashDesks As GBasic.GCollectionString

	Public Sub New()
		CashDesks = New GBasic.GCollectionString
	End Sub
End Class
