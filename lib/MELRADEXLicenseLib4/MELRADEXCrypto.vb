Imports System.Text

''' <summary>
''' The crypto classes: Data (bytes seen as bytes, text or Base64), Symmetric (AES, and the
''' TranslateTo / TranslateFrom form in which registration strings are stored), Hash (CRC16,
''' CRC64 or SHA256 over blocks) and Asymmetric (RSA with an XML private key).
''' </summary>
Public MustInherit Class MELRADEXCrypto

    Public NotInheritable Class Enums
        Private Sub New()
        End Sub

        ''' <summary>Key numbers for TranslateTo / TranslateFrom, by what the value is.</summary>
        Public Enum SymmetricKeyTypes
            General = 0
            ChangeJournal = 4
        End Enum
    End Class

    ''' <summary>Bytes, read or set as the bytes, as UTF-8 text or as Base64.</summary>
    Public Class Data
        Private m_Bytes As Byte() = New Byte() {}

        Public Sub New()
        End Sub

        Public Sub New(ByVal Bytes As Byte())
            Me.Bytes = Bytes
        End Sub

        Public Sub New(ByVal Text As String)
            Me.Text = Text
        End Sub

        Public Property Bytes As Byte()
            Get
                Return m_Bytes
            End Get
            Set(value As Byte())
                m_Bytes = If(value, New Byte() {})
            End Set
        End Property

        Public Property Text As String
            Get
                Return Encoding.UTF8.GetString(m_Bytes)
            End Get
            Set(value As String)
                m_Bytes = Encoding.UTF8.GetBytes(If(value, ""))
            End Set
        End Property

        Public Property Base64 As String
            Get
                Return Convert.ToBase64String(m_Bytes)
            End Get
            Set(value As String)
                m_Bytes = Convert.FromBase64String(If(value, ""))
            End Set
        End Property

        Public Function ToBase64() As String
            Return Base64
        End Function

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>
    ''' AES (Rijndael with a 128-bit block) in CBC mode with PKCS7 padding. A key whose length is
    ''' not an AES key size is hashed to 256 bits. With the default initialization vector (taken
    ''' from the key) the same data and key always give the same result; without it a random
    ''' vector leads the encrypted bytes.
    ''' </summary>
    Public Class Symmetric
        Implements IDisposable

        Public Enum Provider
            RijndaelManaged = 0
            RijndaelMSAzureKeyVault = 1
        End Enum

        ''' <summary>Key numbers 1 and 2 (the user id and the password) under other names.</summary>
        Public Enum SKEQRate
            Slow = 1
            Superfast = 2
        End Enum

        Private ReadOnly m_Aes As Aes = Aes.Create()
        Private ReadOnly m_UseDefaultIV As Boolean
        Private m_Key As Data

        Public Sub New(ByVal SymProvider As Provider, Optional ByVal UseDefaultInitializationVector As Boolean = True)
            m_UseDefaultIV = UseDefaultInitializationVector
        End Sub

        ''' <summary>A new object holds a random key until one is set.</summary>
        Public Property Key As Data
            Get
                If m_Key Is Nothing Then m_Key = New Data(m_Aes.Key)
                Return m_Key
            End Get
            Set(value As Data)
                m_Key = value
            End Set
        End Property

        Private Function KeyBytes() As Byte()
            Dim k As Byte() = Key.Bytes
            If k.Length = 16 OrElse k.Length = 24 OrElse k.Length = 32 Then Return k
            Using sha As SHA256 = SHA256.Create()
                Return sha.ComputeHash(k)
            End Using
        End Function

        Private Shared Function DefaultIV(ByVal Key As Byte()) As Byte()
            Using hmac As New HMACSHA256(Key)
                Dim iv(15) As Byte
                Array.Copy(hmac.ComputeHash(Encoding.ASCII.GetBytes("IV")), iv, 16)
                Return iv
            End Using
        End Function

        Public Function Encrypt(ByVal d As Data) As Data
            Dim k As Byte() = KeyBytes()
            Dim iv As Byte() = If(m_UseDefaultIV, DefaultIV(k), RandomBytes(16))
            Using enc As ICryptoTransform = m_Aes.CreateEncryptor(k, iv)
                Dim ct As Byte() = enc.TransformFinalBlock(d.Bytes, 0, d.Bytes.Length)
                Return New Data(If(m_UseDefaultIV, ct, iv.Concat(ct).ToArray()))
            End Using
        End Function

        Public Function Decrypt(ByVal d As Data) As Data
            Dim k As Byte() = KeyBytes()
            Dim b As Byte() = d.Bytes
            Dim iv As Byte() = If(m_UseDefaultIV, DefaultIV(k), b.Take(16).ToArray())
            Dim start As Integer = If(m_UseDefaultIV, 0, 16)
            Using dec As ICryptoTransform = m_Aes.CreateDecryptor(k, iv)
                Return New Data(dec.TransformFinalBlock(b, start, b.Length - start))
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Aes.Dispose()
        End Sub

        '------------------------------------------------------------------------------------
        ' Stored registration strings (SQL logins and passwords, mail and FTP passwords, the /$
        ' and /# switches). The stored form is "*6" and Base64 of a 16-byte synthetic vector
        ' (HMAC-SHA256 of the text under the key number's MAC key) followed by the text under AES
        ' with the key number's encryption key (SIV construction: deterministic and checked).
        ' A value that is not in this form, or was translated under another key number, reads
        ' back as an empty string. "*7" is another form: a value encrypted for an agent, which its
        ' file-IO service decrypts (ProcessValue) before it reads the stored form.
        '------------------------------------------------------------------------------------
        Private Const TranslatedPrefix As String = "*6"
        Private Shared ReadOnly TranslateSecret As Byte() =
            SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("MELRADEXLicenseLib4 registration translation"))

        Private Shared Function DeriveKey(ByVal Purpose As String, ByVal KeyNumber As Integer) As Byte()
            Using hmac As New HMACSHA256(TranslateSecret)
                Return hmac.ComputeHash(Encoding.ASCII.GetBytes(Purpose & KeyNumber.ToString(Globalization.CultureInfo.InvariantCulture)))
            End Using
        End Function

        Private Shared Function SyntheticIV(ByVal KeyNumber As Integer, ByVal Plain As Byte()) As Byte()
            Using hmac As New HMACSHA256(DeriveKey("M", KeyNumber))
                Return hmac.ComputeHash(Plain).Take(16).ToArray()
            End Using
        End Function

        Public Shared Function TranslateTo(ByVal Value As String, Optional ByVal KeyNumber As Integer = 0) As String
            If String.IsNullOrEmpty(Value) Then Return ""
            Dim plain As Byte() = Encoding.UTF8.GetBytes(Value)
            Dim iv As Byte() = SyntheticIV(KeyNumber, plain)
            Using a As Aes = Aes.Create(), enc As ICryptoTransform = a.CreateEncryptor(DeriveKey("E", KeyNumber), iv)
                Return TranslatedPrefix & Convert.ToBase64String(iv.Concat(enc.TransformFinalBlock(plain, 0, plain.Length)).ToArray())
            End Using
        End Function

        Public Shared Function TranslateFrom(ByVal Value As String, Optional ByVal KeyNumber As Integer = 0) As String
            If Value Is Nothing OrElse Not Value.StartsWith(TranslatedPrefix, StringComparison.Ordinal) Then Return ""
            Dim raw As Byte()
            Try
                raw = Convert.FromBase64String(Value.Substring(TranslatedPrefix.Length))
            Catch ex As FormatException
                Return ""
            End Try
            If raw.Length < 32 OrElse raw.Length Mod 16 <> 0 Then Return ""
            Dim iv As Byte() = raw.Take(16).ToArray()
            Dim plain As Byte()
            Using a As Aes = Aes.Create(), dec As ICryptoTransform = a.CreateDecryptor(DeriveKey("E", KeyNumber), iv)
                Try
                    plain = dec.TransformFinalBlock(raw, 16, raw.Length - 16)
                Catch ex As CryptographicException
                    Return ""
                End Try
            End Using
            ' The vector is the text's own check: any other key number gives another one.
            Dim check As Byte() = SyntheticIV(KeyNumber, plain)
            Dim diff As Integer = 0
            For i As Integer = 0 To 15
                diff = diff Or (check(i) Xor iv(i))
            Next
            If diff <> 0 Then Return ""
            Return Encoding.UTF8.GetString(plain)
        End Function
    End Class

    ''' <summary>A hash over blocks: CalculateBlock for each block, CalculateFinalBlock for the last.</summary>
    Public Class Hash
        Implements IDisposable

        Public Enum Provider
            CRC16 = 1
            CRC64 = 2
            SHA256 = 3
        End Enum

        Private ReadOnly m_Algorithm As HashAlgorithm
        Private m_Value As Data

        Public Sub New(ByVal HashProvider As Provider)
            Select Case HashProvider
                Case Provider.CRC16
                    m_Algorithm = New CrcAlgorithm(16, &HA001UL, 0UL)                              ' CRC-16/ARC
                Case Provider.CRC64
                    m_Algorithm = New CrcAlgorithm(64, &HC96C5795D7870F42UL, &HFFFFFFFFFFFFFFFFUL) ' CRC-64/XZ
                Case Else
                    m_Algorithm = System.Security.Cryptography.SHA256.Create()
            End Select
        End Sub

        Public Sub CalculateBlock(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer)
            m_Algorithm.TransformBlock(Buffer, Offset, Count, Nothing, 0)
        End Sub

        Public Function CalculateFinalBlock(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer) As Data
            m_Algorithm.TransformFinalBlock(Buffer, Offset, Count)
            m_Value = New Data(m_Algorithm.Hash)
            Return m_Value
        End Function

        ''' <summary>The hash, once CalculateFinalBlock has run.</summary>
        Public ReadOnly Property Value As Data
            Get
                Return m_Value
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Algorithm.Dispose()
        End Sub

        ''' <summary>A reflected table-driven CRC of 16 or 64 bits; the result is big-endian.</summary>
        Private NotInheritable Class CrcAlgorithm
            Inherits HashAlgorithm
            Private ReadOnly m_Table(255) As ULong
            Private ReadOnly m_InitXor As ULong
            Private m_Crc As ULong

            Public Sub New(ByVal Width As Integer, ByVal ReflectedPoly As ULong, ByVal InitXor As ULong)
                HashSizeValue = Width
                m_InitXor = InitXor
                For i As Integer = 0 To 255
                    Dim c As ULong = CULng(i)
                    For b As Integer = 1 To 8
                        c = If((c And 1UL) <> 0, (c >> 1) Xor ReflectedPoly, c >> 1)
                    Next
                    m_Table(i) = c
                Next
                Initialize()
            End Sub

            Public Overrides Sub Initialize()
                m_Crc = m_InitXor
            End Sub

            Protected Overrides Sub HashCore(ByVal array As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)
                For i As Integer = ibStart To ibStart + cbSize - 1
                    m_Crc = m_Table(CInt((m_Crc Xor array(i)) And &HFFUL)) Xor (m_Crc >> 8)
                Next
            End Sub

            Protected Overrides Function HashFinal() As Byte()
                Dim v As ULong = m_Crc Xor m_InitXor
                Dim n As Integer = HashSizeValue \ 8
                Dim r(n - 1) As Byte
                For i As Integer = 0 To n - 1
                    r(n - 1 - i) = CByte((v >> (8 * i)) And &HFFUL)
                Next
                Return r
            End Function
        End Class
    End Class

    ''' <summary>RSA (OAEP padding) with a key given as XML (RSA.ToXmlString).</summary>
    Public Class Asymmetric
        Implements IDisposable

        Public Function Decrypt(ByVal EncryptedData As Data, ByVal PrivateKeyXml As String) As Data
            Using rsa As New RSACryptoServiceProvider()
                rsa.PersistKeyInCsp = False
                rsa.FromXmlString(PrivateKeyXml)
                Return New Data(rsa.Decrypt(EncryptedData.Bytes, True))
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Private Shared Function RandomBytes(ByVal Count As Integer) As Byte()
        Dim b(Count - 1) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(b)
        End Using
        Return b
    End Function
End Class
