Imports System.Web
Imports System.Web.SessionState

Public Class [Global]
	Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

	'Required by the Component Designer
	Private components As System.ComponentModel.IContainer

#End Region
	Private Shared cbIPA As CatalogBuilder

	Sub New()
		MyBase.New()

		'This call is required by the Component Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

	'Required by the Component Designer
	'It can be modified using the Component Designer.  Do not modify it
	'using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

		components = New System.ComponentModel.Container

	End Sub

	Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Application_Start is raised immediately before the application is loaded.
		' This is a good place to execute code that needs to run just once, since there 
		' is only one Application object that is never unloaded.
		' Create a new object.
		cbIPA = New CatalogBuilder

		'Start 
		With cbIPA
			' The name must be set before WatchDirectory, because setting WatchDirectory attaches
			' the watcher, and any change then builds using this name.
			.CatalogName = "Default"
			' If the watch and working directories are the same, BuildCatalog does nothing.
			.WatchDirectory = System.Configuration.ConfigurationSettings.AppSettings("WatchDirectory")
			.CatalogDirectory = System.Configuration.ConfigurationSettings.AppSettings("WorkingDirectory")

			'Build the catalog
			.BuildCatalog()
		End With

	End Sub

	Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Session_Start is fired when the session is started
		' Code that runs for a specific visitor to the site during the visit
	End Sub

	Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
		' Code that runs at the start of each and every HTTP request
	End Sub

	Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
		' Code that runs during an authentication request (to establish the identity of the requester)
	End Sub

	Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
		' Code that runs when an unhandled error occurs
	End Sub

	Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
		' Session_End is fired when the session ends
	End Sub

	Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
		' Application_End is raised just before the application is unloaded.
		' This is a good place to execute code that needs to run just once, since there 
		' is only one Application object that is never unloaded.
		'Shutdown the object and remove the handlers
		cbIPA.ReleaseHandlers()

		'Dispose
		cbIPA = Nothing
	End Sub

End Class
