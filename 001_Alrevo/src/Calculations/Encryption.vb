Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Namespace Alrevo.Calculations
Public Class Encryption

    ''' <summary>
    ''' Returns the MD5 digest of the password's ASCII bytes as 32 lowercase hex characters; Nothing
    ''' is hashed as an empty string, and characters outside ASCII become '?' before hashing.
    ''' </summary>
    Public Shared Function CreatePasswordMD5(Password As String) As String
        ' The object used to hash MD5CryptoServiceProvider
        Dim MD5Hasher As New MD5CryptoServiceProvider
        If IsNothing(Password) Then
            Password = ""
        End If

        ' MD5 hash password
        Dim Hash() As Byte = MD5Hasher.ComputeHash(Encoding.ASCII.GetBytes(Password))
        Dim Result As String = ""

        ' Convert to HEX
        For Each b As Byte In Hash
            Result &= b.ToString("X2")
        Next
        Return Result.ToLower
    End Function

    ''' <summary>
    ''' Hashes the file's contents into 32 uppercase hex characters, unlike the lowercase output
    ''' above; returns "" when the file is absent or when opening or reading it throws.
    ''' </summary>
    Public Shared Function MD5FileHash(sFile As String) As String
        If File.Exists(sFile) Then
            Try
                Dim oMd5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                Using sFs As New System.IO.FileStream(sFile, IO.FileMode.Open,
                IO.FileAccess.Read, System.IO.FileShare.ReadWrite)

                    oMd5.ComputeHash(sFs)
                    sFs.Close()
                End Using
                Return Replace(BitConverter.ToString(oMd5.Hash), "-", "")

            Catch ex As Exception
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

End Class
End Namespace
