''' <summary>
''' Wraps RSA encryption, decryption, signing and verification of strings and files around PEM key
''' files. Each public method creates a new CertificadoPEM to load the key from the given path. It
''' turns input text into bytes through Helper using the current ANSI code page, runs the
''' RSACryptoServiceProvider operation, and turns binary output into text, as hex or as code-page
''' characters, according to _EncDecInHex. Encrypt and verify load a public key, while decrypt and
''' sign load a private key, and both sides of each pair must use the same hex setting and hash
''' choice. Failures are swallowed: string methods return an empty string and Boolean methods return
''' False.
''' </summary>
Public Class CifradoRSA

#Region "Constantes Publicas"
    Public Enum TiposCertificado
        PEM = 1
    End Enum

    Public Enum FuncionesHash
        SHA_256 = 3
        SHA_384 = 4
        SHA_512 = 5
    End Enum
#End Region

#Region "Variables privadas"

    ''' <summary>
    ''' Controls the text form of ciphertext and signatures, both when producing them and when
    ''' reading them back. True means two uppercase hex digits per byte, and False means each byte
    ''' is mapped to a character of the current ANSI code page.
    ''' </summary>
    Private _EncDecInHex As Boolean = True
    Private _TipoCertificado As TiposCertificado = TiposCertificado.PEM
    ''' <summary>
    ''' Chooses the digest used for signing and verifying; SHA_256 is the starting value and is also
    ''' what each Case Else uses.
    ''' </summary>
    Private _FuncionHash As FuncionesHash = FuncionesHash.SHA_256

    Private _Helper As New Helper()
#End Region

#Region "Propiedades"

    Public WriteOnly Property EncryptionInHex() As Boolean
        Set(ByVal Value As Boolean)
            _EncDecInHex = Value
        End Set
    End Property

    Public WriteOnly Property TipoCertificado() As TiposCertificado
        Set(ByVal Value As TiposCertificado)
            _TipoCertificado = Value
        End Set
    End Property

#End Region

#Region "Implementaciones Publicas"

    ''' <summary>
    ''' Uses the public key read from Archivo. Any failure returns an empty string, including a key
    ''' file that loads as Nothing, which makes the Encrypt call throw.
    ''' </summary>
    Public Function EncryptData(ByVal Data As String, ByVal Archivo As String) As String
        Dim CertPEM As New CertificadoPEM()
        Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider
        Dim wData As String = ""
        Try

            Dim bData As Byte() = _Helper.GetBytesFromString(Data)
            rsa = CertPEM.LoadRSAPublicKey(Archivo)
            ' False selects PKCS#1 v1.5 padding, which caps the input at the key size in bytes
            ' minus 11, e.g. 245 bytes for a 2048-bit key; longer data throws and ends as an empty
            ' string.
            Dim cypher As Byte() = rsa.Encrypt(bData, False)
            If _EncDecInHex Then
                wData = _Helper.ByteArrayToHexString(cypher)
            Else
                wData = _Helper.GetStringFromBytes(cypher)
            End If
        Catch ex As Exception
            wData = ""
        End Try
        Return (wData)
    End Function

    ''' <summary>
    ''' Reverses EncryptData: the text is read back as hex or as code-page bytes according to the
    ''' same flag, then decrypted with the private key from Archivo.
    ''' </summary>
    Public Function DecryptData(ByVal Data As String, ByVal Archivo As String) As String
        Dim CertPEM As New CertificadoPEM()
        Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider
        Dim wData As String = ""
        Dim decryptedBytes As Byte()
        Dim bcypher As Byte()
        Try

            If _EncDecInHex Then
                bcypher = _Helper.HexStringToByteArray(Data)
            Else
                bcypher = _Helper.GetBytesFromString(Data)
            End If
            rsa = CertPEM.LoadRSAPrivateKey(Archivo)
            ' The padding flag matches EncryptData's False; a wrong key or damaged ciphertext
            ' makes Decrypt throw, and the method returns an empty string.
            decryptedBytes = rsa.Decrypt(bcypher, False)
            wData = _Helper.GetStringFromBytes(decryptedBytes)
        Catch ex As Exception
            wData = ""
        End Try
        Return (wData)
    End Function

    Public Function SignData(ByVal Data As String, ByVal ArchivoClavePrivada As String) As String
        Dim CertPEM As New CertificadoPEM()
        Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider
        Dim bData As Byte()
        Dim wData As Byte()
        Dim strFirma As String = ""
        Try
            bData = _Helper.GetBytesFromString(Data)
            rsa = CertPEM.LoadRSAPrivateKey(ArchivoClavePrivada)
            ' The hash name strings are handed to SignData, which maps them to the algorithm; the
            ' verifying side must pick the same one.
            Select Case _FuncionHash
                Case FuncionesHash.SHA_384
                    wData = rsa.SignData(bData, "SHA384")
                Case FuncionesHash.SHA_512
                    wData = rsa.SignData(bData, "SHA512")
                Case Else
                    wData = rsa.SignData(bData, "SHA256")

            End Select
            If _EncDecInHex Then
                strFirma = _Helper.ByteArrayToHexString(wData)
            Else
                strFirma = _Helper.GetStringFromBytes(wData)
            End If
        Catch ex As Exception
            strFirma = ""
        End Try
        Return (strFirma)

    End Function

    ''' <summary>
    ''' False is returned both for a signature that does not match and for any exception, such as
    ''' malformed hex or an unreadable key file.
    ''' </summary>
    Public Function VerifyData(ByVal Data As String, ByVal Firma As String, ByVal ArchivoClavePublica As String) As Boolean
        Dim CertPEM As New CertificadoPEM()
        Dim wRes As Boolean
        wRes = False
        Try
            Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider
            Dim bData As Byte() = _Helper.GetBytesFromString(Data)
            Dim bSignature As Byte()
            If _EncDecInHex Then
                bSignature = _Helper.HexStringToByteArray(Firma)
            Else
                bSignature = _Helper.GetBytesFromString(Firma)
            End If
            rsa = CertPEM.LoadRSAPublicKey(ArchivoClavePublica)
            Select Case _FuncionHash
                Case FuncionesHash.SHA_384
                    wRes = rsa.VerifyData(bData, "SHA384", bSignature)
                Case FuncionesHash.SHA_512
                    wRes = rsa.VerifyData(bData, "SHA512", bSignature)
                Case Else
                    wRes = rsa.VerifyData(bData, "SHA256", bSignature)
            End Select

        Catch ex As Exception
        End Try
        Return (wRes)
    End Function

    ''' <summary>
    ''' Signs the raw bytes of the file. With incluyeNombre, the UTF-8 bytes of the bare file name,
    ''' without its directory, are appended after the content, so the same content under another
    ''' name signs differently. Example: a.txt holding 3 bytes is signed as those 3 bytes followed
    ''' by the 5 bytes of "a.txt".
    ''' </summary>
    Public Function SignFile(ByVal Archivo As String, ByVal ArchivoClavePrivada As String, Optional ByVal incluyeNombre As Boolean = False) As String
        Dim CertPEM As New CertificadoPEM()
        Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider
        Dim bData As Byte()
        Dim wData As Byte()
        Dim strFirma As String = ""
        Try
            Dim info As New System.IO.FileInfo(Archivo)
            bData = System.IO.File.ReadAllBytes(Archivo)
            If incluyeNombre Then
                Dim bNombre As Byte() = System.Text.Encoding.UTF8.GetBytes(info.Name)
                bData = bData.Concat(bNombre).ToArray()
            End If
            rsa = CertPEM.LoadRSAPrivateKey(ArchivoClavePrivada)
            Select Case _FuncionHash
                Case FuncionesHash.SHA_384
                    wData = rsa.SignData(bData, "SHA384")
                Case FuncionesHash.SHA_512
                    wData = rsa.SignData(bData, "SHA512")
                Case Else
                    wData = rsa.SignData(bData, "SHA256")

            End Select
            If _EncDecInHex Then
                strFirma = _Helper.ByteArrayToHexString(wData)
            Else
                strFirma = _Helper.GetStringFromBytes(wData)
            End If
        Catch ex As Exception
            strFirma = ""
        End Try
        Return (strFirma)

    End Function

    ''' <summary>
    ''' Needs the same incluyeNombre, hash and hex setting that SignFile used, because the name
    ''' bytes are part of what was signed.
    ''' </summary>
    Public Function VerifyFile(ByVal Archivo As String, ByVal Firma As String, ByVal ArchivoClavePublica As String, Optional ByVal incluyeNombre As Boolean = False) As Boolean
        Dim CertPEM As New CertificadoPEM()
        Dim wRes As Boolean
        wRes = False
        Try
            Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider
            Dim bData As Byte()
            Dim bSignature As Byte()
            Dim info As New System.IO.FileInfo(Archivo)
            bData = System.IO.File.ReadAllBytes(Archivo)
            If incluyeNombre Then
                Dim bNombre As Byte() = System.Text.Encoding.UTF8.GetBytes(info.Name)
                bData = bData.Concat(bNombre).ToArray()
            End If
            If _EncDecInHex Then
                bSignature = _Helper.HexStringToByteArray(Firma)
            Else
                bSignature = _Helper.GetBytesFromString(Firma)
            End If
            rsa = CertPEM.LoadRSAPublicKey(ArchivoClavePublica)
            Select Case _FuncionHash
                Case FuncionesHash.SHA_384
                    wRes = rsa.VerifyData(bData, "SHA384", bSignature)
                Case FuncionesHash.SHA_512
                    wRes = rsa.VerifyData(bData, "SHA512", bSignature)
                Case Else
                    wRes = rsa.VerifyData(bData, "SHA256", bSignature)
            End Select


        Catch ex As Exception
        End Try
        Return (wRes)

    End Function

#End Region

End Class
