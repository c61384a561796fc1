''' <summary>
''' Packs and unpacks the partial import/export Access database kept under G7Path.
''' BasicZipImportExport compacts GImportExport.mdb in place and zips it into DestinationFile only
''' if compaction succeeds, so the archive always holds the compacted file. BasicUnZipImportExport
''' hands an archive to UnZIPInTemp with G7Path and the "*.*" pattern and returns that call's
''' result.
''' </summary>
<System.Runtime.InteropServices.ProgId("GMCopyGD_NET.GMCopyGD")> Public Class GMCopyGD
    Public Function BasicZipImportExport(ByRef SourcePath As String _
                                            , ByRef DestinationFile As String _
                                            , ByRef multivolume As Boolean) As Boolean
        Dim pCollSourceFiles As GBasic.GCollectionString
        Dim b_OK As Boolean

        pCollSourceFiles = New GBasic.GCollectionString
        b_OK = True

        'On compacte d'abord la base du partiel Import et Export
        pCollSourceFiles.Add(GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb")
        b_OK = GBasicGBGlobal_definst.GB.CompactDatabase(GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb")
        If b_OK Then
            'on Zip le contenu de la base compacté maintenant
            If b_OK Then b_OK = GBasicGBGlobal_definst.GB.ZIPFiles(GBasicGBGlobal_definst.GB.G7Path, pCollSourceFiles, DestinationFile, multivolume, True, False)
            ' When compaction fails, the function name is never assigned, so it returns the
            ' Boolean default, False.
            BasicZipImportExport = b_OK
        End If
    End Function

    Public Function BasicUnZipImportExport(ByRef SourceFile As String) As Boolean
        Dim sDestinationDirectory As String = String.Empty
        BasicUnZipImportExport = GBasicGBGlobal_definst.GB.UnZIPInTemp(SourceFile, GBasicGBGlobal_definst.GB.G7Path, "*.*", True, sDestinationDirectory, False)
    End Function


End Class
