' Encrypts and decrypts byte arrays with an RC2 key derived from an MD5 hash of a passphrase
' through the Windows CE CryptoAPI, and adds helpers for hex text, string reversal and writing a
' small XML card. Encrypt and Decrypt each acquire a verify-only provider context, ask
' GetCryptoKey for the key, run the cipher, then destroy the key and release the context in
' Finally blocks. Any failing API call goes to Failed, which throws a SystemException with the
' last error code and its system message. Decryption only succeeds with the passphrase used for
' encryption, because the key depends on nothing else.
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' Wrapper to call CryptoAPIs on Windows CE
''' </summary>
Public Class Crypto
    ''' <summary>
    ''' Only Shared members are exposed, so no instance is ever needed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Works in two passes: a sizing call reports how long the ciphertext will be, then the
    ''' plaintext is encrypted in place inside a buffer of that size.
    ''' </summary>
    Public Shared Function Encrypt(ByVal passphrase As String, ByVal data As Byte()) As Byte()
        Dim encrypted As Byte() = Nothing
        Dim hProv As IntPtr = IntPtr.Zero
        Dim hKey As IntPtr = IntPtr.Zero

        Try
            ' Acquire the default CSP
            If Not WinApi.CryptAcquireContext(hProv, Nothing, "Microsoft Base Cryptographic Provider v1.0", WinApi.PROV_RSA_FULL, WinApi.CRYPT_VERIFYCONTEXT) Then
                Failed("CryptAcquireContext")
            End If

            ' Create a session key for RC2 encryption
            hKey = GetCryptoKey(hProv, passphrase)

            ' Set the buffer size
            Dim dwDataLength As Integer = data.Length
            Dim dwBufferLength As Integer = data.Length
            ' With no buffer CryptEncrypt only writes the required ciphertext length into
            ' dwDataLength; with Final True the block cipher pads to the next whole 8-byte block,
            ' so 10 bytes of input report 16 and exactly 8 bytes report 16 as well.
            If Not WinApi.CryptEncrypt(hKey, IntPtr.Zero, True, 0, Nothing, dwDataLength, dwBufferLength) Then
                Failed("CryptEncrypt")
            End If

            ' Allocate buffer dwDataLength bytes long, and copy data into 
            encrypted = New Byte(dwDataLength - 1) {}
            ' The plaintext fills the front of the larger buffer; the trailing bytes are room for
            ' the padding the final block adds.
            System.Buffer.BlockCopy(data, 0, encrypted, 0, data.Length)

            ' encrypt the data        
            dwDataLength = data.Length

            ' Encrypt the data
            dwBufferLength = encrypted.Length
            ' dwDataLength now states how many bytes are plaintext and dwBufferLength how much
            ' room the buffer has; on return the buffer holds the full ciphertext.
            If Not WinApi.CryptEncrypt(hKey, IntPtr.Zero, True, 0, encrypted, dwDataLength, dwBufferLength) Then
                Failed("CryptEncrypt")
            End If
        Finally
            ' The key is destroyed before the context that created it is released; each handle is
            ' only cleaned up if it was actually obtained.
            If Not hKey.Equals(IntPtr.Zero) Then
                WinApi.CryptDestroyKey(hKey)
            End If
            If Not hProv.Equals(IntPtr.Zero) Then
                WinApi.CryptReleaseContext(hProv, 0)
            End If
        End Try

        Return encrypted
    End Function

    Public Shared Function Decrypt(ByVal passphrase As String, ByVal data As Byte()) As Byte()
        Dim decrypted As Byte() = Nothing
        Dim hProvider As IntPtr = IntPtr.Zero
        Dim hKey As IntPtr = IntPtr.Zero
        Dim dataCopy As Byte() = DirectCast(data.Clone(), Byte())

        Try
            ' Acquire the default CSP
            If Not WinApi.CryptAcquireContext(hProvider, Nothing, "Microsoft Base Cryptographic Provider v1.0", WinApi.PROV_RSA_FULL, WinApi.CRYPT_VERIFYCONTEXT) Then
                Failed("CryptAcquireContext")
            End If

            ' Derive a session key from the hash object
            hKey = GetCryptoKey(hProvider, passphrase)

            ' The dwDataLen parameter initially specifies the length of the buffer,
            ' hence we need the clone incase this is called with the original buffer.
            Dim dwDataLen As Integer = dataCopy.Length
            ' The buffer is decrypted in place and dwDataLen shrinks to the plaintext length once
            ' the final block's padding is removed.
            If Not WinApi.CryptDecrypt(hKey, IntPtr.Zero, True, 0, dataCopy, dwDataLen) Then
                Failed("CryptDecrypt")
            End If

            ' Only the plaintext part of the copy is returned; a 16-byte ciphertext of a 10-byte
            ' message yields a 10-byte array.
            decrypted = New Byte(dwDataLen - 1) {}
            System.Buffer.BlockCopy(dataCopy, 0, decrypted, 0, dwDataLen)
        Finally
            If Not hKey.Equals(IntPtr.Zero) Then
                WinApi.CryptDestroyKey(hKey)
            End If
            If Not hProvider.Equals(IntPtr.Zero) Then
                WinApi.CryptReleaseContext(hProvider, 0)
            End If
        End Try

        Return decrypted
    End Function

    Private Class WinApi
        ''' <summary>
        ''' Algorithm identifiers are bit fields: class from bit 13, type from bit 9 and a sub-id in
        ''' the low bits, combined with Or. For example CALG_RC2 is 24576 Or 1536 Or 2 = 26114
        ''' (&amp;H6602) and CALG_MD5 is 32768 Or 3 = 32771 (&amp;H8003).
        ''' </summary>
        Private Const ALG_CLASS_HASH As Integer = (4 << 13) ' 32768

        Private Const ALG_TYPE_ANY As Integer = (0)
        Private Const ALG_CLASS_DATA_ENCRYPT As Integer = (3 << 13) ' 24576
        Private Const ALG_TYPE_STREAM As Integer = (4 << 9) ' 2048

        Private Const ALG_TYPE_BLOCK As Integer = (3 << 9) ' 1536
        Private Const ALG_SID_DES As Integer = 1
        Private Const ALG_SID_RC4 As Integer = 1

        Private Const ALG_SID_RC2 As Integer = 2

        Private Const ALG_SID_MD5 As Integer = 3
        Public Shared ReadOnly CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
        Public Shared ReadOnly CALG_DES As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_BLOCK Or ALG_SID_DES)
        Public Shared ReadOnly CALG_RC2 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_BLOCK Or ALG_SID_RC2)
        Public Shared ReadOnly CALG_RC4 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4)

        Public Const MS_DEF_PROV As String = "Microsoft Base Cryptographic Provider v1.0"
        Public Const PROV_RSA_FULL As Integer = 1

        Public Const CRYPT_VERIFYCONTEXT As Integer = &HF0000000
        Public Const CRYPT_EXPORTABLE As Integer = &H1

        Private Const CryptDll As String = "coredll.dll"
        Private Const KernelDll As String = "coredll.dll"

        Public Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = 4096
