' Records the transmission state of one sale configuration: company, configuration name and type,
' cash desk and transmission date. The wrappers are created at declaration, so a new object never
' returns Nothing from these properties. AddNew, Update and Delete each run a private validation
' step first and call MTransmission only when it passes; otherwise they return False. Insert and
' update validation both use Mandatory, while delete validation accepts everything.
Option Explicit On
Option Strict Off
<System.Runtime.InteropServices.ProgId("GSCTransmissionState_NET.GSCTransmissionState")> Public Class GSCTransmissionState
	'local variable(s) to hold property value(s)
	Private mvarCompanyCode As New GBasic.GBString 'local copy
	Private mvarNameConfig As New GBasic.GBString 'local copy
	Private mvarTypeConfig As GDeclaration.ETypeSaleConfig 'local copy
	Private mvarCashDeskCode As New GBasic.GBString 'local copy
	Private mvarTransmissionDate As New GBasic.GBDate 'local copy
	Public Property CompanyCode() As GBasic.GBString
		Get
			CompanyCode = mvarCompanyCode
		End Get
		Set(ByVal Value As GBasic.GBString)
			mvarCompanyCode = Value
		End Set
	End Property
	Public Property NameConfig() As GBasic.GBString
		Get
			NameConfig = mvarNameConfig
		End Get
		Set(ByVal Value As GBasic.GBString)
			mvarNameConfig = Value
		End Set
	End Property
	
	
	Public Property TypeConfig() As GDeclaration.ETypeSaleConfig
		Get
			TypeConfig = mvarTypeConfig
		End Get
		Set(ByVal Value As GDeclaration.ETypeSaleConfig)
			mvarTypeConfig = Value
		End Set
	End Property
	Public Property CashDeskCode() As GBasic.GBString
		Get
			CashDeskCode = mvarCashDeskCode
		End Get
		Set(ByVal Value As GBasic.GBString)
			mvarCashDeskCode = Value
		End Set
	End Property
	
	
	Public Property TransmissionDate() As GBasic.GBDate
		Get
			TransmissionDate = mvarTransmissionDate
		End Get
		Set(ByVal Value As GBasic.GBDate)
			mvarTransmissionDate = Value
		End Set
	End Property
	
	''' <summary>
	''' If Mandatory fails, its error has already been registered and MTransmission is never called.
	''' </summary>
	Public Function AddNew(ByRef GCommit As Boolean) As Boolean
		Dim GOK As Boolean
		
		GOK = True
		
		GOK = ValidateAddNew
		If GOK Then
			GOK = MTransmission.AddNewSCTransmissionState(Me, GCommit)
		End If
		
		AddNew = GOK
	End Function
	
	Private Enum ELabel
		EMandatoryCompanyCode
		EMandatoryNameConfig
	End Enum
	
	''' <summary>
	''' The company code is checked first, and NameConfig is checked only when the company code is
	''' present. As a result, at most one error (number 5, level EImportant) is raised per call.
	''' </summary>
	Private Function Mandatory() As Boolean
		Dim GOK As Boolean
		
		GOK = True
		
		If mvarCompanyCode.Value = "" Then
			GGlobal.GTI.Error.Init(GGlobal.MMessage, 5, ELabel.EMandatoryCompanyCode, GBasic.GDeclaration.EErrorLevel.EImportant, "GSCTransmissionState", "Mandatory", "", "", 0, "")
			GOK = False
		End If
		
		If GOK And mvarNameConfig.Value = "" Then
			GGlobal.GTI.Error.Init(GGlobal.MMessage, 5, ELabel.EMandatoryNameConfig, GBasic.GDeclaration.EErrorLevel.EImportant, "GSCTransmissionState", "Mandatory", "", "", 0, "")
			GOK = False
		End If
		
		Mandatory = GOK
	End Function
	
	Public Function Delete(ByRef GCommit As Boolean) As Boolean
		Dim GOK As Boolean
		
		GOK = True
		
		GOK = ValidateDelete
		If GOK Then
			GOK = MTransmission.DeleteSCTransmissionState(Me, GCommit)
		End If
		
		Delete = GOK
	End Function
	
	''' <summary>
	''' Always passes, so Delete goes straight to MTransmission.
	''' </summary>
	Private Function ValidateDelete() As Boolean
		ValidateDelete = True
	End Function
	
	Public Function Update(ByRef GCommit As Boolean) As Boolean
		Dim GOK As Boolean
		
		GOK = True
		
		GOK = ValidateUpdate
		If GOK Then
			GOK = MTransmission.UpdateSCTransmissionState(Me, GCommit)
		End If
		
		Update = GOK
	End Function
	Private Function ValidateUpdate() As Boolean
		ValidateUpdate = Mandatory
	End Function
	Private Function ValidateAddNew() As Boolean
		ValidateAddNew = Mandatory
	End Function
End Class
