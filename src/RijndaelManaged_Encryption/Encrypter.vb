Imports System
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Namespace CrmSynchAddIn.RijndaelManaged_Encryption

    ''' <summary>
    ''' Encrypter recycls bits and peices from the MSDN site.
    ''' </summary>
    Public Class Encrypter

        Private Const ClassName As String = "Encrypter."
        Private mLog As Logger = New Logger()

        ''' <summary>
        ''' Default constructor
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Encrypt a string
        ''' </summary>
        ''' <param name="strInput">unencrypted string, your password.</param>
        ''' <param name="Key">Your private Encryption Key</param>
        ''' <param name="IV">Your private Encruption IV</param>
        ''' <remarks>This routine uses string I/O</remarks>
        Public Function Encrypt(ByVal strInput As String, _
            ByVal Key As Byte(), _
            ByVal IV As Byte() _
        ) As String

            ' RijndaelManaged defaults to a 128-bit block, CBC mode and PKCS7 padding. IV must be
            ' 16 bytes and Key 16, 24 or 32 bytes; any other size throws in CreateEncryptor and
            ' ends in the Catch below.
            Dim rij_alg As RijndaelManaged = New RijndaelManaged()
            Dim strFxName As String
            Dim b() As Byte
            Dim EncIn() As Byte

            strFxName = "Encrypter.Encrypt"
            Try

                ' Len of Nothing or of an empty string is 0, which converts to False, so such
                ' input skips encryption and falls through to the empty return.
                If Len(strInput) Then
                    'Encrypt the text
                    Dim ct As ICryptoTransform = rij_alg.CreateEncryptor(Key, IV)

                    '///// Stream I/O  Start
                    Dim msEncrypt As New MemoryStream()
                    Dim csEncrypt As CryptoStream = New CryptoStream(msEncrypt, ct, CryptoStreamMode.Write)

                    ' UTF-8 gives ASCII text the same bytes as before and keeps every other
                    ' character, so the text comes back unchanged after decryption.
                    EncIn = Encoding.UTF8.GetBytes(strInput)

                    csEncrypt.Write(EncIn, 0, EncIn.Length)
                    ' FlushFinalBlock pads and writes the last block; without it ToArray would
                    ' miss that block. PKCS7 always adds padding: 5 input bytes give 16 output
                    ' bytes, and 16 give 32.
                    csEncrypt.FlushFinalBlock()

                    b = msEncrypt.ToArray

                    ' Latin-1 maps each cipher byte 0-255 to one character and back, so no byte
                    ' is lost; bytes below 128 give the same characters ASCII gave.
                    Return Encoding.GetEncoding(28591).GetString(b)
                    '///// Stream I/O End
                End If

            Catch excInstance As Exception
                mLog.Error(strFxName, excInstance.ToString)

            End Try
            ' Empty input and a logged exception both end here with an empty string, so a caller
            ' cannot tell them apart.
            Return ""
        End Function
        ''' <summary>
        ''' Same steps as Encrypt, but the raw cipher bytes are returned; DecryptB takes this form
        ''' back.
        ''' </summary>
        Public Function EncryptB(ByVal strInput As String, _
            ByVal Key As Byte(), _
            ByVal IV As Byte() _
            ) As Byte()

            Dim rij_alg As RijndaelManaged = New RijndaelManaged()
            Dim b() As Byte
            Dim strFxName As String
            Dim EncryptedBytes As Byte() = Nothing
            Dim EncIn() As Byte

            strFxName = "Encrypter.EncryptB"

            If Len(strInput) Then
                Try
                    'Encrypt the text
                    Dim ct As ICryptoTransform = rij_alg.CreateEncryptor(Key, IV)

                    '///// Stream I/O  Start
                    Dim msEncrypt As New MemoryStream()
                    Dim csEncrypt As CryptoStream = New CryptoStream(msEncrypt, ct, CryptoStreamMode.Write)

                    ' UTF-8, as in Encrypt: ASCII text keeps its old bytes.
                    EncIn = Encoding.UTF8.GetBytes(strInput)

                    csEncrypt.Write(EncIn, 0, EncIn.Length)
                    csEncrypt.FlushFinalBlock()

                    b = msEncrypt.ToArray
                Catch excInstance As Exception
                    mLog.Error(strFxName, excInstance.ToString)

                End Try
            End If
            ' b is assigned only on success, so empty input or a caught exception returns Nothing.
            Return b
        End Function
        ''' <summary>
        ''' Decrypt a string
        ''' </summary>
        ''' <param name="strEncrypt">An encrypted string, likely encrypted with Encry</param>
        ''' <param name="Key">Your private Encryption Key</param>
        ''' <param name="IV">Your private Encruption IV</param>
        Public Function Decrypt(ByVal strEncrypt As String, _
            ByVal Key As Byte(), _
            ByVal IV As Byte() _
        ) As String

            Dim rij_alg As RijndaelManaged = New RijndaelManaged()
            Dim EnBin() As Byte
            Dim strFxName As String
            Dim toSplit() As Byte

            strFxName = "Encrypter.Decrypt"
            Try
                If Len(strEncrypt) Then
                    'Decrypt the text
                    Dim ct As ICryptoTransform = rij_alg.CreateDecryptor(Key, IV)


                    ' The string is turned back into bytes with the same Latin-1 encoding Encrypt
                    ' used to build it.
                    EnBin = Encoding.GetEncoding(28591).GetBytes(strEncrypt)

                    '///// Stream I/O  Start
                    Dim msDecrypt As New MemoryStream(EnBin)
                    Dim csDecrypt As CryptoStream = New CryptoStream(msDecrypt, ct _
                        , CryptoStreamMode.Read)
                    ' A VB array bound is the upper index, so this buffer has EnBin.Length + 1
                    ' elements.
                    toSplit = New Byte(EnBin.Length) {}

                    ' Only the bytes Read returns are the plaintext; the rest of the buffer is
                    ' unused.
                    Dim intRead As Integer = csDecrypt.Read(toSplit, 0, toSplit.Length)

                    Return Encoding.UTF8.GetString(toSplit, 0, intRead)
                End If

            Catch excInstance As Exception
                mLog.Error(strFxName, excInstance.ToString)
            End Try
            Return String.Empty

        End Function
        ''' <summary>
        ''' Decrypts a byte array
        ''' </summary>
        ''' <param name="Key">Your private Encryption Key</param>
        ''' <param name="IV">Your private Encruption IV</param>
        Public Function DecryptB(ByVal Encrypted() As Byte, _
            ByVal Key As Byte(), _
            ByVal IV As Byte() _
        ) As String

            Dim rij_alg As RijndaelManaged = New RijndaelManaged()
            Dim strFxName As String
            Dim btb() As Byte

            Dim sb As StringBuilder = New StringBuilder

            strFxName = "Encrypter.DecryptB"
            Try
                ' Nothing input returns Nothing, while every other failure path returns
                ' String.Empty.
                If (Encrypted Is Nothing) Then
                    Return Nothing
                End If
                If Encrypted.Length > -1 Then
                    'Decrypt the text
                    Dim ct As ICryptoTransform = rij_alg.CreateDecryptor(Key, IV)

                    If ct Is Nothing Then
                        mLog.Verbose(strFxName, "ctDecryptor is Nothing")
                        Return String.Empty
                    End If

                    '///// Stream I/O  Start
                    Dim msDecrypt As New MemoryStream(Encrypted)

                    If msDecrypt Is Nothing Then
                        mLog.Verbose(strFxName, "msDecrypt is nothing")
                        Return String.Empty
                    End If

                    Dim csDecrypt As CryptoStream = New CryptoStream(msDecrypt, ct _
                        , CryptoStreamMode.Read)

                    If csDecrypt Is Nothing Then
                        mLog.Verbose(strFxName, "csDecrypt is nothing")
                        Return String.Empty
                    End If


                    ' Length + 1 elements, and PKCS7 plaintext is always shorter than its
                    ' ciphertext, so at least the last byte stays zero. A 32-byte input holding 20
                    ' plaintext bytes leaves indices 20 to 32 at zero.
                    btb = New Byte(Encrypted.Length) {}

                    ' Cryptostream's Read Returns and Int.
                    ' It indicates the Number of Bytes from the Stream.
                    csDecrypt.Read(btb, 0, btb.Length)
                    ' The first zero byte ends the text, so a plaintext that itself holds a zero
                    ' byte is cut short there.
                    For ic As Integer = 0 To btb.Length - 1
                        ' If NOT 0 then read the Byte Value
                        ' into the Char and then Append the
                        ' Character to the StringBuilder.
                        If btb(ic) Then
                            sb.Append(Chr(btb(ic)))
                        Else
                            ' When this is Zero, its the End of the Data.
                            Exit For
                        End If
                    Next ic

                    ' sb took one character per byte before the first zero, so its length is the
                    ' byte count of the UTF-8 text EncryptB wrote.
                    Return Encoding.UTF8.GetString(btb, 0, sb.Length)
                End If

            Catch excInstance As Exception
                ' A wrong Key or IV can surface as a CryptographicException for invalid padding;
                ' it is logged here and String.Empty is returned.
                mLog.Error(strFxName, excInstance.ToString)
            End Try
            Return String.Empty

        End Function
    End Class

End Namespace