#Region "Externals"
        ' API externals
        <DllImport(CryptDll, EntryPoint:="CryptAcquireContext")> _
         Public Shared Function CryptAcquireContext(ByRef phProv As IntPtr, _
           ByVal pszContainer As String, _
           ByVal pszProvider As String, _
           ByVal dwProvType As Integer, _
           ByVal dwFlags As Integer) As Boolean
        End Function

        <DllImport(CryptDll, EntryPoint:="CryptReleaseContext")> _
        Public Shared Function CryptReleaseContext(ByVal hProv As IntPtr, _
          ByVal dwFlags As Integer) As Boolean
        End Function

        <DllImport(CryptDll, EntryPoint:="CryptDeriveKey")> _
        Public Shared Function CryptDeriveKey(ByVal hProv As IntPtr, _
          ByVal Algid As Integer, _
          ByVal hBaseData As IntPtr, _
          ByVal dwFlags As Integer, _
          ByRef phKey As IntPtr) As Boolean
        End Function

        <DllImport(CryptDll, EntryPoint:="CryptCreateHash")> _
        Public Shared Function CryptCreateHash(ByVal hProv As IntPtr, _
          ByVal Algid As Integer, _
          ByVal hKey As IntPtr, _
          ByVal dwFlags As Integer, _
          ByRef phHash As IntPtr) As Boolean
        End Function

        <DllImport(CryptDll, EntryPoint:="CryptHashData")> _
        Public Shared Function CryptHashData(ByVal hHash As IntPtr, _
          ByVal pbData As Byte(), _
          ByVal dwDataLen As Integer, _
          ByVal dwFlags As Integer) As Boolean
        End Function

        ''' <summary>
        ''' pdwDataLen is read as the plaintext length and rewritten with the ciphertext length;
        ''' dwBufLen is the capacity of pbData and is passed by value.
        ''' </summary>
        <DllImport(CryptDll, EntryPoint:="CryptEncrypt")> _
        Public Shared Function CryptEncrypt(ByVal hKey As IntPtr, _
          ByVal hHash As IntPtr, _
          <MarshalAs(UnmanagedType.Bool)> ByVal Final As Boolean, _
          ByVal dwFlags As Integer, _
          ByVal pbData As Byte(), _
          ByRef pdwDataLen As Integer, _
          ByVal dwBufLen As Integer) As Boolean
        End Function

        <DllImport(CryptDll, EntryPoint:="CryptDecrypt")> _
        Public Shared Function CryptDecrypt(ByVal hKey As IntPtr, _
          ByVal hHash As IntPtr, _
          <MarshalAs(UnmanagedType.Bool)> ByVal Final As Boolean, _
          ByVal dwFlags As Integer, _
          ByVal pbData As Byte(), _
          ByRef pdwDataLen As Integer) As Boolean
        End Function

        <DllImport(CryptDll, EntryPoint:="CryptDestroyHash")> _
        Public Shared Function CryptDestroyHash(ByVal hHash As IntPtr) As Boolean
        End Function

        <DllImport(CryptDll, EntryPoint:="CryptDestroyKey")> _
        Public Shared Function CryptDestroyKey(ByVal hKey As IntPtr) As Boolean
        End Function

        <DllImport(KernelDll, EntryPoint:="GetLastError")> _
        Public Shared Function GetLastError() As Integer
        End Function

        <DllImport(KernelDll, EntryPoint:="FormatMessage")> _
        Public Shared Function FormatMessage(ByVal dwFlags As Integer, _
          ByVal lpSource As String, _
          ByVal dwMessageId As Integer, _
          ByVal dwLanguageId As Integer, _
          ByVal lpBuffer As Text.StringBuilder, _
          ByVal nSize As Integer, _
          ByVal Arguments As String()) As Integer
        End Function
