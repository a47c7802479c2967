' Stores secrets as strings in two separate ways. Passwords are hashed one-way with PBKDF2-SHA256
' into a pbkdf2$ string that records its own iteration count and salt, which Verify re-derives to
' compare. Unprefixed values are compared as plain text. Other secrets are encrypted reversibly
' with DPAPI for the current Windows user and tagged dpapi:, and Unprotect falls back to an empty
' string when they cannot be decrypted.
Imports System.Security.Cryptography
Imports System.Text

Public Class PasswordSecurity

    Private Const HashPrefix As String = "pbkdf2$"
    Private Const ProtectedPrefix As String = "dpapi:"
    ''' <summary>
    ''' Only new hashes use this count. Verify reads the count stored in each hash, so changing it
    ''' leaves existing hashes verifiable.
    ''' </summary>
    Private Const Iterations As Integer = 100000

    ' Hashes a password as pbkdf2$<iterations>$<saltBase64>$<hashBase64>.
    Public Shared Function Hash(password As String) As String
        ' Allocates 16 bytes, since VB array bounds are inclusive.
        Dim salt(15) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(salt)
        End Using

        Dim derived As Byte() = Derive(password, salt, Iterations)
        Return HashPrefix & Iterations & "$" & Convert.ToBase64String(salt) & "$" & Convert.ToBase64String(derived)
    End Function

    Public Shared Function IsHashed(stored As String) As Boolean
        Return stored IsNot Nothing AndAlso
               stored.StartsWith(HashPrefix, StringComparison.Ordinal) AndAlso
               stored.Split("$"c).Length = 4
    End Function

    ' Verifies a password against a stored hash. Falls back to plain comparison
    ' for legacy passwords that are still stored unhashed.
    Public Shared Function Verify(password As String, stored As String) As Boolean
        If Not IsHashed(stored) Then
            Return String.Equals(password, stored, StringComparison.Ordinal)
        End If

        Dim parts() As String = stored.Split("$"c)
        Dim expected As Byte() = Convert.FromBase64String(parts(3))
        Dim actual As Byte() = Derive(password, Convert.FromBase64String(parts(2)), Integer.Parse(parts(1)))

        ' Starts from the length XOR, then ORs in every byte difference without stopping early.
        ' Any nonzero bit makes the result False; for example, lengths 32 and 31 give 63.
        Dim diff As Integer = expected.Length Xor actual.Length
        For i As Integer = 0 To Math.Min(expected.Length, actual.Length) - 1
            diff = diff Or (expected(i) Xor actual(i))
        Next
        Return diff = 0
    End Function

    Private Shared Function Derive(password As String, salt As Byte(), iterationCount As Integer) As Byte()
        Using deriveBytes As New Rfc2898DeriveBytes(password, salt, iterationCount, HashAlgorithmName.SHA256)
            ' 32 bytes matches the SHA-256 output size and is the length Verify expects.
            Return deriveBytes.GetBytes(32)
        End Using
    End Function

    Public Shared Function IsProtected(stored As String) As Boolean
        Return stored IsNot Nothing AndAlso stored.StartsWith(ProtectedPrefix, StringComparison.Ordinal)
    End Function

    ' Encrypts text with Windows DPAPI (current-user scope) for storage, so
    ' secrets remain recoverable at runtime while never being stored in clear.
    Public Shared Function Protect(text As String) As String
        Dim protectedBytes As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(text), Nothing, DataProtectionScope.CurrentUser)
        Return ProtectedPrefix & Convert.ToBase64String(protectedBytes)
    End Function

    Public Shared Function Unprotect(stored As String) As String
        ' Values without the dpapi: prefix are returned unchanged, with Nothing becoming an empty
        ' string, so unencrypted values still read back.
        If Not IsProtected(stored) Then Return If(stored, "")
        Try
            Dim protectedBytes As Byte() = Convert.FromBase64String(stored.Substring(ProtectedPrefix.Length))
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(protectedBytes, Nothing, DataProtectionScope.CurrentUser))
        Catch ex As CryptographicException
            Return ""
        Catch ex As FormatException
            Return ""
        End Try
    End Function

End Class
