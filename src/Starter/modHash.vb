Imports System.Security.Cryptography

Namespace starter
Module modHash

    ''' <summary>
    ''' Returns the file's SHA-256 as 64 lowercase hex characters, or an empty string when the file
    ''' cannot be read, which DownloadFileB treats as needing a download.
    ''' </summary>
    Public Function GetHashKey(ByVal file As String) As String

        Dim hashString As String = ""

        Try

            Dim bytes() As Byte = My.Computer.FileSystem.ReadAllBytes(file)
            Dim sha As SHA256Managed = New SHA256Managed()
            Dim hashValue() As Byte = sha.ComputeHash(bytes)

            For i As Integer = 0 To hashValue.Count - 1
                hashString += hashValue(i).ToString("X02").ToLower()
            Next

            Array.Clear(hashValue, 0, hashValue.Length)

        Catch ex As Exception

        End Try

        Return hashString

    End Function


End Module
End Namespace
