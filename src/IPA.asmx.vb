Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.IO
Imports CRYPTOTOOLSLib
Imports dznet.dziczip
Imports Microsoft.VisualBasic
Imports welvitecUIAccess

''' <summary>
''' Serves a personality catalog and single personalities as SOAP web methods. getCatalog returns
''' the Personalities node from a catalog XML file in the configured working directory.
''' getPersonality checks the caller's license, then loads a manifest from the watch directory,
''' encrypts it, and zips the manifest together with every file it lists into a byte array. Both
''' methods first append a CSV line to the file named by the LogPath setting. VerifyLicense must
''' succeed before CreateServerKey runs, because it supplies the SMTP value for the key. That one
''' key is both the TripleDES key for the manifest and the zip password, and IsPathInFolder keeps
''' each file path built from request input inside its configured folder.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://catalog.example/IPA")> _
Public Class IPA
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' InitializeComponent creates the container that Dispose later releases.
    ''' </summary>
    Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Releases the designer container only on an explicit dispose, not during finalization, and
    ''' then lets the base service clean up.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not (components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Returns the catalog's Personalities node. LID and Filter are accepted but not used in the
    ''' body shown.
    ''' </summary>
    <WebMethod(EnableSession:=True, Description:="Return IPA Catalog")> _
    Public Function getCatalog(ByVal LID As String, ByVal AuthCode As String, ByVal AdminVersion As String, ByVal OrgName As String, ByVal ComputerName As String, ByVal CatalogName As String, ByVal Filter As String) As XmlNode
        Dim LogPath As String = System.Configuration.ConfigurationSettings.AppSettings("LogPath")
        ' Logging is best effort: any failure opening or writing the log is swallowed, so the
        ' catalog request still goes ahead.
        Try
            Dim objWriter As System.IO.StreamWriter
            ' The column header is written only when the log file is first created. Later requests
            ' append a row under it.
            If System.IO.File.Exists(LogPath) = False Then
                objWriter = System.IO.File.CreateText(LogPath)
                Dim strHeader As String = "Date/Time,IP Address,AuthCode,ComputerName,AdminVersion,OrgName,Request"
                objWriter.WriteLine(strHeader)
            Else
                objWriter = System.IO.File.AppendText(LogPath)
            End If
            ' Seven fields in header order, joined with commas and no quoting, so a value that
            ' contains a comma shifts the later columns.
            Dim args(6) As String
            args(0) = (Now.ToString)
            args(1) = Context.Request.UserHostAddress
            args(2) = AuthCode
            args(3) = ComputerName
            args(4) = AdminVersion
            args(5) = OrgName
            ' For example, CatalogName "main" is logged as "getCatalog:main".
            args(6) = "getCatalog" & ":" & CatalogName
            objWriter.WriteLine(Join(args, ","))
            objWriter.Flush()
            objWriter.Close()
        Catch exErr As Exception
        End Try

        ' The setting is concatenated directly and must end in a separator. For example, "D:\ipa\"
        ' & "main" gives "D:\ipa\main.catalog.xml".
        Dim SourcePath As String = System.Configuration.ConfigurationSettings.AppSettings("WorkingDirectory") & CatalogName & ".catalog.xml"
        Dim PersonalitiesNode As XmlNode
        ' The containment check rejects names such as "..\other" that resolve outside the folder.
        ' A missing file also falls through to the fault below.
        If IsPathInFolder(System.Configuration.ConfigurationSettings.AppSettings("WorkingDirectory"), SourcePath) AndAlso System.IO.File.Exists(SourcePath) Then
            Dim doc As XmlDocument = New XmlDocument
            ' A parse error from Load is outside the try below and leaves the method as an
            ' ordinary exception, not the custom fault.
            doc.Load(SourcePath)
            Try
                ' Searches the whole document and takes the first match. If no such element
                ' exists, the result is Nothing and is returned as is.
                PersonalitiesNode = doc.SelectSingleNode("//Personalities")
            Catch ex As Exception
                Throw New System.Web.Services.Protocols.SoapException("Error retrieving Personalities node from local catalog file", System.Web.Services.Protocols.SoapException.ServerFaultCode, Context.Request.Url.AbsoluteUri, ex)
            End Try
        Else
            Throw New System.Web.Services.Protocols.SoapException("Unable to retrieve local catalog file", System.Web.Services.Protocols.SoapException.ServerFaultCode, Context.Request.Url.AbsoluteUri)
        End If
        Return PersonalitiesNode
    End Function

    ''' <summary>
    ''' Return type of getPersonality, serialized back to the client. Size holds a byte count as
    ''' text, Manifest holds the encrypted manifest as hex, and Docs holds the zip file's bytes.
    ''' </summary>
    Structure PersonalityAgent
        Dim Name As String
        Dim Description As String
        Dim Manifest As String
        Dim Version As String
        Dim SuggestedAlias As String
        Dim Size As String
        Dim Author As String
        Dim Keywords As String
        Dim Categories As String
        Dim Published As String
        Dim Docs() As Byte
    End Structure

    ''' <summary>
    ''' Derives a hex string of up to 100 characters from strText. The text is wrapped in fixed
    ''' leading and trailing strings, then fed through 25 independent accumulators, each stored as a
    ''' String and converted back with CDbl at every step. The first intLength characters are
    ''' returned.
    ''' </summary>
    Private Function Hash(ByVal strText As String, ByVal intLength As Integer) As Object
        Dim total00 As String
        Dim total01 As String
        Dim total02 As String
        Dim total03 As String
        Dim total04 As String
        Dim total05 As String
        Dim total06 As String
        Dim total07 As String
        Dim total08 As String
        Dim total09 As String
        Dim total10 As String
        Dim total11 As String
        Dim total12 As String
        Dim total13 As String
        Dim total14 As String
        Dim total15 As String
        Dim total16 As String
        Dim total17 As String
        Dim total18 As String
        Dim total19 As String
        Dim total20 As String
        Dim total21 As String
        Dim total22 As String
        Dim total23 As String
        Dim total24 As String
        Dim oneMB As Long
        Dim i As Integer
        oneMB = 1024 * 1024
        strText = "afkjd" & strText & "fWWsnfi!"
        ' For each character, every accumulator adds the character code and then takes a
        ' multiply-add step modulo 2^20. Each accumulator uses its own multiplier, so the 25
        ' results differ.
        For i = 1 To Len(strText)
            total00 = total00 + Asc(Mid(strText, i, 1))
            total01 = total01 + Asc(Mid(strText, i, 1))
            total02 = total02 + Asc(Mid(strText, i, 1))
            total03 = total03 + Asc(Mid(strText, i, 1))
            total04 = total04 + Asc(Mid(strText, i, 1))
            total05 = total05 + Asc(Mid(strText, i, 1))
            total06 = total06 + Asc(Mid(strText, i, 1))
            total07 = total07 + Asc(Mid(strText, i, 1))
            total08 = total08 + Asc(Mid(strText, i, 1))
            total09 = total09 + Asc(Mid(strText, i, 1))
            total10 = total10 + Asc(Mid(strText, i, 1))
            total11 = total11 + Asc(Mid(strText, i, 1))
            total12 = total12 + Asc(Mid(strText, i, 1))
            total13 = total13 + Asc(Mid(strText, i, 1))
            total14 = total14 + Asc(Mid(strText, i, 1))
            total15 = total15 + Asc(Mid(strText, i, 1))
            total16 = total16 + Asc(Mid(strText, i, 1))
            total17 = total17 + Asc(Mid(strText, i, 1))
            total18 = total18 + Asc(Mid(strText, i, 1))
            total19 = total19 + Asc(Mid(strText, i, 1))
            total20 = total20 + Asc(Mid(strText, i, 1))
            total21 = total21 + Asc(Mid(strText, i, 1))
            total22 = total22 + Asc(Mid(strText, i, 1))
            total23 = total23 + Asc(Mid(strText, i, 1))
            total24 = total24 + Asc(Mid(strText, i, 1))

            ' The largest product, under 2^20 times 1717, stays well inside the exact integer
            ' range of a Double, so Mod gives exact results.
            total00 = (CDbl(total00) * 717 + 717) Mod oneMB
            total01 = (CDbl(total01) * 797 + 797) Mod oneMB
            total02 = (CDbl(total02) * 817 + 817) Mod oneMB
            total03 = (CDbl(total03) * 897 + 897) Mod oneMB
            total04 = (CDbl(total04) * 917 + 917) Mod oneMB
            total05 = (CDbl(total05) * 997 + 997) Mod oneMB
            total06 = (CDbl(total06) * 1017 + 1017) Mod oneMB
            total07 = (CDbl(total07) * 1097 + 1097) Mod oneMB
            total08 = (CDbl(total08) * 1117 + 1117) Mod oneMB
            total09 = (CDbl(total09) * 1197 + 1197) Mod oneMB
            total10 = (CDbl(total10) * 1217 + 1217) Mod oneMB
            total11 = (CDbl(total11) * 1297 + 1297) Mod oneMB
            total12 = (CDbl(total12) * 1317 + 1317) Mod oneMB
            total13 = (CDbl(total13) * 1397 + 1397) Mod oneMB
            total14 = (CDbl(total14) * 1417 + 1417) Mod oneMB
            total15 = (CDbl(total15) * 1497 + 1497) Mod oneMB
            total16 = (CDbl(total16) * 1517 + 1517) Mod oneMB
            total17 = (CDbl(total17) * 1597 + 1597) Mod oneMB
            total18 = (CDbl(total18) * 1617 + 1617) Mod oneMB
            total19 = (CDbl(total19) * 1697 + 1697) Mod oneMB
            total20 = (CDbl(total20) * 1717 + 1717) Mod oneMB
            total21 = (CDbl(total21) * 1111 + 1111) Mod oneMB
            total22 = (CDbl(total22) * 1222 + 1222) Mod oneMB
            total23 = (CDbl(total23) * 1333 + 1333) Mod oneMB
            total24 = (CDbl(total24) * 1444 + 1444) Mod oneMB
        Next i
        ' Seven more mixing rounds run after the input is consumed, with a second set of
        ' multipliers and offsets.
        For i = 1 To 7
            total00 = (CDbl(total00) * 197 + 997) Mod oneMB
            total01 = (CDbl(total01) * 297 + 897) Mod oneMB
            total02 = (CDbl(total02) * 397 + 797) Mod oneMB
            total03 = (CDbl(total03) * 497 + 697) Mod oneMB
            total04 = (CDbl(total04) * 597 + 597) Mod oneMB
            total05 = (CDbl(total05) * 697 + 497) Mod oneMB
            total06 = (CDbl(total06) * 797 + 397) Mod oneMB
            total07 = (CDbl(total07) * 897 + 297) Mod oneMB
            total08 = (CDbl(total08) * 997 + 197) Mod oneMB
            total09 = (CDbl(total09) * 197 + 997) Mod oneMB
            total10 = (CDbl(total10) * 297 + 897) Mod oneMB
            total11 = (CDbl(total11) * 397 + 797) Mod oneMB
            total12 = (CDbl(total12) * 497 + 697) Mod oneMB
            total13 = (CDbl(total13) * 597 + 597) Mod oneMB
            total14 = (CDbl(total14) * 697 + 497) Mod oneMB
            total15 = (CDbl(total15) * 797 + 397) Mod oneMB
            total16 = (CDbl(total16) * 897 + 297) Mod oneMB
            total17 = (CDbl(total17) * 997 + 197) Mod oneMB
            total18 = (CDbl(total18) * 197 + 997) Mod oneMB
            total19 = (CDbl(total19) * 297 + 897) Mod oneMB
            total20 = (CDbl(total20) * 397 + 797) Mod oneMB
            total21 = (CDbl(total21) * 497 + 697) Mod oneMB
            total22 = (CDbl(total22) * 597 + 597) Mod oneMB
            total23 = (CDbl(total23) * 697 + 497) Mod oneMB
            total24 = (CDbl(total24) * 797 + 397) Mod oneMB
        Next i
        Dim newHash As String
        ' Each accumulator can reach five hex digits. Right keeps the low four, so 0x1A2B3 becomes
        ' "A2B3" and 0x2F is padded to "002F", giving exactly 4 characters per accumulator.
        newHash = Right("0000" & Hex(total00), 4)
        newHash = newHash & Right("0000" & Hex(total01), 4)
        newHash = newHash & Right("0000" & Hex(total02), 4)
        newHash = newHash & Right("0000" & Hex(total03), 4)
        newHash = newHash & Right("0000" & Hex(total04), 4)
        newHash = newHash & Right("0000" & Hex(total05), 4)
        newHash = newHash & Right("0000" & Hex(total06), 4)
        newHash = newHash & Right("0000" & Hex(total07), 4)
        newHash = newHash & Right("0000" & Hex(total08), 4)
        newHash = newHash & Right("0000" & Hex(total09), 4)
        newHash = newHash & Right("0000" & Hex(total10), 4)
        newHash = newHash & Right("0000" & Hex(total11), 4)
        newHash = newHash & Right("0000" & Hex(total12), 4)
        newHash = newHash & Right("0000" & Hex(total13), 4)
        newHash = newHash & Right("0000" & Hex(total14), 4)
        newHash = newHash & Right("0000" & Hex(total15), 4)
        newHash = newHash & Right("0000" & Hex(total16), 4)
        newHash = newHash & Right("0000" & Hex(total17), 4)
        newHash = newHash & Right("0000" & Hex(total18), 4)
        newHash = newHash & Right("0000" & Hex(total19), 4)
        newHash = newHash & Right("0000" & Hex(total20), 4)
        newHash = newHash & Right("0000" & Hex(total21), 4)
        newHash = newHash & Right("0000" & Hex(total22), 4)
        newHash = newHash & Right("0000" & Hex(total23), 4)
        newHash = newHash & Right("0000" & Hex(total24), 4)
        ' With 25 groups of 4 there are 100 characters. An intLength of 8 keeps only the groups
        ' from total00 and total01.
        Hash = Left(newHash, intLength)
    End Function

    ''' <summary>
    ''' Returns True and fills SMTP when the auth code matches and the license is valid. Otherwise
    ''' it returns False and sets LicenseError, and SMTP is left untouched.
    ''' </summary>
    Private Function VerifyLicense(ByVal LID As String, ByVal AuthCode As String, ByRef SMTP As String, ByRef LicenseError As String) As Boolean
        Try
            Dim _License As AgentLicense = New AgentLicense
            With _License
                ' The conversion to Short throws on non-numeric or out-of-range LIDs. The catch
                ' below turns that into the exception message.
                .GetAgentLicense(CType(LID, Short))
                Dim saveAuthCode As String = .AgentAuthNumber & .AgentAuthSuffix
                ' The comparison is case-sensitive against the upper-cased stored number plus
                ' suffix, so a lowercase AuthCode fails. A mismatch is reported before license
                ' validity is checked.
                If AuthCode.CompareTo(saveAuthCode.ToUpper) <> 0 Then
                    LicenseError = "AuthCode mismatch"
                    Return False
                End If
                If .LicenseIsValid = False Then
                    LicenseError = "LicenseID is not valid"
                    Return False
                End If
                LicenseError = ""
                SMTP = .AgentSMTP
                Return True
            End With
        Catch exError As Exception
            ' Any failure while loading the license is reported as a plain False with the
            ' exception text.
            LicenseError = (exError.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when FilePath resolves to a location under BaseFolder. The comparison ignores case, and
    ''' any path error gives False.
    ''' </summary>
    Private Function IsPathInFolder(ByVal BaseFolder As String, ByVal FilePath As String) As Boolean
        Try
            ' Appending "x" makes GetDirectoryName return the folder itself when BaseFolder ends
            ' in a separator. For example, "D:\ipa\" becomes "D:\ipa\x" and then "D:\ipa".
            Dim baseDir As String = Path.GetDirectoryName(Path.GetFullPath(BaseFolder & "x"))
            ' The trailing separator stops a sibling such as "D:\ipa2\f" from matching the prefix
            ' "D:\ipa".
            If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString) Then
                baseDir = baseDir & Path.DirectorySeparatorChar.ToString
            End If
            Return Path.GetFullPath(FilePath).ToLower.StartsWith(baseDir.ToLower)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a key of up to 24 characters: 8 hash characters from the lower-cased SMTP value, then
    ''' 8 from a fixed string, then the first 8 characters of AuthCode. A shorter AuthCode gives a
    ''' shorter key.
    ''' </summary>
    Private Function CreateServerKey(ByVal AuthCode As String, ByVal SMTP As String) As String
        Dim KeyPart1, KeyPart2 As String
        KeyPart1 = Hash(LCase(SMTP), 8)
        KeyPart2 = Hash("welvitecAgent", 8)
        Return KeyPart1 & KeyPart2 & Left(AuthCode, 8)
    End Function

    ''' <summary>
    ''' Triple-DES encrypts Input with Key and returns the result in hex form.
    ''' </summary>
    Private Function EncryptString(ByVal Input As String, ByVal Key As String) As String
        Dim objCrypto As CryptoTripleDES = New CryptoTripleDES
        With objCrypto
            .Key = Key
            .OutputFormat = OutputFormat_t.vbxHex
            ' -1 is the COM/VB value for True.
            .Compressed = -1
            .Encrypt(Input)
            Return .Result
        End With
    End Function

    ''' <summary>
    ''' Logs the request, checks the license, then builds the PersonalityAgent from the manifest
    ''' named by FQN and the files it lists.
    ''' </summary>
    <WebMethod(EnableSession:=True, Description:="Return IPA Personality")> _
    Public Function getPersonality(ByVal LID As String, ByVal AuthCode As String, ByVal AdminVersion As String, ByVal OrgName As String, ByVal ComputerName As String, ByVal FQN As String, ByVal strAlias As String) As PersonalityAgent
        Dim LicenseError As String
        Dim smtp As String
        Dim strError As String
        Dim LogPath As String = System.Configuration.ConfigurationSettings.AppSettings("LogPath")
        Try
            Dim objWriter As System.IO.StreamWriter
            If System.IO.File.Exists(LogPath) = False Then
                objWriter = System.IO.File.CreateText(LogPath)
                Dim strHeader As String = "Date/Time,IP Address,AuthCode,ComputerName,AdminVersion,OrgName,Request"
                objWriter.WriteLine(strHeader)
            Else
                objWriter = System.IO.File.AppendText(LogPath)
            End If
            Dim args(6) As String
            args(0) = (Now.ToString)
            args(1) = Context.Request.UserHostAddress
            args(2) = AuthCode
            args(3) = ComputerName
            args(4) = AdminVersion
            args(5) = OrgName
            args(6) = "getPersonality" & ":" & FQN & ":" & strAlias
            objWriter.WriteLine(Join(args, ","))
            objWriter.Flush()
            objWriter.Close()
        Catch exErr As Exception
        End Try

        ' Must run before CreateServerKey, because it supplies the SMTP value. The client fault
        ' message includes the LID and AuthCode that were sent.
        If VerifyLicense(LID, AuthCode, smtp, LicenseError) = False Then
            Throw New System.Web.Services.Protocols.SoapException("License validation failure for LID=" & LID & " and AuthCode=" & AuthCode & ": " & LicenseError, System.Web.Services.Protocols.SoapException.ClientFaultCode, Context.Request.Url.AbsoluteUri)
        End If ' does license permit download

        Dim newPersonality As PersonalityAgent
        ' For example, FQN "a.b" gives WatchDirectory & "manifest.a.b.xml".
        Dim ManifestFilePath = System.Configuration.ConfigurationSettings.AppSettings("WatchDirectory") & "manifest." & FQN & ".xml"
        ' Rejects an FQN that resolves outside the watch directory, and a manifest that does not
        ' exist.
        If IsPathInFolder(System.Configuration.ConfigurationSettings.AppSettings("WatchDirectory"), ManifestFilePath) = False OrElse System.IO.File.Exists(ManifestFilePath) = False Then
            Throw New System.Web.Services.Protocols.SoapException("Manifest not found at " & ManifestFilePath, System.Web.Services.Protocols.SoapException.ServerFaultCode, Context.Request.Url.AbsoluteUri)
        End If
        Try

            'Build a space delimited list of all files listed in the manifest
            'They will get zipped and the docs element will eventually be populated
            Dim RootCommandLinefileSpec As String = System.Configuration.ConfigurationSettings.AppSettings("WatchDirectory") & Replace(FQN, ".", "\") & "\"
            Dim CommandLineFileSpec As New System.Text.StringBuilder
            ' Each path is quoted and followed by a space, so paths that contain spaces survive as
            ' one argument. The manifest itself is always the first entry.
            CommandLineFileSpec.Append("""" & ManifestFilePath & """" & Space(1))
            Dim xd As XmlDocument = New XmlDocument
            Try
                With xd
                    .Load(ManifestFilePath)
                End With

                Dim strMasterKey As String
                strMasterKey = CreateServerKey(AuthCode, smtp)

                Dim MfstNode As XmlNode = xd.SelectSingleNode("//Manifest")
                ' The whole manifest document is encrypted with the same key that later protects
                ' the zip.
                newPersonality.Manifest = EncryptString(xd.OuterXml, strMasterKey)
                With MfstNode.Attributes
                    ' Name, SuggestedAlias and Version are required. If one is missing,
                    ' GetNamedItem yields Nothing, .Value throws, and the request ends in a fault.
                    newPersonality.Name = .GetNamedItem("Name").Value
                    newPersonality.SuggestedAlias = .GetNamedItem("SuggestedAlias").Value
                    newPersonality.Version = .GetNamedItem("Version").Value
                    ' The remaining attributes are optional. If one is absent, its field stays
                    ' Nothing.
                    Try
                        newPersonality.Description = .GetNamedItem("Description").Value
                    Catch exErr As Exception
                        'ignore error
                    End Try
                    Try
                        newPersonality.Author = .GetNamedItem("Author").Value
                    Catch exErr As Exception
                        'ignore error
                    End Try
                    Try
                        newPersonality.Categories = .GetNamedItem("Categories").Value
                    Catch exErr As Exception
                        'ignore error
                    End Try
                    Try
                        newPersonality.Keywords = .GetNamedItem("Keywords").Value
                    Catch exErr As Exception
                        'ignore error
                    End Try
                End With
                ' Formatted with the server's current culture.
                newPersonality.Published = File.GetLastWriteTimeUtc(ManifestFilePath).ToString

                Dim SizeInBytes As Long
                ' Size counts the manifest plus every listed file. FileLen throws if a listed file
                ' is missing, which aborts the request.
                SizeInBytes = FileLen(ManifestFilePath)
                Dim List As XmlNodeList = xd.SelectNodes("//File")
                Dim filepath As String
                Dim i As Integer
                For i = 0 To List.Count - 1
                    ' Each File element's text is joined to the root. For example, "docs\x.txt"
                    ' under "a.b" gives WatchDirectory & "a\b\docs\x.txt".
                    filepath = RootCommandLinefileSpec & List.Item(i).InnerText
                    SizeInBytes += FileLen(filepath)
                    CommandLineFileSpec.Append("""" & filepath & """" & Space(1))
                Next
                newPersonality.Size = SizeInBytes.ToString

                'Now zip the list of files and populate newPersonality.Docs with the zip
                Dim strZipFilePath As String = System.Configuration.ConfigurationSettings.AppSettings("WorkingDirectory") & FQN & "." & Guid.NewGuid.ToString("N") & ".zip"
                ' Checked again because FQN is part of this file name.
                If IsPathInFolder(System.Configuration.ConfigurationSettings.AppSettings("WorkingDirectory"), strZipFilePath) = False Then
                    Throw New System.Web.Services.Protocols.SoapException("Invalid personality name", System.Web.Services.Protocols.SoapException.ClientFaultCode, Context.Request.Url.AbsoluteUri)
                End If
                If System.IO.File.Exists(strZipFilePath) Then
                    System.IO.File.Delete(strZipFilePath)
                End If
                Dim oZip As DZip = New DZip
                ' The server key doubles as the zip password. On failure, strError carries the
                ' zipper's message.
                If oZip.ZipFiles(CommandLineFileSpec.ToString, strMasterKey, strZipFilePath, strError) = CDZipNET.ZIPRESPONSE.ZR_OK Then
                    Dim oFileStream As FileStream = New FileStream(strZipFilePath, FileMode.Open, FileAccess.Read)
                    If oFileStream.CanRead Then
                        ' The array is sized to the whole file, so the zip is returned in a single
                        ' Read.
                        Dim bytes(CInt(oFileStream.Length) - 1) As Byte
                        oFileStream.Read(bytes, 0, oFileStream.Length)
                        oFileStream.Flush()
                        newPersonality.Docs = bytes
                    End If
                    oFileStream.Close()
                Else
                    Throw New System.Web.Services.Protocols.SoapException("Error zipping personality: " & strError, System.Web.Services.Protocols.SoapException.ServerFaultCode, "DZip.vb::ZipFiles")
                End If
                oZip = Nothing
                ' Removes the temporary zip once its bytes have been copied into Docs.
                If System.IO.File.Exists(strZipFilePath) Then
                    System.IO.File.Delete(strZipFilePath)
                End If
                Return newPersonality
            Catch exErrLoadMfst As Exception
                ' Every failure above, including faults this method throws itself, is re-wrapped
                ' here with the message "Error loading manifest".
                Throw New System.Web.Services.Protocols.SoapException("Error loading manifest", System.Web.Services.Protocols.SoapException.ServerFaultCode, exErrLoadMfst)
            End Try
        Catch exErr As Exception
            ' That fault is wrapped once more, so the client sees "Error assembling personality"
            ' with the earlier error as its inner exception.
            Throw New System.Web.Services.Protocols.SoapException("Error assembling personality", System.Web.Services.Protocols.SoapException.ServerFaultCode, exErr)
        End Try
    End Function

End Class
