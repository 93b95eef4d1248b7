' STAND-IN for the maker's licence records, welvitecUIAccess, which can't be had. It stands for a
' licence server that always refuses: no licence it loads is valid, whatever the LID.
Namespace welvitecUIAccess

	Public Class AgentLicense

		Public ReadOnly AgentAuthNumber As String = ""
		Public ReadOnly AgentAuthSuffix As String = ""
		Public ReadOnly AgentSMTP As String = ""
		Public ReadOnly LicenseIsValid As Boolean = False

		' There are no licence records here, so nothing is loaded.
		Public Sub GetAgentLicense(ByVal LID As Short)
		End Sub

	End Class

End Namespace
