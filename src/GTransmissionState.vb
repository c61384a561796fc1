' Holds one cash desk's transmission state (cash desk code, direction and date) and adds, updates
' or deletes it through MTransmission after validation. AddNew and Update require a non-empty cash
' desk code, while Delete has no check. GCommit is passed by reference straight to the storage
' call.
Imports GBasic
Imports GData

<System.Runtime.InteropServices.ProgId("GTransmissionState_NET.GTransmissionState")> _ 
Public Class GTransmissionState


    Private Enum ELabel
        EMandatoryCashDeskCode
    End Enum

#Region "Member variables"
    Private mvarCashDeskCode As GBasic.GBString
    Private mvarTFunction As GTransmissionModel.ETransmissionDirection

    Private mvarTransmissionDate As GBasic.GBDate
#End Region

#Region "Constructors - Destructors"
    ''' <summary>
    ''' Creates both value wrappers so the properties never start as Nothing; the direction keeps
    ''' its enum default.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        mvarCashDeskCode = New GBasic.GBString
        mvarTransmissionDate = New GBasic.GBDate

    End Sub
#End Region

#Region "Properties"
    Public Property CashDeskCode() As GBasic.GBString
        Get
            CashDeskCode = mvarCashDeskCode
        End Get

        Set(ByVal Value As GBasic.GBString)
            mvarCashDeskCode = Value
        End Set

    End Property

    Public Property TFunction() As GTransmissionModel.ETransmissionDirection
        Get
            TFunction = mvarTFunction
        End Get

        Set(ByVal Value As GTransmissionModel.ETransmissionDirection)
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
#End Region

#Region "Methods"
    ''' <summary>
    ''' Validation overwrites the first True. Storage is called only when validation passes, and its
    ''' result becomes the return value.
    ''' </summary>
    Public Function AddNew(ByRef GCommit As Boolean) As Boolean

        AddNew = True

        AddNew = ValidateAddNew()
        If AddNew = True Then
            AddNew = MTransmission.AddNewTransmissionState(Me, GCommit)

        End If

    End Function


    Public Function Delete(ByRef GCommit As Boolean) As Boolean

        Delete = True

        Delete = ValidateDelete()
        If Delete = True Then
            Delete = MTransmission.DeleteTransmissionState(Me, GCommit)

        End If

    End Function


    Public Function Update(ByRef GCommit As Boolean) As Boolean

        Update = True

        Update = ValidateUpdate()
        If Update = True Then
            Update = MTransmission.UpdateTransmissionState(Me, GCommit)

        End If

    End Function


    ''' <summary>
    ''' An empty cash desk code logs EMandatoryCashDeskCode and returns False.
    ''' </summary>
    Private Function Mandatory() As Boolean

        Mandatory = True

        If mvarCashDeskCode.Value = "" Then
            GTI.Error.Init(MMessage, 2, ELabel.EMandatoryCashDeskCode, GBasic.GDeclaration.EErrorLevel.ErrorLevelError, "GTransmissionState", "Mandatory", "", "", 0, "")
            Mandatory = False
        End If

    End Function

    ''' <summary>
    ''' Always True, so a delete reaches storage without any check.
    ''' </summary>
    Private Function ValidateDelete() As Boolean

        ValidateDelete = True

    End Function


    Private Function ValidateUpdate() As Boolean

        ValidateUpdate = Mandatory()

    End Function


    Private Function ValidateAddNew() As Boolean

        ValidateAddNew = Mandatory()

    End Function

#End Region

End Class
