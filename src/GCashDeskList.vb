Option Strict Off
Option Explicit On
''' <summary>
''' One cash desk of a list, with the transmission method of its config. The holders are
''' created here, so they never hold Nothing.
''' </summary>
Public Class GCashDeskList
	Public CashDeskCode As GBasic.GBString
	Public CashDeskLabel As GBasic.GBString
	Public TMethod As GDeclaration.ECurrentTransmission
	Public TransmissionDate As GBasic.GBDate

	Public Sub New()
		CashDeskCode = New GBasic.GBString
		CashDeskLabel = New GBasic.GBString
		TransmissionDate = New GBasic.GBDate
	End Sub
End Class
