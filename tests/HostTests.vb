Imports System.IO
Imports Xunit

''' <summary>
''' xUnit builds one Host for the whole class and disposes it after the last test. All tests share
''' its store and log, so a test that changes the store puts it back.
''' </summary>
Public Class HostTests
	Implements IClassFixture(Of Host)

	Private ReadOnly Host As Host

	Public Sub New(ByVal host As Host)
		Me.Host = host
	End Sub

	Private Function GetCatalog(ByVal catalogName As String) As String
		' Every catalog request uses LID 1 and AuthCode ABCDEFGH, with an empty Filter.
		Return Host.Soap("getCatalog", "1", "ABCDEFGH", "<CatalogName>" & catalogName & "</CatalogName><Filter />")
	End Function

	Private Function GetPersonality(ByVal lid As String, ByVal authCode As String) As String
		Return Host.Soap("getPersonality", lid, authCode, "<FQN>acme.helper</FQN><strAlias>helper</strAlias>")
	End Function

	<Fact>
	Public Sub GetCatalogAnswersTheStoresPersonalitiesAndLogsTheRequest()
		Dim answer As String = GetCatalog("Default")
		Assert.Contains("<getCatalogResult><Personalities xmlns="""">", answer)
		Assert.Contains("Name=""Helper""", answer)
		Assert.Contains("Size=""11"" FQN=""acme.helper""", answer)

		Dim log As String() = File.ReadAllLines(Host.LogPath)
		' The first log line is the CSV header. The newest line lists this request's fields in
		' header order, with the request written as method:catalog.
		Assert.Equal("Date/Time,IP Address,AuthCode,ComputerName,AdminVersion,OrgName,Request", log(0))
		Assert.Contains(",127.0.0.1,ABCDEFGH,PC1,2.0,Org,getCatalog:Default", log.Last)
	End Sub

	<Fact>
	Public Sub GetCatalogFaultsForAMissingCatalogOrOneOutsideTheWorkingDirectory()
		Assert.Contains("Unable to retrieve local catalog file", GetCatalog("Nothing"))
		File.WriteAllText(Host.Root & "outside.catalog.xml", "<Personalities><Personality Name=""Outside"" /></Personalities>")
		' "../outside" would resolve to the file just written beside the work folder. The answer
		' must be the same fault as for a missing catalog and must not leak its content.
		Dim answer As String = GetCatalog("../outside")
		Assert.Contains("Unable to retrieve local catalog file", answer)
		Assert.DoesNotContain("Outside", answer)
	End Sub

	<Fact>
	Public Sub GetPersonalityRefusesEveryLicenceAndLogsTheRequest()
		' Three refusals: a mismatched AuthCode, an invalid LID, and a LID that cannot be
		' converted to Short, whose conversion message is passed into the fault.
		Assert.Contains("<faultcode>soap:Client</faultcode><faultstring>System.Web.Services.Protocols.SoapException: " &
			"License validation failure for LID=1 and AuthCode=ABCDEFGH: AuthCode mismatch", GetPersonality("1", "ABCDEFGH"))
		Assert.Contains("License validation failure for LID=2 and AuthCode=: LicenseID is not valid", GetPersonality("2", ""))
		Assert.Contains("License validation failure for LID=x and AuthCode=ABCDEFGH: Conversion from string ""x"" to type 'Short' is not valid.",
			GetPersonality("x", "ABCDEFGH"))
		' The request is logged even though the licence check refused it.
		Assert.EndsWith(",getPersonality:acme.helper:helper", File.ReadAllLines(Host.LogPath).Last)
	End Sub

	<Fact>
	Public Sub RebuildsTheServedCatalogWhenTheStoreChanges()
		File.WriteAllText(Host.Store & "personalities.xml", "<Personalities />")
		' The served catalog is rebuilt asynchronously after the store changes, so both checks
		' poll.
		Assert.True(WaitFor(Function() Not GetCatalog("Default").Contains("acme.helper")))
		' Refilling restores the store for the tests that share this host.
		FillStore(Host.Store)
		Assert.True(WaitFor(Function() GetCatalog("Default").Contains("acme.helper")))
	End Sub

	<Fact>
	Public Sub AnswersAgainAfterTheApplicationRestarts()
		' Touching Web.config makes ASP.NET restart the application. The pause lets the restart
		' begin before the next request.
		File.SetLastWriteTimeUtc(Host.Site & "Web.config", Date.UtcNow)
		Threading.Thread.Sleep(3000)
		Assert.Contains("<getCatalogResult>", GetCatalog("Default"))
	End Sub

End Class
