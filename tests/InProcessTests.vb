Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

' Runs with MONO_IOMAP=all, as the service does: the code joins paths with backslashes.
Public Class CatalogBuilderTests

	''' <summary>
	''' xUnit creates a new instance for each test, so every test gets a fresh, GUID-named store and
	''' work folder.
	''' </summary>
	Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ipa-" & Guid.NewGuid.ToString("N"))
	Private ReadOnly Store As String = Path.Combine(Root, "store") & "/"
	Private ReadOnly Work As String = Path.Combine(Root, "work") & "/"

	Public Sub New()
		Fixtures.FillStore(Store)
	End Sub

	''' <summary>
	''' Runs one build of the "Default" catalog into Work and returns the builder, so a test can
	''' release its handlers. Catalog then reads Work/Default.catalog.xml.
	''' </summary>
	Private Function Build() As CatalogBuilder
		Dim builder As New CatalogBuilder
		builder.CatalogName = "Default"
		builder.WatchDirectory = Store
		builder.CatalogDirectory = Work
		builder.BuildCatalog()
		Return builder
	End Function

	Private Function Catalog() As XmlDocument
		Dim doc As New XmlDocument
		doc.Load(Work & "Default.catalog.xml")
		Return doc
	End Function

	<Fact>
	Public Sub BuildsCatalogFromManifestsAndDropsEntriesWithoutOne()
		Build()
		Dim entries As XmlNodeList = Catalog.SelectNodes("/Personalities/Personality")
		' Only the entry whose manifest exists survives. The missing and unnamed manifests are
		' dropped.
		Assert.Equal(1, entries.Count)
		Dim entry As XmlElement = entries(0)
		Assert.Equal("acme.helper", entry.GetAttribute("FQN"))
		Assert.Equal("Helper", entry.GetAttribute("Name"))
		Assert.Equal("Acme", entry.GetAttribute("Author"))
		' Only the presence of InformationURL is checked, since the sample manifest gives no value
		' for it.
		Assert.True(entry.HasAttribute("InformationURL"))
		' readme.txt and data.bin: the subfolder is not counted.
		Assert.Equal("11", entry.GetAttribute("Size"))
	End Sub

	<Fact>
	Public Sub EmptiesAnExistingCatalogWhenPersonalitiesXmlIsGone()
		Build()
		File.Delete(Store & "personalities.xml")
		' The second build, with personalities.xml gone, overwrites the earlier catalog with an
		' empty root rather than leaving it in place.
		Build()
		Assert.Equal("<Personalities />", Catalog.DocumentElement.OuterXml)
	End Sub

	<Fact>
	Public Sub BuildsNothingWhenWatchAndCatalogDirectoriesAreTheSame()
		Dim builder As New CatalogBuilder
		builder.CatalogName = "Default"
		builder.WatchDirectory = Store
		builder.CatalogDirectory = Store
		builder.BuildCatalog()
		builder.ReleaseHandlers()
		' With the watch and catalog folders the same, no catalog file is written.
		Assert.False(File.Exists(Store & "Default.catalog.xml"))
	End Sub

	<Fact>
	Public Sub StopsRebuildingOnceTheHandlersAreReleased()
		' After the handlers are released, the store change is followed by a three-second wait.
		' The catalog still holding its one entry shows that no rebuild ran.
		Build().ReleaseHandlers()
		File.WriteAllText(Store & "personalities.xml", "<Personalities />")
		Threading.Thread.Sleep(3000)
		Assert.Equal(1, Catalog.SelectNodes("//Personality").Count)
	End Sub

End Class

