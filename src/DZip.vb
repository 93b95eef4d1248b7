''' <summary>
''' Compresses the files named by a file specification into a zip archive through the CDZipNET
''' component and returns the component's error code. ZipFiles first resets the component's options
''' through InitZIP, then sets encryption only when a code is given, followed by the item list,
''' compression level 9 and the output path, with ActionDZ set to add last.
''' </summary>
Public Class DZip

	Public Function ZipFiles(ByVal FileSpec As String, ByVal EncryptCode As String, ByVal OutputFile As String, ByRef ErrorDescription As String) As Integer
		Dim objDZIP As New CDZipNET

		'Initialize the DZip Object
		Me.InitZIP(objDZIP)

		With objDZIP
			' An empty or Nothing code leaves encryption off, as InitZIP set it.
			If Len(EncryptCode) > 0 Then
				.EncryptFlag = True
				.EncryptCode = EncryptCode
			End If

			.ItemList = FileSpec
			.CompressionFactor = 9
			.ZIPFile = OutputFile
			.ActionDZ = CDZipNET.DZACTION.ACTION_ADD
			' A non-OK code is also returned as text in ErrorDescription, which is otherwise left
			' as it was passed in.
			If Not .ErrorCode = CDZipNET.ZIPRESPONSE.ZR_OK Then ErrorDescription = .ErrorCode.ToString
		End With

		Return objDZIP.ErrorCode

	End Function

	Private Sub InitZIP(ByVal objDZIP As CDZipNET)

		Try

			With objDZIP

				'Unzip options
				.BackgroundProcessFlag = True
				.UseEncodedBinary = False
				.WaitSeconds = 0

				'0 = verbose, true = quiet
				.AllQuiet = True
				.DeleteOriginalFlag = False
				.DiagnosticFlag = False
				.DontCompressTheseSuffixesFlag = False
				.StoreSuffixes = ""
				.DosifyFlag = False
				.EncryptCode = ""
				.EncryptFlag = False
				.ExcludeFollowingFlag = False
				.ExcludeFollowing = ""
				.ExtProgTitle = ""
				.FixFlag = False
				.FixHarderFlag = False
				.GrowExistingFlag = True
				.IncludeOnlyFollowingFlag = False
				.IncludeFollowing = ""
				.IncludeSysandHiddenFlag = True
				.IncludeVolumeFlag = False
				.ItemList = ""
				.NoDirectoryEntriesFlag = True
				.NoDirectoryNamesFlag = True
				.OldAsLatestFlag = False
				.PathForTempFlag = False
				.TempPath = ""
				.QuietFlag = True
				.RecurseFlag = False
				.LargeZIPFilesFlag = False
				.ZIPFile = ""
				.ZIPString = ""
				.MemoryBlock = Nothing
				.MemoryBlockSize = 0
				.ZipSubOptions = 0
				.ZipSubOptions2 = 0
				.MultiVolumeControl = 0
				.MajorStatusFlag = False
				.MinorStatusFlag = False
				.MessageCallbackFlag = True
				.RenameCallbackFlag = False
				.CompressionFactor = 9

			End With

		Catch ex As Exception
			' A failure while setting options is re-raised as error number -1, keeping the
			' original source and message.
			Err.Raise(-1, ex.Source, ex.Message)

		End Try

	End Sub

End Class
