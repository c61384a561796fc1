Option Strict Off
Option Explicit On
''' <summary>
''' The transmission enums that the files name as GDeclaration.X, or unqualified through the
''' project import. Their values are stored in the transmission tables.
''' </summary>
Public Class GDeclaration

	Public Enum EPathType
		EPTGPath = 0
		EPTG7Path = 1
		EPTGSharedPath = 2
		EPTAbsPath = 3
	End Enum

	Public Enum ECurrentTransmission
		ECTNone = 0
		ECTNetwork = 1
		ECTModem = 2
		ECTMail = 3
	End Enum

	Public Enum ETypeOfTransmission
		ETOTNone = 0
		ETOTPartAccount = 1
		ETOTPartInvoice = 2
	End Enum

	Public Enum ETransMode
		ETModeLocal = 0
		ETModeDisk = 1
	End Enum

	Public Enum EFunctionReturn
		EFROk = 0
		EFRBasicError = 1
		EFRUserCancel = 2
		EFRNoZipFiles = 3
		EFRWrongCompanyCode = 4
		EFRWrongSeasonCode = 5
		EFRWrongG7Version = 6
		EFRNoCashStatesValidated = 7
		EFRNoInvoicesValidated = 8
		EFRInvoicesNotConsecutive = 9
	End Enum

	' Stored as a number in SCTransmissionState.TypeConfig; the files name no value.
	Public Enum ETypeSaleConfig
		ETSCNone = 0
	End Enum

	' Written as DIR=n in the planning files; the files name no value.
	Public Enum ETransDir
		ETDNone = 0
	End Enum

	Public Enum EInvoiceStatus
		EISValidated = 1
	End Enum

End Class
