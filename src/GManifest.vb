' Keeps a database dump's creation date and season code in an XML file through XmlSerializer. Save
' writes the instance's public properties to a path, replacing any existing file, and Load reads
' them back into a new instance. Neither method throws: failures are reported through
' MyGBasic.Error and signalled by Nothing or False. Load prohibits DTD processing and uses no XML
' resolver.
Option Strict Off
Option Explicit On

Public Class GManifest


    ''' <summary>
    ''' Date à laquelle le dump a été créé
    ''' </summary>
    Public Property LastUpdateDate() As Date

    ''' <summary>
    ''' Code saison de la bdd
    ''' </summary>
    Public Property SeasonCode() As String

    ''' <summary>
    ''' Returns Nothing both for a missing file and for one that cannot be deserialized, each with
    ''' its own functional message, so callers test for Nothing and read the error object for the
    ''' reason; Finally closes the stream on every path.
    ''' </summary>
    Public Shared Function Load(ByVal path As String) As GManifest
        If (System.IO.File.Exists(path) = False) Then
            MyGBasic.Error.InitWithString("Le fichier manifeste est manquant", GBasic.GDeclaration.EErrorLevel.ErrorLevelFunctional, System.Reflection.MethodBase.GetCurrentMethod().Name, System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, path)
            Return Nothing
        End If
        Dim fs As IO.FileStream = Nothing
        Dim res As GManifest
        Try
            fs = New IO.FileStream(path, IO.FileMode.Open)
            Dim xmlSerializer As New Xml.Serialization.XmlSerializer(GetType(GManifest))
            res = CType(xmlSerializer.Deserialize(Xml.XmlReader.Create(fs, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Prohibit, .XmlResolver = Nothing})), GManifest)
        Catch ex As Exception
            MyGBasic.Error.InitWithString("Le fichier manifeste est invalide", GBasic.GDeclaration.EErrorLevel.ErrorLevelFunctional, System.Reflection.MethodBase.GetCurrentMethod().Name, System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, path)
            Return Nothing
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' FileMode.Create truncates an existing file; on failure the stream is closed, the exception
    ''' text is passed to the error object, and False is returned.
    ''' </summary>
    Public Function Save(ByVal path As String) As Boolean
        Dim fileStream As IO.FileStream = Nothing
        Try
            Dim xmlSerializer As New Xml.Serialization.XmlSerializer(GetType(GManifest))
            fileStream = New IO.FileStream(path, IO.FileMode.Create)
            xmlSerializer.Serialize(fileStream, Me)
            fileStream.Close()
            Return True
        Catch ex As Exception
            If fileStream IsNot Nothing Then fileStream.Close()
            MyGBasic.Error.InitWithString("Error saving manifest: " & ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorLevelFunctional, System.Reflection.MethodBase.GetCurrentMethod().Name, Me.GetType().Name, path, ex.ToString)
            Return False
        End Try
    End Function
End Class
