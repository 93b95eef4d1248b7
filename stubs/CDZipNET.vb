' STAND-IN for the outside zip library dznet.dziczip, which no registry serves. It has only the
' members that src/DZip.vb uses; setting ActionDZ to ACTION_ADD zips ItemList into ZIPFile with
' SharpZipLib. The other options are kept and not read.
Imports System.IO
Imports System.Text.RegularExpressions
Imports ICSharpCode.SharpZipLib.Zip

Namespace dznet.dziczip

	Public Class CDZipNET

		Public Enum DZACTION
			ACTION_ADD = 1
		End Enum

		Public Enum ZIPRESPONSE
			ZR_OK = 0
			ZR_NOFILE = 1
			ZR_WRITE = 2
		End Enum

		Public BackgroundProcessFlag, UseEncodedBinary, AllQuiet, DeleteOriginalFlag, DiagnosticFlag As Boolean
		Public DontCompressTheseSuffixesFlag, DosifyFlag, EncryptFlag, ExcludeFollowingFlag, FixFlag As Boolean
		Public FixHarderFlag, GrowExistingFlag, IncludeOnlyFollowingFlag, IncludeSysandHiddenFlag As Boolean
		Public IncludeVolumeFlag, NoDirectoryEntriesFlag, NoDirectoryNamesFlag, OldAsLatestFlag As Boolean
		Public PathForTempFlag, QuietFlag, RecurseFlag, LargeZIPFilesFlag, MajorStatusFlag As Boolean
		Public MinorStatusFlag, MessageCallbackFlag, RenameCallbackFlag As Boolean
		Public StoreSuffixes, EncryptCode, ExcludeFollowing, ExtProgTitle, IncludeFollowing As String
		Public ItemList, TempPath, ZIPFile, ZIPString As String
		Public WaitSeconds, MemoryBlockSize, ZipSubOptions, ZipSubOptions2, MultiVolumeControl As Integer
		Public CompressionFactor As Integer
		Public MemoryBlock As Object
		Public ErrorCode As ZIPRESPONSE

		Public WriteOnly Property ActionDZ() As DZACTION
			Set(ByVal Value As DZACTION)
				If Value = DZACTION.ACTION_ADD Then ErrorCode = AddFiles()
			End Set
		End Property

		' ItemList holds paths, each quoted or free of spaces, separated by spaces.
		Private Function AddFiles() As ZIPRESPONSE
			Dim files As New List(Of String)
			For Each m As Match In Regex.Matches(ItemList, """([^""]*)""|(\S+)")
				files.Add(m.Groups(1).Value & m.Groups(2).Value)
			Next
			For Each f As String In files
				If Not File.Exists(f) Then Return ZIPRESPONSE.ZR_NOFILE
			Next

			Try
				Using zip As New ZipOutputStream(File.Create(ZIPFile))
					zip.SetLevel(CompressionFactor)
					If EncryptFlag Then zip.Password = EncryptCode
					For Each f As String In files
						Dim name As String = f
						If NoDirectoryNamesFlag Then name = f.Substring(f.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
						zip.PutNextEntry(New ZipEntry(ZipEntry.CleanName(name)))
						Using source As FileStream = File.OpenRead(f)
							source.CopyTo(zip)
						End Using
					Next
				End Using
			Catch ex As Exception
				Return ZIPRESPONSE.ZR_WRITE
			End Try
			Return ZIPRESPONSE.ZR_OK
		End Function

	End Class

End Namespace
