Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Module Func

    ''' <summary>
    ''' Encrypt String (Key) In (Key) Using Rijndael (AES) Encryption Method By Default '(AES_256_CBC)'
    ''' </summary>
    ''' <param name="File">String To Be Encrypter Using Key</param>
    ''' <param name="Key"> Rijndael (AES) Key</param>
    ''' <returns>Encrypter [String]</returns>
    Public Function EncryptString(File As String, Key As String)

        Dim RijndaelManaged As New RijndaelManaged
        Dim Document As Byte()
        Dim Salt As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
        Dim Key1 As New Rfc2898DeriveBytes(Key, Salt)

        RijndaelManaged.Key = Key1.GetBytes(RijndaelManaged.Key.Length)
        RijndaelManaged.IV = Key1.GetBytes(RijndaelManaged.IV.Length)

        Dim Stream As New MemoryStream
        Dim Write As New CryptoStream(Stream, RijndaelManaged.CreateEncryptor, CryptoStreamMode.Write)

        Document = Encoding.UTF8.GetBytes(File)
        Write.Write(Document, 0, Document.Length)
        Write.Close()
        File = Convert.ToBase64String(Stream.ToArray)
        Return File

    End Function


    ''' <summary>
    ''' Decrypt String (Key) In (Key) Using Rijndael (AES) Decryption Method By Default '(AES_256_CBC)'
    ''' </summary>
    ''' <param name="UDecryptU">String To Be Decrypt Using Key</param>
    ''' <param name="UKeyU">Rijndael (AES) Key</param>
    ''' <returns>Decrypter [String]</returns>
    Public Function RijndaelDecrypt(UDecryptU As String, UKeyU As String)
        Dim RijndaelManaged As New RijndaelManaged
        Dim Document As Byte()
        Dim Salt As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
        Dim Key As New Rfc2898DeriveBytes(UKeyU, Salt)
        RijndaelManaged.Key = Key.GetBytes(RijndaelManaged.Key.Length)
        RijndaelManaged.IV = Key.GetBytes(RijndaelManaged.IV.Length)
        Dim Stream As New MemoryStream
        Dim Write As New CryptoStream(Stream, RijndaelManaged.CreateDecryptor, CryptoStreamMode.Write)
        Try
            Document = Convert.FromBase64String(UDecryptU)
            Write.Write(Document, 0, Document.Length)
            Write.Close()
            UDecryptU = Encoding.UTF8.GetString(Stream.ToArray)
        Catch
        End Try
        Return UDecryptU
    End Function

End Module
