Option Strict Off
Option Explicit On
''' <summary>
''' Account state record of a cash state (table AccountState). Like GPartialTransDate, it runs no
''' validation and hands straight to MTransmission. The holders are created in New.
''' </summary>
<System.Runtime.InteropServices.ProgId("GAccountState_NET.GAccountState")> Public Class GAccountState
	''' <summary>
	''' Each GBasic holder carries its data in Value; PositionNumber is a plain Integer and starts
	''' at 0.
	''' </summary>
	Public Property CompanyCode() As GBasic.GBString
	Public Property InternalRef() As GBasic.GBString
	Public Property UserCode() As GBasic.GBString
	Public Property CashDeskModelCode() As GBasic.GBString
	Public Property CashDeskCode() As GBasic.GBString
	Public Property PositionNumber() As Integer
	Public Property AccountingDate() As GBasic.GBDate
	Public Property TCashDeskCode() As GBasic.GBString
	Public Property TransmissionDate() As GBasic.GBDate
	Public Property Rub() As GBasic.GBBoolean

	''' <summary>
	''' AddNew, Delete and Update each return MTransmission's result unchanged, passing GCommit on
	''' by reference, so whether a commit happens is left to MTransmission.
	''' </summary>
	Public Function AddNew(ByRef GCommit As Boolean) As Boolean
		AddNew = MTransmission.AddNewAccountState(Me, GCommit)
	End Function
	Public Function Delete(ByRef GCommit As Boolean) As Boolean
		Delete = MTransmission.DeleteAccountState(Me, GCommit)
	End Function
	Public Function Update(ByRef GCommit As Boolean) As Boolean
		Update = MTransmission.UpdateAccountState(Me, GCommit)
	End Function

	''' <summary>
	''' Because the holders exist from construction, callers can write CompanyCode.Value at once;
	''' assigning Nothing to such a property later makes that access throw.
	''' </summary>
	Public Sub New()
		CompanyCode = New GBasic.GBString
		InternalRef = New GBasic.GBString
		UserCode = New GBasic.GBString
		CashDeskModelCode = New GBasic.GBString
		CashDeskCode = New GBasic.GBString
		AccountingDate = New GBasic.GBDate
		TCashDeskCode = New GBasic.GBString
		TransmissionDate = New GBasic.GBDate
		Rub = New GBasic.GBBoolean
	End Sub
End Class
