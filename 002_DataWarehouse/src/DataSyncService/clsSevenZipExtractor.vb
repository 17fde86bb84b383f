' Extracts an archive into the folder it sits in, deletes the archive afterwards, and passes
' progress on through its own events. The constructor points SevenZipSharp at 7z64.dll in the
' assembly's folder before any extraction. ExtractArchive stores the id and file name in fields
' that both progress handlers copy into each event, so the handlers report whichever values the
' latest call stored.
Namespace DataSyncService
	Public Class clsSevenZipExtractor

		Private _entid As String
		Private _filename As String

		Public Sub New()
			' SevenZipSharp SetLibraryPath
			Dim myPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
			' Shared call on the SevenZipExtractor type, so each new instance sets the library
			' path again.
			SevenZip.SevenZipExtractor.SetLibraryPath(myPath & "\7z64.dll")
		End Sub


		Public Sub ExtractArchive(ByVal entid As String, ByVal LocalFile As String)
			Try
				_entid = entid
				_filename = System.IO.Path.GetFileNameWithoutExtension(LocalFile)
				Dim myExtractFolder As String = System.IO.Path.GetDirectoryName(LocalFile)

				If System.IO.File.Exists(LocalFile) Then
					modVars.WriteToEventLog("Extracting " & LocalFile & " to " & myExtractFolder, EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

					Using extractor As New SevenZip.SevenZipExtractor(LocalFile)
						AddHandler extractor.Extracting, AddressOf ExtractingZip
						AddHandler extractor.ExtractionFinished, AddressOf ExtractingZipFinished
						extractor.ExtractArchive(myExtractFolder)
					End Using

					' Reached only when extraction did not throw; an exception skips this step and
					' leaves the archive in place.
					If System.IO.File.Exists(LocalFile) Then
						clsFiles.DeleteFile(LocalFile)
					End If

					modVars.WriteToEventLog("Done Extracting Zip", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
				Else
					modVars.WriteToEventLog("File Missing: " & LocalFile, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
				End If

			Catch ex As SevenZip.SevenZipException
				modVars.WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
				If ex.InnerException IsNot Nothing Then modVars.WriteToEventLog(ex.InnerException.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
			Catch ex As Exception
				modVars.WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
			End Try
		End Sub


		Private Sub ExtractingZipFinished(ByVal sender As Object, ByVal e As System.EventArgs)
			Dim args As New ProgressEventArgs
			args.EntID = _entid
			args.PercentDone = 100
			args.FileName = _filename
			RaiseEvent ExtractingFinished(args)
		End Sub


		Private Sub ExtractingZip(ByVal sender As Object, ByVal e As SevenZip.ProgressEventArgs)
			Dim args As New ProgressEventArgs

			args.EntID = _entid
			args.PercentDone = e.PercentDone
			args.FileName = _filename
			' Progress at 100 is dropped here, so completion is reported only once, through
			' ExtractingFinished with PercentDone set to 100.
			If args.PercentDone <> 100 Then
				RaiseEvent Extracting(args)
			Else
				Return
			End If
		End Sub


		Public Class ProgressEventArgs
			Property EntID As String
			Property PercentDone As Integer
			Property FileName As String
		End Class

		''' <summary>
		''' Handlers receive only the args and no sender, so EntID and FileName identify the
		''' extraction.
		''' </summary>
		Public Delegate Sub ProgressEventHandler(ByVal e As ProgressEventArgs)
		Public Delegate Sub ProgressFinishedEventHandler(ByVal e As ProgressEventArgs)

		Public Event Extracting As ProgressEventHandler
		Public Event ExtractingFinished As ProgressFinishedEventHandler

	End Class
End Namespace
