' Holds a company code, a transmission type and a transmission date, and hands the whole object to
' MTransmission to insert, delete or update it, passing the caller's GCommit flag by reference.
' The constructor must create the GBString and GBDate wrappers before Class_Initialize runs,
' because the initializer writes defaults through their Value members.
Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.ProgId("GPartialTransDate_NET.GPartialTransDate")> Public Class GPartialTransDate
	'local variable(s) to hold property value(s)
	Private mvarCompanyCode As GBasic.GBString 'local copy
	Private mvarTFunction As GDeclaration.ETypeOfTransmission 'local copy
	Private mvarTransmissionDate As GBasic.GBDate 'local copy
	Public Property CompanyCode() As GBasic.GBString
		Get
			CompanyCode = mvarCompanyCode
		End Get
		Set(ByVal Value As GBasic.GBString)
			mvarCompanyCode = Value
		End Set
	End Property
	Public Property TFunction() As GDeclaration.ETypeOfTransmission
		Get
			TFunction = mvarTFunction
		End Get
		Set(ByVal Value As GDeclaration.ETypeOfTransmission)
			mvarTFunction = Value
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
	''' No field check runs before the call, so the result is exactly what MTransmission returns.
	''' The same holds for Delete and Update.
	''' </summary>
	Public Function AddNew(ByRef GCommit As Boolean) As Boolean
		AddNew = MTransmission.AddNewPartialTransDate(Me, GCommit)
	End Function
	Public Function Delete(ByRef GCommit As Boolean) As Boolean
		Delete = MTransmission.DeletePartialTransDate(Me, GCommit)
	End Function
	Public Function Update(ByRef GCommit As Boolean) As Boolean
		Update = MTransmission.UpdatePartialTransDate(Me, GCommit)
	End Function

	''' <summary>
	''' Defaults are an empty company code, ETOTNone and OLE Automation date zero,
	''' Date.FromOADate(0), which is 30 December 1899.
	''' </summary>
	Private Sub Class_Initialize()
		mvarCompanyCode.Value = ""
		mvarTFunction = GDeclaration.ETypeOfTransmission.ETOTNone
		mvarTransmissionDate.Value = Date.FromOADate(0)
	End Sub
	''' <summary>
	''' Allocation has to come first. Calling Class_Initialize on the Nothing fields would fail when
	''' it sets .Value.
	''' </summary>
	Public Sub New()
		mvarCompanyCode = New GBasic.GBString
		mvarTransmissionDate = New GBasic.GBDate
		Class_Initialize()
	End Sub
End Class
