Imports System.Security.Cryptography
Imports System.Text

Namespace DataSyncService
Module modHash

    Const secret_salt = "<SECRET_SALT>"
    ''' <summary>
    ''' Returns the SHA-256 of id with the salt appended, as 64 lowercase hex characters, or an
    ''' empty string if hashing throws.
    ''' </summary>
    Public Function EnterpriseHash(ByVal id As String) As String

        Try
            Using c As SHA256 = SHA256.Create
                Dim data As Byte() = c.ComputeHash(Encoding.UTF8.GetBytes(id & secret_salt))
                Dim sb As New StringBuilder
                For i = 0 To data.Length - 1
                    sb.Append(data(i).ToString("x2"))
                Next
                Return sb.ToString
            End Using
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns the MD5 of the file's contents as 32 uppercase hex characters; a missing file and an
    ''' unreadable file both yield an empty string, so callers cannot tell the two cases apart.
    ''' </summary>
    Public Function GetMD5(ByVal _path As String) As String
        Try
            If Not IO.File.Exists(_path) Then
                Return ""
            End If
            Using stream As New IO.FileStream(_path, IO.FileMode.Open, IO.FileAccess.Read)
                Using md5Crypto As New System.Security.Cryptography.MD5CryptoServiceProvider()
                    Dim hash() As Byte
                    hash = md5Crypto.ComputeHash(stream)
                    Dim sb As New System.Text.StringBuilder()
                    Dim i As Byte
                    For Each i In hash
                        ' ToUpper makes this hash uppercase, unlike EnterpriseHash, so the two
                        ' formats do not match in a case-sensitive comparison.
                        sb.Append(i.ToString("x2").ToUpper())
                    Next
                    Return sb.ToString()
                End Using
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Module
End Namespace
