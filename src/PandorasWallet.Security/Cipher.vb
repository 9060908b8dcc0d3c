Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Public Class Cipher

    Private Shared ReadOnly HashProvider As New SHA1Managed

    ''' <summary>
    ''' Create a SHA1 hash
    ''' </summary>
    ''' <param name="Text">Text to be hashed</param>
    ''' <returns>Returns the hash as an unicode string</returns>
    ''' <remarks></remarks>
    Public Shared Function Hash(Text As String) As String

        Dim res = Hash(Encoding.Unicode.GetBytes(Text))
        Return Encoding.Unicode.GetString(res, 0, res.Length)

    End Function

    Private Shared Function Hash(Data As Byte()) As Byte()

        Return HashProvider.ComputeHash(Data)

    End Function

    ''' <summary>
    ''' Encrypt a stream
    ''' </summary>
    ''' <param name="Stream">The input stream to encrypt</param>
    ''' <param name="Password">The password to use to crypt the stream</param>
    ''' <returns>The encrypted stream</returns>
    ''' <remarks></remarks>
    Public Shared Function Encrypt(Stream As Stream, Password As String) As CryptoStream

        Dim KeyDerivation As New Rfc2898DeriveBytes(Password, Encoding.Unicode.GetBytes(Password))
        Dim Provider As New AesManaged
        Provider.Key = KeyDerivation.GetBytes(16)

        Dim lIV = BitConverter.GetBytes(Provider.IV.Length)
        Stream.Write(lIV, 0, lIV.Length)
        Stream.Write(Provider.IV, 0, Provider.IV.Length)

        Return New CryptoStream(Stream, Provider.CreateEncryptor, CryptoStreamMode.Write)

    End Function

    ''' <summary>
    ''' Decrypt a stream
    ''' </summary>
    ''' <param name="Stream">The encrypted input stream to decrypte</param>
    ''' <param name="Password">The password used to crypt the stream</param>
    ''' <returns>The decoded stream</returns>
    ''' <remarks></remarks>
    Public Shared Function Decrypt(Stream As Stream, Password As String) As CryptoStream

        Dim KeyDerivation As New Rfc2898DeriveBytes(Password, Encoding.Unicode.GetBytes(Password))
        Dim Provider As New AesManaged
        Dim lIV(3), bIV() As Byte
        Provider.Key = KeyDerivation.GetBytes(16)

        Stream.Read(lIV, 0, 4)
        bIV = New Byte(BitConverter.ToInt32(lIV, 0) - 1) {}
        Stream.Read(bIV, 0, bIV.Length)
        Provider.IV = bIV

        Return New CryptoStream(Stream, Provider.CreateDecryptor, CryptoStreamMode.Read)


    End Function

End Class
