Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Shared helpers for the host and in-process tests. FillStore builds a sample watched store, and
''' WaitFor polls for results that change asynchronously.
''' </summary>
Public Module Fixtures

	' A store as the README describes it, with entries whose manifest is missing or not named.
	Public Sub FillStore(ByVal store As String)
		' Creating the deepest folder also creates the store and acme/helper. Paths are joined by
		' concatenation, so store must end with a separator.
		Directory.CreateDirectory(store & "acme/helper/sub")
		File.WriteAllText(store & "acme/helper/readme.txt", "hello")
		' readme.txt (5 bytes) and data.bin (6 bytes) add up to the Size of 11 that the tests
		' expect. The 11-byte file in sub would make it 22 if subfolders were counted.
		File.WriteAllText(store & "acme/helper/data.bin", "123456")
		File.WriteAllText(store & "acme/helper/sub/notcounted.txt", "not counted")
		File.WriteAllText(store & "manifest.acme.helper.xml", "<Manifest Name=""Helper"" SuggestedAlias=""helper"" Version=""1.0"" Author=""Acme"">" &
			"<FQN>acme.helper</FQN><File>readme.txt</File><File>data.bin</File></Manifest>")
		' Of the three entries, only the middle one names an existing manifest file. The tests
		' expect it to be the only one to reach the catalog.
		File.WriteAllText(store & "personalities.xml", "<Personalities><Personality Manifest=""manifest.missing.xml"" />" &
			"<Personality Manifest=""manifest.acme.helper.xml"" /><Personality Manifest="""" /></Personalities>")
	End Sub

	''' <summary>
	''' Calls condition every 200 ms for up to 15 seconds and returns False on timeout. An exception
	''' from the condition counts as not yet true, for example while the site is restarting.
	''' </summary>
	Public Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
		Dim until As Date = Now.AddSeconds(15)
		Do
			Try
				If condition() Then Return True
			Catch
			End Try
			Threading.Thread.Sleep(200)
		Loop While Now < until
		Return False
	End Function

End Module

' Serves a copy of the built site with deploy/start on ports of its own, its Web.config pointing at
' temporary folders.
Public Class Host
	Implements IDisposable

	''' <summary>
	''' Each Host gets its own GUID-named folder. The trailing slash lets the fields below append to
	''' it directly.
	''' </summary>
	Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ipa-" & Guid.NewGuid.ToString("N")) & "/"
	Public ReadOnly Site As String = Root & "site/"
	Public ReadOnly Store As String = Root & "store/"
	Public ReadOnly LogPath As String = Root & "log/requests.csv"
	Private ReadOnly Repo As String = AppDomain.CurrentDomain.BaseDirectory

	Public Sub New()
		' Climbs one directory per pass from the test binaries until deploy/start is found.
		' TrimEnd matters because GetDirectoryName of a path ending in "/" returns that same
		' directory, and the loop would not advance.
		Do Until File.Exists(Path.Combine(Repo, "deploy/start"))
			Repo = Path.GetDirectoryName(Repo.TrimEnd("/"c))
		Loop
		' Creating site/bin also creates Root and Site.
		Directory.CreateDirectory(Site & "bin")
		For Each name As String In {"Global.asax", "IPA.asmx"}
			File.Copy(Path.Combine(Repo, "src", name), Site & name)
		Next
		For Each dll As String In Directory.GetFiles(Path.Combine(Repo, "src/bin"), "*.dll")
			File.Copy(dll, Site & "bin/" & Path.GetFileName(dll))
		Next
		' Points the site's watch, work and log locations into Root. The values are spliced into
		' attributes unescaped.
		File.WriteAllText(Site & "Web.config", "<configuration><appSettings>" &
			"<add key=""WatchDirectory"" value=""" & Store & """ /><add key=""WorkingDirectory"" value=""" & Root & "work/"" />" &
			"<add key=""LogPath"" value=""" & LogPath & """ /></appSettings></configuration>")
		' The store is filled before deploy, so the first catalog the site serves already holds
		' the sample entries.
		FillStore(Store)
		' deploy/start takes its settings as environment assignments before the command. Port
		' 18080 must match the URL in Soap. On a non-zero exit, the mono log becomes the exception
		' text.
		If Deploy("SITE=" & Site & " PORT=18080 FCGI_PORT=19000 RUN=" & Root & "run bash deploy/start") <> 0 Then
			Throw New Exception(File.ReadAllText(Root & "run/mono.log"))
		End If
	End Sub

	Private Function Deploy(ByVal command As String) As Integer
		' The command is wrapped in double quotes for bash -c, so it must not contain double
		' quotes itself.
		Dim start As New ProcessStartInfo("bash", "-c """ & command & """")
		start.WorkingDirectory = Repo
		start.UseShellExecute = False
		Using shell As Process = Process.Start(start)
			shell.WaitForExit()
			Return shell.ExitCode
		End Using
	End Function

	' Posts a SOAP 1.1 request as a client does and returns the answer, a fault's too.
	Public Function Soap(ByVal method As String, ByVal lid As String, ByVal authCode As String, ByVal rest As String) As String
		Dim request As HttpWebRequest = WebRequest.Create("http://127.0.0.1:18080/IPA.asmx")
		request.Method = "POST"
		request.ContentType = "text/xml; charset=utf-8"
		' The SOAPAction is the quoted service namespace plus the method name. It must agree with
		' the namespace on the body element.
		request.Headers("SOAPAction") = """http://catalog.example/IPA/" & method & """"
		' lid, authCode and rest are inserted as raw XML, so rest carries method-specific
		' elements. AdminVersion, OrgName and ComputerName are fixed to the values the log
		' assertions look for.
		Dim body As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
			"<" & method & " xmlns=""http://catalog.example/IPA""><LID>" & lid & "</LID><AuthCode>" & authCode & "</AuthCode>" &
			"<AdminVersion>2.0</AdminVersion><OrgName>Org</OrgName><ComputerName>PC1</ComputerName>" & rest & "</" & method & "></soap:Body></soap:Envelope>"
		Using stream As Stream = request.GetRequestStream
			Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
			stream.Write(bytes, 0, bytes.Length)
		End Using
		Dim response As WebResponse
		' A SOAP fault arrives with an HTTP error status, which GetResponse throws. The attached
		' response is read instead, so the fault text is returned. Failures with no response, such
		' as a refused connection, still propagate.
		Try
			response = request.GetResponse
		Catch ex As WebException When ex.Response IsNot Nothing
			response = ex.Response
		End Try
		Using reader As New StreamReader(response.GetResponseStream)
			Return reader.ReadToEnd
		End Using
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		Deploy("kill $(cat " & Root & "run/*.pid)")
	End Sub

End Class