#End Region
    End Class

    ''' <summary>
    ''' Hashes the passphrase with MD5 and derives an RC2 session key from that hash; the caller
    ''' owns the returned key and must destroy it, while the hash is always destroyed here.
    ''' Encoding.ASCII turns every character above 127 into '?', so passphrases differing only in
    ''' such characters give the same key.
    ''' </summary>
    Private Shared Function GetCryptoKey(ByVal hProv As IntPtr, ByVal passphrase As String) As IntPtr
        Dim hash As IntPtr = IntPtr.Zero
        Dim key As IntPtr = IntPtr.Zero

        Try
            ' Create a hash object
            If Not WinApi.CryptCreateHash(hProv, WinApi.CALG_MD5, IntPtr.Zero, 0, hash) Then
                Failed("CryptCreateHash")
            End If

            ' Hash the password string
            Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(passphrase)
            If Not WinApi.CryptHashData(hash, bytes, bytes.Length, 0) Then
                Failed("CryptHashData")
            End If

            ' Create a session key for RC2 encryption algorithm
            If Not WinApi.CryptDeriveKey(hProv, WinApi.CALG_RC2, hash, 1, key) Then
                Failed("CryptDeriveKey")
            End If
        Finally
            If Not hash.Equals(IntPtr.Zero) Then
                ' Destroy the hash object
                WinApi.CryptDestroyHash(hash)
            End If
        End Try

        Return key
    End Function

    ''' <summary>
    ''' Must run straight after the failing API call so GetLastError still reports that call's
    ''' error. It never returns normally: it always throws, and the message holds the command name,
    ''' the error code in hex and up to 500 characters of system text, or N/A when FormatMessage
    ''' itself throws.
    ''' </summary>
    Private Shared Sub Failed(ByVal command As String)
        ' Get the error message and throw a SystemException
        Dim errorCode As Integer = WinApi.GetLastError()

        ' Format the message
        Dim messageBuffer As New Text.StringBuilder(500)
        Try
            WinApi.FormatMessage(WinApi.FORMAT_MESSAGE_FROM_SYSTEM, Nothing, errorCode, 0, messageBuffer, 500, Nothing)
        Catch
            messageBuffer.Append("N/A.")
        End Try
        Throw New SystemException(String.Format("{0} failed." & ControlChars.Cr & _
          ControlChars.Lf & "Last error - 0x{1:x}." & ControlChars.Cr & _
          ControlChars.Lf & "Error message - {2}", command, errorCode, _
          messageBuffer.ToString()))
    End Sub

    ''' <summary>
    ''' Reverses the string by walking it from the last character to the first with 1-based Mid, so
    ''' "abc" becomes "cba" and an empty string stays empty.
    ''' </summary>
    Public Shared Function ScrambleKey(ByVal v_strKey As String) As String
        Dim i As Integer
        Dim o As Integer
        Dim sb As New System.Text.StringBuilder

        For i = 1 To v_strKey.Length
            o = v_strKey.Length - i + 1
            sb.Append(Mid(v_strKey, o, 1))
        Next
        ScrambleKey = sb.ToString
    End Function
    ''' <summary>
    ''' Writes the name, e-mail, product id and key into a small XML file; returns True only if the
    ''' whole document was written, False on any exception, and closes the writer in every case.
    ''' </summary>
    Public Shared Function CreateVCard(ByVal iFileName As String, ByVal MyName As String, ByVal MyEmail As String, ByVal MyProdID As String, ByVal MyKey As String) As Boolean
        Dim writer As XmlTextWriter
        Try
            writer = New XmlTextWriter(iFileName, Text.Encoding.Default)
            With writer
                ' Formateert voor leesbaarheid
                .Formatting = Formatting.Indented
                .Indentation = 4

                ' Schrijf de XML decl uit. 
                .WriteRaw("<?xml version=""1.0""?>")
                .WriteComment("Example Software 2006 - Write VCARD to XML")
                .WriteComment("AUTHOR - Sample Author")

                ' Schrijf het eerste element
                .WriteStartElement("VCard")

                ' Schrijf het eerste element
                .WriteStartElement("Val1")
                ' This overload takes local name, namespace and value, so val is written in the
                ' DS2006 namespace and the writer adds a namespace declaration with a generated
                ' prefix.
                .WriteAttributeString("val", "DS2006", MyName)
                .WriteEndElement()

                ' Schrijf het tweede element
                .WriteStartElement("Val2")
                .WriteString(MyEmail)
                .WriteEndElement()

                ' Schrijf het derde element
                .WriteStartElement("Val3")
                .WriteString(MyProdID)
                .WriteEndElement()

                ' Schrijf het vierde element
                .WriteStartElement("Val4")
                .WriteString(MyKey)
                .WriteEndElement()

                ' Schrijf het afsluit element uit
                .WriteEndElement()
            End With
            CreateVCard = True
        Catch ex As Exception
            CreateVCard = False
        Finally
            If writer IsNot Nothing Then
                writer.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Encodes each character as two hex digits of its Asc code: "AB" becomes "4142", and a code
    ''' below 16 such as 10 is padded from "A" to "0A".
    ''' </summary>
    Public Shared Function ExportEncrypted(ByVal encrypted As String) As String
        Dim i As Integer
        ExportEncrypted = ""
        For i = 1 To Len(encrypted)
            ExportEncrypted = ExportEncrypted & Right("0" & Hex(Asc(Mid(encrypted, i, 1))), 2)
        Next i
    End Function

    ''' <summary>
    ''' Reverses ExportEncrypted two digits at a time; an odd trailing digit is ignored, so "414"
    ''' yields "A".
    ''' </summary>
    Public Shared Function ImportEncrypted(ByVal asExported As String) As String
        Dim i As Integer
        ImportEncrypted = ""
        For i = 1 To Len(asExported) - 1 Step 2
            ImportEncrypted = ImportEncrypted & Chr(CInt("&H" & Mid(asExported, i, 2)))
        Next i
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits and a space, and the last space is trimmed: {10,
    ''' 255} gives "0A FF". An empty array leaves an empty string, so Substring gets length -1 and
    ''' throws.
    ''' </summary>
    Public Shared Function ConvertToHexString(ByVal data As Byte()) As String
        Dim hexstring As String = ""

        For Each b As Byte In data
            hexstring &= String.Format("{0:X2} ", b)
        Next
        hexstring = hexstring.Substring(0, hexstring.Length - 1)

        Return hexstring
    End Function

    ''' <summary>
    ''' Inverse of ConvertToHexString: splits on single spaces and parses each piece as hex, so "0A
    ''' FF" yields {10, 255}.
    ''' </summary>
    Public Shared Function ConvertFromHexString(ByVal hexString As String) As Byte()
        Dim values As String() = hexString.Split(" ".ToCharArray())

        Dim data As Byte() = New Byte(values.Length - 1) {}
        For index As Integer = 0 To values.Length - 1
            data(index) = Byte.Parse(values(index), Globalization.NumberStyles.AllowHexSpecifier)
        Next

        Return data
    End Function


End Class
