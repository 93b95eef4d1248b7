' Watches a directory tree for file-system changes and rebuilds an XML catalog whenever anything
' in it changes. Setting WatchDirectory to an existing directory hooks the watcher events to
' handlers that call BuildCatalog. CatalogDirectory and CatalogName decide where the catalog is
' written, as "<name>.catalog.xml". BuildCatalog reads personalities.xml from the watched
' directory and removes entries whose manifest is missing. Each remaining Personality element then
' gets attributes copied from its manifest, plus a publication time, the byte size of its package
' folder and its FQN. Both directory setters append a trailing backslash, which the path
' concatenation in BuildCatalog and GetDocBytes relies on.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.IO

Public Class CatalogBuilder

	''' <summary>
	''' One watcher serves every WatchDirectory value; its handlers are detached before being
	''' re-attached.
	''' </summary>
	Dim watcher As New FileSystemWatcher
	Dim mstrWatchDirectory As String
	Dim mstrCatalogDirectory As String
	Dim mstrName As String

	Friend Property WatchDirectory() As String
		Get
			Return mstrWatchDirectory
		End Get
		Set(ByVal Value As String)

			' An empty value only detaches the handlers and keeps the stored path, and a value
			' equal to the current path does nothing.
			If Value.Length > 0 Then
				If Value <> mstrWatchDirectory Then
					mstrWatchDirectory = Value
					If Not mstrWatchDirectory.EndsWith("\") Then mstrWatchDirectory &= "\"
					' A directory that does not exist is still stored, but the watcher is not
					' started.
					If Directory.Exists(mstrWatchDirectory) Then
						' Detaching first keeps OnChanged from being attached twice, which would
						' rebuild the catalog twice per event.
						Me.ReleaseHandlers()
						Me.MonitorPersonalities()
					End If
				End If
			Else
				Me.ReleaseHandlers()
			End If

		End Set
	End Property

	Friend Property CatalogDirectory() As String
		Get
			Return mstrCatalogDirectory
		End Get
		Set(ByVal Value As String)

			'	Set the name of the catalog directory.
			mstrCatalogDirectory = Value

			'	Create the directory if it doesn't exist.
			If Not Directory.Exists(mstrCatalogDirectory) Then Directory.CreateDirectory(mstrCatalogDirectory)

			If Not mstrCatalogDirectory.EndsWith("\") Then mstrCatalogDirectory &= "\"

		End Set
	End Property


	Friend Property CatalogName() As String
		Get
			Return mstrName
		End Get
		Set(ByVal Value As String)
			mstrName = Value
		End Set
	End Property

	Friend Sub BuildCatalog()
		Dim xmlResult As New XmlDocument
		Dim nodPersonality As XmlNode
		Dim xmlElementNode As XmlElement
		Dim xmlTarget As XmlDocument = New XmlDocument
		Dim strCatalogPath As String
		Dim nCountPer As Integer

		' A catalog written inside the watched directory would itself raise watcher events and
		' trigger another rebuild.
		If mstrCatalogDirectory = mstrWatchDirectory Then Exit Sub
		strCatalogPath = mstrCatalogDirectory & mstrName & ".catalog.xml"
		' The old catalog matters only when personalities.xml is absent, where a non-empty
		' OuterXml shows that one existed.
		If File.Exists(strCatalogPath) Then xmlResult.Load(strCatalogPath)

		' Without personalities.xml, an existing catalog is emptied to an empty Personalities root;
		' otherwise a new document with an empty Personalities root is started.
		If Not File.Exists(mstrWatchDirectory & "personalities.xml") Then
			If xmlResult.OuterXml.Length > 0 Then
				xmlResult.LoadXml("<Personalities />")
			Else
				xmlResult.CreateXmlDeclaration("1.0", "", "yes")
				xmlElementNode = xmlResult.CreateElement("Personalities")
				xmlResult.AppendChild(xmlElementNode)
			End If
		Else
			Try
				xmlTarget.Load(mstrWatchDirectory & "personalities.xml")

				' Errors from either load are swallowed, and processing goes on with whatever
				' xmlResult already holds.
				xmlResult.Load(mstrWatchDirectory & "personalities.xml")
			Catch ex As Exception

			End Try

			Dim xmlManifest As New XmlDocument
			Dim nodManifest As XmlNode
			Dim nodList As XmlNodeList
			Dim strManifestName As String
			Dim strFQN As String, strManifestPath As String
			nodList = xmlResult.SelectNodes("//Personality")
			For nCountPer = 0 To nodList.Count - 1
				nodPersonality = nodList.Item(nCountPer)
				Try
					' If the Manifest attribute is absent, reading .Value throws; the exception is
					' caught below and the entry stays in the catalog unchanged.
					strManifestName = nodPersonality.Attributes.GetNamedItem("Manifest").Value
					strManifestPath = mstrWatchDirectory & strManifestName
					' Entries with an empty manifest name, or naming a file not in the watched
					' directory, are dropped from the output.
					If strManifestName.Length = 0 Then
						nodPersonality.ParentNode.RemoveChild(nodPersonality)
					ElseIf Not File.Exists(strManifestPath) Then
						nodPersonality.ParentNode.RemoveChild(nodPersonality)
					Else
						xmlManifest.Load(strManifestPath)
						nodManifest = xmlManifest.SelectSingleNode("//Manifest")

						Me.CopyAttribute(nodPersonality, "Name", nodManifest)
						Me.CopyAttribute(nodPersonality, "Description", nodManifest)
						Me.CopyAttribute(nodPersonality, "Version", nodManifest)
						Me.CopyAttribute(nodPersonality, "Author", nodManifest)
						Me.CopyAttribute(nodPersonality, "Categories", nodManifest)
						Me.CopyAttribute(nodPersonality, "Keywords", nodManifest)
						Me.CopyAttribute(nodPersonality, "InformationURL", nodManifest)

						' Published is the manifest's last write time in UTC, formatted by
						' DateTime.ToString for the current culture.
						Me.AddAttribute(nodPersonality, "Published", File.GetLastWriteTimeUtc(strManifestPath).ToString)
						' If the manifest has no FQN element, this throws and is caught below, so
						' the entry keeps Published but gets no Size or FQN.
						strFQN = nodManifest.SelectSingleNode("//FQN").InnerXml
						Me.AddAttribute(nodPersonality, "Size", Me.GetDocBytes(strFQN).ToString)
						Me.AddAttribute(nodPersonality, "FQN", strFQN)
					End If
					strManifestName = ""
				Catch exInCount As Exception

				End Try
			Next
		End If


		If File.Exists(strCatalogPath) Then
			File.Delete(strCatalogPath)
		End If

		' The catalog is saved whether or not every personality was processed without error.
		xmlResult.Save(strCatalogPath)

	End Sub

	''' <summary>
	''' The attribute is appended before its value is read, so a missing source node or attribute
	''' leaves an empty attribute of that name; appending also replaces any attribute of the same
	''' name already on the target.
	''' </summary>
	Private Sub CopyAttribute(ByVal nodTarget As XmlNode, ByVal AttrName As String, ByVal nodSource As XmlNode)
		Try
			Dim xmlAttr As XmlAttribute

			xmlAttr = nodTarget.OwnerDocument.CreateAttribute(AttrName)
			nodTarget.Attributes.Append(xmlAttr)

			xmlAttr.Value = nodSource.Attributes.GetNamedItem(AttrName).Value
		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Sums the sizes of the files directly inside the FQN's folder, without subfolders, and
	''' returns 0 if the folder does not exist.
	''' </summary>
	Private Function GetDocBytes(ByVal strFQN As String) As Long

		Dim strDir As String
		Dim astrFiles() As String
		Dim nCount As Integer
		Dim lngReturn As Long

		strDir = mstrWatchDirectory & strFQN
		' Dots in the FQN become the separator already used in the path, e.g. "C:\store\" & "pkg.v1"
		' gives "C:\store\pkg\v1".
		If InStr(strDir, "/") > 0 Then
			strDir = mstrWatchDirectory & Replace(strFQN, ".", "/")
		Else
			strDir = mstrWatchDirectory & Replace(strFQN, ".", "\")
		End If

		' If an error occurs partway through, the partial sum accumulated so far is returned.
		Try
			If Directory.Exists(strDir) Then
				astrFiles = Directory.GetFiles(strDir)
				For nCount = 0 To astrFiles.Length - 1
					lngReturn += FileLen(astrFiles(nCount))
				Next
			End If
		Catch ex As Exception

		End Try

		Return lngReturn

	End Function

	''' <summary>
	''' Has no error handling of its own, so a failure reaches the per-personality Try in
	''' BuildCatalog.
	''' </summary>
	Private Sub AddAttribute(ByVal nodTarget As XmlNode, ByVal AttrName As String, ByVal AttrValue As String)
		Dim xmlAttr As XmlAttribute

		xmlAttr = nodTarget.OwnerDocument.CreateAttribute(AttrName)
		nodTarget.Attributes.Append(xmlAttr)

		xmlAttr.Value = AttrValue

	End Sub

	Private Sub MonitorPersonalities()

		With watcher
			'This is the path to watch.  "\" is the root.

			.Path = mstrWatchDirectory
			' Events arrive on thread-pool threads, so quick successive changes can run
			' BuildCatalog concurrently.
			.EnableRaisingEvents = True

			' Watch both files and subdirectories.
			.IncludeSubdirectories = True

			' Add event handlers.
			AddHandler watcher.Changed, AddressOf OnChanged
			AddHandler watcher.Created, AddressOf OnChanged
			AddHandler watcher.Deleted, AddressOf OnChanged
			AddHandler watcher.Renamed, AddressOf OnRename
		End With

	End Sub

	''' <summary>
	''' Removing a handler that is not attached has no effect; the watcher stays enabled, but its
	''' events are no longer handled.
	''' </summary>
	Friend Sub ReleaseHandlers()

		RemoveHandler watcher.Changed, AddressOf OnChanged
		RemoveHandler watcher.Created, AddressOf OnChanged
		RemoveHandler watcher.Deleted, AddressOf OnChanged
		RemoveHandler watcher.Renamed, AddressOf OnRename

	End Sub

	''' <summary>
	''' Any change, creation or deletion anywhere under the tree triggers a full rebuild, and the
	''' event details are ignored.
	''' </summary>
	Private Sub OnChanged(ByVal sender As Object, ByVal e As FileSystemEventArgs)

		BuildCatalog()

	End Sub

	Private Sub OnRename(ByVal sender As Object, ByVal e As RenamedEventArgs)

		BuildCatalog()

	End Sub

End Class
'This class will monitor a storage location (directory) and create (if necessary) and maintain
'an updated catalog document built from the "personalities.xml" file it contains.
'Things change in storage, rebuild the catalog