Public Class DZipTests

	Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ipa-" & Guid.NewGuid.ToString("N")) & "/"

	<Fact>
	Public Sub ZipsFilesUnderTheirNamesEncryptedWithTheKey()
		Directory.CreateDirectory(Root & "a")
		File.WriteAllText(Root & "a/one.txt", "one")
		File.WriteAllText(Root & "two.txt", "two")
		Dim errorDescription As String = Nothing
		' ItemList holds each path in quotes, space-separated with a trailing space. The first
		' path is joined with a backslash, which the MONO_IOMAP setting resolves. Success returns
		' 0 and leaves errorDescription as Nothing.
		Dim code As Integer = New DZip().ZipFiles("""" & Root & "a\one.txt"" """ & Root & "two.txt"" ", "secret", Root & "out.zip", errorDescription)
		Assert.Equal(0, code)
		Assert.Null(errorDescription)

		Using zip As New ZipFile(Root & "out.zip")
			' Entries carry file names only, so a\one.txt is stored as one.txt.
			Assert.Equal(New String() {"one.txt", "two.txt"}, zip.Cast(Of ZipEntry).Select(Function(z) z.Name).ToArray)
			' Reading an entry without the password throws, showing that the key encrypted the
			' contents.
			Assert.Throws(Of ZipException)(Sub() zip.GetInputStream(zip.GetEntry("one.txt")).ReadByte())
			zip.Password = "secret"
			Assert.Equal("one", New StreamReader(zip.GetInputStream(zip.GetEntry("one.txt"))).ReadToEnd)
		End Using
	End Sub

	<Fact>
	Public Sub ReportsAMissingFile()
		Directory.CreateDirectory(Root)
		Dim errorDescription As String = Nothing
		' A missing input yields a non-zero code and a description.
		Dim code As Integer = New DZip().ZipFiles("""" & Root & "missing.txt"" ", "", Root & "out.zip", errorDescription)
		Assert.NotEqual(0, code)
		Assert.False(String.IsNullOrEmpty(errorDescription))
	End Sub

End Class

' The licence check in front of getPersonality always refuses, so these begin behind it.
Public Class ManifestEncryptionTests

	''' <summary>
	''' Invokes a non-public instance method on a new IPA by reflection. The Object result is
	''' converted to String implicitly.
	''' </summary>
	Private Shared Function CallPrivate(ByVal name As String, ParamArray args() As Object) As String
		Return GetType(IPA).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New IPA, args)
	End Function

	Private Shared Function Decrypt(ByVal hex As String, ByVal key As String) As String
		' Two hex characters per byte. Decryption mirrors encryption: ASCII key, eight zero bytes
		' as IV, the framework's default CBC with PKCS7, then raw Deflate is inflated.
		Dim data(hex.Length \ 2 - 1) As Byte
		For i As Integer = 0 To data.Length - 1
			data(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
		Next
		Using des As TripleDES = TripleDES.Create
			des.Key = Encoding.ASCII.GetBytes(key)
			des.IV = New Byte(7) {}
			data = des.CreateDecryptor.TransformFinalBlock(data, 0, data.Length)
		End Using
		Using inflater As New StreamReader(New Compression.DeflateStream(New MemoryStream(data), Compression.CompressionMode.Decompress))
			Return inflater.ReadToEnd
		End Using
	End Function

	<Fact>
	Public Sub EncryptsTheManifestWithTheServerKey()
		Dim key As String = CallPrivate("CreateServerKey", "ABCDEFGH99", "Agent@Example.com")
		' The server key is 24 characters, ends with the first eight characters of the auth
		' number, and is the same for mail addresses differing only in case.
		Assert.Equal(24, key.Length)
		Assert.EndsWith("ABCDEFGH", key)
		Assert.Equal(key, CallPrivate("CreateServerKey", "ABCDEFGH99", "agent@example.com"))

		Dim manifest As String = "<Manifest Name=""Helper""><FQN>acme.helper</FQN></Manifest>"
		Dim hex As String = CallPrivate("EncryptString", manifest, key)
		Assert.Equal(manifest, Decrypt(hex, key))
		Dim otherKey As String = CallPrivate("CreateServerKey", "ABCDEFGH99", "other@example.com")
		' A different mail address gives a different key, and so different cipher text for the
		' same manifest.
		Assert.NotEqual(hex, CallPrivate("EncryptString", manifest, otherKey))
	End Sub

End Class
