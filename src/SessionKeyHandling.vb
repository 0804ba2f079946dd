' Keeps the session key encrypted with DPAPI for the current user, in a file named SessionKey
' under the local application data folder. Storing encodes the key as UTF-8, protects it and
' overwrites the file. Reading loads the file into a shared buffer and unprotects it, or returns
' an empty string when the buffer is empty.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Friend NotInheritable Class SessionKeyHandling

    Private Shared _EncryptedSessionKey As Byte() = New Byte() {}
    Private Shared rootPathUserData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JustScrobble")

    Private Sub New()
        'Is not instanciated
    End Sub

    Private Shared Sub WriteSessionKey(encryptedSessionKey As Byte())

        File.WriteAllBytes(Path.Combine(rootPathUserData, "SessionKey"), encryptedSessionKey)

    End Sub

    Private Shared Sub ReadSessionKey()

        ' A missing file leaves the buffer unchanged, so a key stored earlier in this run is still
        ' returned.
        If File.Exists(Path.Combine(rootPathUserData, "SessionKey")) Then
            'If no encrypted session key exists, then the result is an empty array.
            _EncryptedSessionKey = File.ReadAllBytes(Path.Combine(rootPathUserData, "SessionKey"))
        End If

    End Sub

    Public Shared Function GetStoredSessionKey() As String

        ReadSessionKey()
        If _EncryptedSessionKey.Length = 0 Then
            Return String.Empty 'No session key exists.
        End If
        Return Encoding.UTF8.GetString(Unprotect(_EncryptedSessionKey))

    End Function

    Public Shared Sub StoreSessionKey(sessionKey As String)

        _EncryptedSessionKey = Protect(Encoding.UTF8.GetBytes(sessionKey))
        WriteSessionKey(_EncryptedSessionKey)

    End Sub

    Private Shared Function Protect(data As [Byte]()) As Byte()
        Return ProtectedData.Protect(data, Nothing, DataProtectionScope.CurrentUser)
    End Function

    Private Shared Function Unprotect(data As [Byte]()) As Byte()
        Return ProtectedData.Unprotect(data, Nothing, DataProtectionScope.CurrentUser)
    End Function

End Class
