' Holds the connection settings used to transmit to a cash desk: network path or FTP host, user,
' password, current mode and an FTP flag. Two shared lookups fill an instance supplied by the
' caller. FindByCashDeskCode reads the stored configuration. FindForDestination builds an FTP
' configuration from company data when an FTP-enabled desk sends to its company's central desk,
' and otherwise falls back to the destination's stored configuration. FoundInTransmissionConfig
' decides whether Update updates or inserts and whether Delete touches storage at all.
Option Explicit On
Option Strict Off
Imports GData
<System.Runtime.InteropServices.ProgId("GTransmissionConfig_NET.GTransmissionConfig")> Public Class GTransmissionConfig
	'local variable(s) to hold property value(s)
	Private mvarCompanyCode As GBasic.GBString 'local copy
	Private mvarCashDeskCode As GBasic.GBString 'local copy
	Private mvarNetworkPath As GBasic.GBString 'local copy
	Private mvarUserModem As GBasic.GBString 'local copy
	Private mvarPassword As GBasic.GBString 'local copy
	Private mvarCurrent As GDeclaration.ECurrentTransmission 'local copy
	Private mvarUseFTP As GBasic.GBBoolean 'local copy
	Private _foundInTransmissionConfig As Boolean

	''' <summary>
	''' Simply delegates, so both the return value and how TransmissionConfig gets filled depend on
	''' FindTransmissionConfig.
	''' </summary>
	Public Shared Function FindByCashDeskCode(CompanyCode As GBasic.GBString, CashDeskCode As GBasic.GBString, ByRef TransmissionConfig As GTransmissionConfig) As Boolean
		Return GGlobal.MTransmission.FindTransmissionConfig(CompanyCode, CashDeskCode, TransmissionConfig)
	End Function

	''' <summary>
	''' The FTP branch writes through TransmissionConfig's properties, so the caller must pass an
	''' existing instance. That branch needs cashDesk.UseFtp, a destination, a company with
	''' FtpEnabled, and a destination that matches the company's central desk on both code and
	''' company code. For example, desk "02" of company "C1" sending to central desk "01" of "C1"
	''' gets its host, user and password from the company. This path does not change
	''' FoundInTransmissionConfig.
	''' </summary>
	Public Shared Function FindForDestination(cashDesk As GCashDesk, destination As GCashDesk, ByRef TransmissionConfig As GTransmissionConfig) As Boolean

		If cashDesk.UseFtp And destination IsNot Nothing Then
			Dim company As GCompany = GDataProxy.GetCompany(cashDesk.CompanyCode)
			Dim centralOriginal As GCashDesk = GDataProxy.GetCentral(cashDesk.CompanyCode.Value)

			If company IsNot Nothing AndAlso company.FtpEnabled AndAlso destination.Code.Value = centralOriginal.Code.Value _
				AndAlso destination.CompanyCode.Value = centralOriginal.CompanyCode.Value Then

				' Both codes come from the sending desk, not from the destination.
				TransmissionConfig.CompanyCode.Value = cashDesk.CompanyCode.Value
				TransmissionConfig.CashDeskCode.Value = cashDesk.Code.Value
				TransmissionConfig.Current = GDeclaration.ECurrentTransmission.ECTNetwork
				TransmissionConfig.UseFTP.Value = True

				TransmissionConfig.NetworkPath.Value = company.FtpHost
				TransmissionConfig.UserModem.Value = company.FtpUser
				TransmissionConfig.Password.Value = company.FtpPassword

				Return True
			End If
		End If
		' Any other case falls back to the stored config of the destination till; with no
		' destination there is none.
		If destination Is Nothing Then Return False
		Return GGlobal.MTransmission.FindTransmissionConfig(destination.CompanyCode, destination.Code, TransmissionConfig)
	End Function

	''' <summary>
	''' The setter is Friend, so only code in this assembly can record whether the settings were
	''' loaded from storage.
	''' </summary>
	Public Property FoundInTransmissionConfig As Boolean
		Get
			Return _foundInTransmissionConfig
		End Get
		Friend Set(ByVal Value As Boolean)
			_foundInTransmissionConfig = Value
		End Set
	End Property

	Public Property CompanyCode() As GBasic.GBString
		Get
			CompanyCode = mvarCompanyCode
		End Get
		Set(ByVal Value As GBasic.GBString)
			mvarCompanyCode = Value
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


	Public Property NetworkPath() As GBasic.GBString
		Get
			NetworkPath = mvarNetworkPath
		End Get
		Set(ByVal Value As GBasic.GBString)
			mvarNetworkPath = Value
		End Set
	End Property


	Public Property UserModem() As GBasic.GBString
		Get
			UserModem = mvarUserModem
		End Get
		Set(ByVal Value As GBasic.GBString)
			mvarUserModem = Value
		End Set
	End Property


	Public Property Password() As GBasic.GBString
		Get
			Password = mvarPassword
		End Get
		Set(ByVal Value As GBasic.GBString)
			mvarPassword = Value
		End Set
	End Property

	Public Property Current() As GDeclaration.ECurrentTransmission
		Get
			Current = mvarCurrent
		End Get
		Set(ByVal Value As GDeclaration.ECurrentTransmission)
			mvarCurrent = Value
		End Set
	End Property

	Public Property UseFTP() As GBasic.GBBoolean
		Get
			UseFTP = mvarUseFTP
		End Get
		Set(ByVal Value As GBasic.GBBoolean)
			mvarUseFTP = Value
		End Set
	End Property

	Public Function AddNew(ByRef GCommit As Boolean) As Boolean
		Dim GOK As Boolean

		GOK = True

		GOK = ValidateAddNew()
		If GOK Then
			GOK = MTransmission.AddNewTransmissionConfig(Me, GCommit)
		End If

		AddNew = GOK

	End Function

	Private Enum ELabel
		EMandatoryCompanyCode
		EMandatoryCashDeskCode
	End Enum

	''' <summary>
	''' The company code is checked first. When it is missing, the cash desk code is not checked, so
	''' at most one error (number 4) is raised.
	''' </summary>
	Private Function Mandatory() As Boolean
		Dim GOK As Boolean

		GOK = True

		If mvarCompanyCode.Value = "" Then
			GGlobal.GTI.Error.Init(GGlobal.MMessage, 4, ELabel.EMandatoryCompanyCode, GBasic.GDeclaration.EErrorLevel.EImportant, "GTransmissionConfig", "Mandatory", "", "", 0, "")
			GOK = False
		ElseIf mvarCashDeskCode.Value = "" Then
			GGlobal.GTI.Error.Init(GGlobal.MMessage, 4, ELabel.EMandatoryCashDeskCode, GBasic.GDeclaration.EErrorLevel.EImportant, "GTransmissionConfig", "Mandatory", "", "", 0, "")
			GOK = False
		End If
		Mandatory = GOK
	End Function

	''' <summary>
	''' A configuration that was never loaded from storage returns True, with no validation and no
	''' delete.
	''' </summary>
	Public Function Delete(ByRef GCommit As Boolean) As Boolean
		Dim GOK As Boolean

		If Not FoundInTransmissionConfig Then Return True
		GOK = True

		GOK = ValidateDelete()
		If GOK Then
			GOK = MTransmission.DeleteTransmissionConfig(Me, GCommit)
		End If

		Delete = GOK
	End Function

	Private Function ValidateDelete() As Boolean
		ValidateDelete = True
	End Function

	''' <summary>
	''' Acts as an upsert. After validation passes, it updates the stored row if the settings were
	''' loaded from one, and inserts them otherwise.
	''' </summary>
	Public Function Update(ByRef GCommit As Boolean) As Boolean
		Dim GOK As Boolean

		GOK = True

		GOK = ValidateUpdate()
		If GOK Then
			If FoundInTransmissionConfig Then
				GOK = MTransmission.UpdateTransmissionConfig(Me, GCommit)
			Else
				GOK = MTransmission.AddNewTransmissionConfig(Me, GCommit)

			End If
		End If

		Update = GOK
	End Function
	Private Function ValidateUpdate() As Boolean
		ValidateUpdate = Mandatory()
	End Function
	Private Function ValidateAddNew() As Boolean
		ValidateAddNew = Mandatory()
	End Function
	''' <summary>
	''' Every wrapper is allocated before its value is set. The defaults are empty strings, ECTNone
	''' and UseFTP False, and FoundInTransmissionConfig starts as False.
	''' </summary>
	Public Sub New()
		mvarCompanyCode = New GBasic.GBString
		mvarCashDeskCode = New GBasic.GBString
		mvarNetworkPath = New GBasic.GBString
		mvarUserModem = New GBasic.GBString
		mvarPassword = New GBasic.GBString
		mvarUseFTP = New GBasic.GBBoolean

		mvarCompanyCode.Value = ""
		mvarCashDeskCode.Value = ""
		mvarNetworkPath.Value = ""
		mvarUserModem.Value = ""

		mvarPassword.Value = ""

		mvarCurrent = GDeclaration.ECurrentTransmission.ECTNone

		mvarUseFTP.Value = False

	End Sub
End Class
