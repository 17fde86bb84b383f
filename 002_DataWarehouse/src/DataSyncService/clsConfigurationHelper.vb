' Reads appSettings by key as a string, integer, boolean or double, and returns the caller's
' default when the key is missing or empty or fails to parse. Nothing is cached, so every call
' reads the configuration again.
Imports System.Configuration

Namespace DataSyncService
	Public Class clsConfigurationHelper

		Public Shared Function GetString(key As String, defaultValue As String) As String
			Dim value = ConfigurationManager.AppSettings(key)
			If Not String.IsNullOrEmpty(value) Then
				Return value
			End If
			Return defaultValue
		End Function

		Public Shared Function GetInteger(key As String, defaultValue As Integer) As Integer
			Dim value = defaultValue
			' A failed TryParse resets value to zero, so the default is returned explicitly below
			' instead of value.
			If Integer.TryParse(ConfigurationManager.AppSettings(key), value) Then
				Return value
			End If
			Return defaultValue
		End Function

		Public Shared Function GetBoolean(key As String, defaultValue As Boolean) As Boolean
			Dim value = defaultValue
			If Boolean.TryParse(ConfigurationManager.AppSettings(key), value) Then
				Return value
			End If
			Return defaultValue
		End Function

		Public Shared Function GetDouble(key As String, defaultValue As Double) As Double
			Dim value = defaultValue
			If Double.TryParse(ConfigurationManager.AppSettings(key), value) Then
				Return value
			End If
			Return defaultValue
		End Function
	End Class
End Namespace
