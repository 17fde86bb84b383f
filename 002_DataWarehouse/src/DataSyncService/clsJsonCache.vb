' Stores JSON strings on disk under a caller key so that later calls can reuse them until they
' grow too old. Each key is hashed with MD5 into a file name inside the configured folder or the
' temp folder. The string is wrapped in a CacheInfo record with a UTC timestamp before it is
' written. Expiry is judged by the file's last write time against the configured hour limit, not
' by the stored timestamp. Every public operation except construction catches its own exceptions,
' logs a warning and returns an empty or False result.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Mitavan.Lib
Imports Newtonsoft.Json

Namespace DataSyncService
	Public Class clsJsonCache
		Implements IDisposable

		''' <summary>
		''' Folder that holds every cache file; ClearCache, cleanup and the stats scan only the
		''' *.json files found here.
		''' </summary>
		Private _cachePath As String
		''' <summary>
		''' Maximum file age in hours; a file exactly this old still counts as valid because
		''' IsCacheExpired compares with strictly greater.
		''' </summary>
		Private _expirationHours As Integer
		''' <summary>
		''' When False, every public member returns at once with an empty, False or "Cache disabled"
		''' result and touches no files.
		''' </summary>
		Private _isEnabled As Boolean
		Private disposedValue As Boolean

		Public Sub New()
			Initialize()
		End Sub

		''' <summary>
		''' Settings are read only here, at construction, so later configuration changes do not
		''' affect an existing instance.
		''' </summary>
		Private Sub Initialize()
			_isEnabled = clsConfigurationHelper.GetBoolean("EnableJsonCache", True)
			_expirationHours = clsConfigurationHelper.GetInteger("JsonCacheExpirationHours", 24)

			Dim configPath = clsConfigurationHelper.GetString("JsonCachePath", "")
			If String.IsNullOrEmpty(configPath) Then
				_cachePath = PMPointer.GetTempFolder()
			Else
				_cachePath = configPath
			End If

			' Ensure cache directory exists
			If Not Directory.Exists(_cachePath) Then
				Directory.CreateDirectory(_cachePath)
			End If

			modVars.WriteToEventLog($"JSON Cache initialized - Path: {_cachePath}, Expiration: {_expirationHours} hours, Enabled: {_isEnabled}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
		End Sub

		Public Sub SaveToCache(cacheKey As String, jsonData As String)
			' Empty payloads are skipped, which matches GetFromCache treating empty Data as a
			' miss.
			If Not _isEnabled OrElse String.IsNullOrEmpty(jsonData) Then Return

			Try
				' Double-check cache directory exists before saving
				If Not Directory.Exists(_cachePath) Then
					Directory.CreateDirectory(_cachePath)
				End If

				Dim cacheFile = GetCacheFilePath(cacheKey)

				' Validate the file path is valid before attempting to write
				If String.IsNullOrEmpty(cacheFile) OrElse cacheFile.Length > 260 Then
					modVars.WriteToEventLog($"Invalid cache file path: {cacheFile}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
					Return
				End If

				' Create cache entry with metadata
				Dim cacheEntry = New CacheInfo() With {
					.Data = jsonData,
					.Timestamp = DateTime.UtcNow,
					.Version = "1.0"
				}

				' WriteAllText refreshes the file's write time, and that write time, not
				' Timestamp, is what restarts the expiry clock on each save.
				Dim cacheContent = JsonConvert.SerializeObject(cacheEntry, Formatting.Indented)
				File.WriteAllText(cacheFile, cacheContent)

				modVars.WriteToEventLog($"Cached data saved -> {Path.GetFileName(cacheFile)}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

			Catch ex As Exception
				modVars.WriteToEventLog($"Error saving cache: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
			End Try
		End Sub

		Public Function GetFromCache(cacheKey As String) As String
			If Not _isEnabled Then Return ""

			Try
				Dim cacheFile = GetCacheFilePath(cacheKey)

				If Not File.Exists(cacheFile) Then
					modVars.WriteToEventLog($"Cache file not found", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
					Return ""
				End If

				' Check if cache is expired
				If IsCacheExpired(cacheFile) Then
					modVars.WriteToEventLog($"Cache expired", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
					File.Delete(cacheFile)
					Return ""
				End If

				Dim cacheContent = File.ReadAllText(cacheFile)
				Dim cacheEntry = JsonConvert.DeserializeObject(Of CacheInfo)(cacheContent)

				' A file that parses to Nothing or holds empty Data falls through to the empty
				' result and is not deleted.
				If cacheEntry IsNot Nothing AndAlso Not String.IsNullOrEmpty(cacheEntry.Data) Then
					' Log cache age in hours
					Dim ageHours = DateTime.UtcNow.Subtract(cacheEntry.Timestamp).TotalHours
					modVars.WriteToEventLog($"Cache hit (Age: {ageHours.ToString("F1")} hours)", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

					Return cacheEntry.Data
				End If

			Catch ex As Exception
				modVars.WriteToEventLog($"Error reading cache: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
			End Try

			' An empty string is the only miss signal, used for a disabled, absent, expired,
			' unreadable or empty entry alike.
			Return ""
		End Function

		''' <summary>
		''' Checks only that the file exists and its age; it does not parse the file, so it can
		''' return True for an entry that GetFromCache then treats as a miss.
		''' </summary>
		Public Function HasValidCache(cacheKey As String) As Boolean
			If Not _isEnabled Then Return False

			Try
				Dim cacheFile = GetCacheFilePath(cacheKey)
				Return File.Exists(cacheFile) AndAlso Not IsCacheExpired(cacheFile)
			Catch ex As Exception
				modVars.WriteToEventLog($"Error checking cache: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
				Return False
			End Try
		End Function

		''' <summary>
		''' Deletes every *.json file in the folder whatever its age; if a delete throws, the loop
		''' stops and the remaining files stay.
		''' </summary>
		Public Sub ClearCache()
			If Not _isEnabled Then Return

			Try
				If Directory.Exists(_cachePath) Then
					Dim cacheFiles = Directory.GetFiles(_cachePath, "*.json")
					For Each cacheFile In cacheFiles
						File.Delete(cacheFile)
					Next

					modVars.WriteToEventLog($"Cleared {cacheFiles.Length} cache files", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
				End If
			Catch ex As Exception
				modVars.WriteToEventLog($"Error clearing cache: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
			End Try
		End Sub

		Public Sub CleanupExpiredCache()
			If Not _isEnabled Then Return

			Try
				If Directory.Exists(_cachePath) Then
					Dim cacheFiles = Directory.GetFiles(_cachePath, "*.json")
					Dim removedCount = 0

					For Each cacheFile In cacheFiles
						If IsCacheExpired(cacheFile) Then
							File.Delete(cacheFile)
							removedCount += 1
						End If
					Next

					If removedCount > 0 Then
						modVars.WriteToEventLog($"Cleaned up {removedCount} expired cache files", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
					End If
				End If
			Catch ex As Exception
				modVars.WriteToEventLog($"Error cleaning up cache: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
			End Try
		End Sub

		''' <summary>
		''' Example: a key containing getCatalogs becomes catalogs_ plus the lowercase hex MD5 of
		''' its UTF-8 bytes plus .json. getEnterprises is tested first, so a key containing both
		''' substrings gets the enterprises_ prefix. Equal keys always map to the same file.
		''' </summary>
		Private Function GetCacheFilePath(cacheKey As String) As String
			' Create a hash of the cache key to use as filename
			Dim ByteSourceText As Byte() = Encoding.UTF8.GetBytes(cacheKey)
			Dim hash As String = ""
			Using md5Hasher = MD5.Create()
				hash = BitConverter.ToString(md5Hasher.ComputeHash(ByteSourceText)).Replace("-", "").ToLower()
			End Using

			' Determine file type based on cache key
			Dim fileType As String = "api"
			If cacheKey.Contains("getEnterprises") Then
				fileType = "enterprises"
			ElseIf cacheKey.Contains("getCatalogs") Then
				fileType = "catalogs"
			End If

			Return Path.Combine(_cachePath, $"{fileType}_{hash}.json")
		End Function

		''' <summary>
		''' If the file information cannot be read, the file counts as expired, so cleanup deletes
		''' it and the stats count it as expired.
		''' </summary>
		Private Function IsCacheExpired(cacheFile As String) As Boolean
			Try
				Dim cacheFileInfo = New FileInfo(cacheFile)
				Dim age = DateTime.UtcNow.Subtract(cacheFileInfo.LastWriteTimeUtc)
				' With the default of 24 hours, a file written 24.5 hours ago gives 24.5 > 24 and
				' is expired.
				Return age.TotalHours > _expirationHours
			Catch ex As Exception
				modVars.WriteToEventLog($"Error checking cache expiration for {cacheFile}: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
				Return True
			End Try
		End Function

		Public Function GetCacheStats() As String
			If Not _isEnabled Then Return "Cache disabled"

			Try
				If Directory.Exists(_cachePath) Then
					Dim cacheFiles = Directory.GetFiles(_cachePath, "*.json")
					Dim totalSize As Long = 0
					Dim validCount = 0
					Dim expiredCount = 0

					For Each cacheFile In cacheFiles
						Dim info = New FileInfo(cacheFile)
						totalSize += info.Length

						If IsCacheExpired(cacheFile) Then
							expiredCount += 1
						Else
							validCount += 1
						End If
					Next

					' VB's / on a Long gives a Double, so 1536 bytes shows as 1.5 KB.
					Return $"Cache Stats - Valid: {validCount}, Expired: {expiredCount}, Total Size: {Math.Round(totalSize / 1024, 1)} KB"
				End If
			Catch ex As Exception
				modVars.WriteToEventLog($"Error getting cache stats: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
			End Try

			' Reached when the folder does not exist or the scan threw.
			Return "Cache stats unavailable"
		End Function

		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not disposedValue Then
				' Only expired entries are deleted; the others serve later runs until they expire.
				If disposing Then
					' Clean up managed resources if any
					CleanupExpiredCache()
				End If
				' Also set when disposing is False, so any later Dispose call skips cleanup.
				disposedValue = True
			End If
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(disposing:=True)
		End Sub
	End Class


	''' <summary>
	''' The JSON record stored in each cache file: Data holds the caller's string, and Timestamp the
	''' UTC save time used in the cache-hit age log.
	''' </summary>
	Public Class CacheInfo
		Public Property Data As String
		Public Property Timestamp As DateTime
		Public Property Version As String
	End Class
End Namespace
