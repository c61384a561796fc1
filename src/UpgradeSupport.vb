' Holds one shared default instance of each library's global object, created once for the whole
' assembly. MyGBasic and MyGData return the GB and GD members of two of them.
Imports GBasic

Friend Module UpgradeSupport
    Friend GTGlobal_definst As New GTGlobal
    Friend DAODBEngine_definst As New DAO.DBEngine
    Friend GSaleGSLGlobal_definst As New GSale.GSLGlobal
    Friend GBasicGBGlobal_definst As New GBasic.GBGlobal
    Friend GDataGDGlobal_definst As New GData.GDGlobal
    Friend GAccountGAGlobal_definst As New GAccount.GAGlobal
    Friend GInvoicingGIGlobal_definst As New GInvoicing.GIGlobal
    Friend GGCLientGGCGlobal_definst As New GGCLient.GGCGlobal

    Public ReadOnly Property MyGBasic() As GBasic.GGBasic
        Get
            MyGBasic = GBasicGBGlobal_definst.GB
        End Get
    End Property

    Public ReadOnly Property MyGData() As GData.GGData
        Get
            MyGData = GDataGDGlobal_definst.GD
        End Get
    End Property
End Module
