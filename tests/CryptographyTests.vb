Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports WelmeVo.Common.Cryptography
Imports Xunit

' Cifrado, Hashing and CifradoRSA (006).
Public Class CryptographyTests
    Implements IDisposable

    Private Const DATOS As String = "Mensaje de prueba 123"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets three fresh temp files, and
    ''' Dispose deletes them.
    ''' </summary>
    Private ReadOnly _Archivos As String() = {Path.GetTempFileName(), Path.GetTempFileName(), Path.GetTempFileName()}

    ''' <summary>
    ''' Gives uppercase hex with no separators: {&amp;H0A, &amp;HFF} becomes "0AFF".
    ''' </summary>
    Private Shared Function AHex(b As Byte()) As String
        Return BitConverter.ToString(b).Replace("-", "")
    End Function

    ' The same data through the framework's own DES, 3DES or AES: "Propietario" pads with &HFF
    ' bytes to the block size, PKCS7 is the standard padding.
    Private Shared Function Referencia(Algoritmo As Cifrado.Algoritmos, Modo As Cifrado.Modos, Padding As Cifrado.Paddings,
                                       Clave As String, IV As String, Texto As String) As String
        Dim Alg As SymmetricAlgorithm
        ' The choice relies on enum order, with the AES members after the TDES ones. A
        ' 16-character key with equal halves is run as single DES with its first 8 characters,
        ' because the framework's TripleDES refuses such a key.
        If Algoritmo >= Cifrado.Algoritmos.AES128 Then
            Alg = Aes.Create()
        ElseIf Clave.Substring(0, 8) = Clave.Substring(8, 8) Then
            Alg = DES.Create()
            Clave = Clave.Substring(0, 8)
        Else
            Alg = TripleDES.Create()
        End If
        ' Key bytes are the ASCII characters of the string, so 16, 24 or 32 characters give 128,
        ' 192 or 256 bits.
        Alg.Key = Encoding.ASCII.GetBytes(Clave)
        ' The IV is hex, two characters per byte: "0102030405060708" gives 8 bytes.
        Alg.IV = Enumerable.Range(0, IV.Length \ 2).Select(Function(i) Convert.ToByte(IV.Substring(i * 2, 2), 16)).ToArray()
        Alg.Mode = If(Modo = Cifrado.Modos.CBC, CipherMode.CBC, CipherMode.ECB)
        Dim Bytes As Byte() = Encoding.ASCII.GetBytes(Texto)
        If Padding = Cifrado.Paddings.PKCS7 Then
            Alg.Padding = PaddingMode.PKCS7
        Else
            Alg.Padding = PaddingMode.None
            Dim Bloque As Integer = Alg.BlockSize \ 8
            ' DATOS has 21 characters. In 8-byte blocks that adds (8 − 5) Mod 8 = 3 &HFF bytes; in
            ' 16-byte blocks it adds 11. The outer Mod makes an exact multiple, such as the
            ' 8-character "dato 223" under DES, get no padding rather than a whole extra block.
            Bytes = Bytes.Concat(Enumerable.Repeat(CByte(&HFF), (Bloque - Bytes.Length Mod Bloque) Mod Bloque)).ToArray()
        End If
        Return AHex(Alg.CreateEncryptor().TransformFinalBlock(Bytes, 0, Bytes.Length))
    End Function

    ' A 16-character key with equal halves is single DES. With the third row's key and IV,
    ' "dato 223" gives a first cipher block ending in &HFF.
    <Theory>
    <InlineData(Cifrado.Algoritmos.TDES_DoubleLength, Cifrado.Modos.CBC, Cifrado.Paddings.PKCS7, "k3y-DES1k3y-DES1")>
    <InlineData(Cifrado.Algoritmos.TDES_DoubleLength, Cifrado.Modos.ECB, Cifrado.Paddings.Propietario, "ABCDEFGHabcdefgh")>
    <InlineData(Cifrado.Algoritmos.TDES_DoubleLength, Cifrado.Modos.CBC, Cifrado.Paddings.PKCS7, "ABCDEFGHabcdefgh")>
    <InlineData(Cifrado.Algoritmos.TDES_TripleLength, Cifrado.Modos.ECB, Cifrado.Paddings.PKCS7, "ABCDEFGHabcdefgh12345678")>
    <InlineData(Cifrado.Algoritmos.TDES_TripleLength, Cifrado.Modos.CBC, Cifrado.Paddings.Propietario, "ABCDEFGHabcdefgh12345678")>
    <InlineData(Cifrado.Algoritmos.AES128, Cifrado.Modos.ECB, Cifrado.Paddings.PKCS7, "0123456789abcdef")>
    <InlineData(Cifrado.Algoritmos.AES128, Cifrado.Modos.CBC, Cifrado.Paddings.Propietario, "0123456789abcdef")>
    <InlineData(Cifrado.Algoritmos.AES256, Cifrado.Modos.ECB, Cifrado.Paddings.Propietario, "0123456789abcdef0123456789ABCDEF")>
    <InlineData(Cifrado.Algoritmos.AES256, Cifrado.Modos.CBC, Cifrado.Paddings.PKCS7, "0123456789abcdef0123456789ABCDEF")>
    Public Sub CifradoCifraComoElEstandarYDescifra(Algoritmo As Cifrado.Algoritmos, Modo As Cifrado.Modos, Padding As Cifrado.Paddings, Clave As String)
        ' AES needs a 16-byte IV, while DES and 3DES need 8 bytes.
        Dim IV As String = If(Algoritmo >= Cifrado.Algoritmos.AES128, "00112233445566778899AABBCCDDEEFF", "0102030405060708")
        Dim C As New Cifrado(Algoritmo, Modo, Padding)
        ' "dato 223" is exactly one DES block, so the custom padding adds nothing to it, while
        ' PKCS7 adds a full block.
        For Each Texto As String In {DATOS, "dato 223"}
            Dim Cifrada As String = C.EncryptData(Texto, Clave, IV)
            Assert.Equal(Referencia(Algoritmo, Modo, Padding, Clave, IV, Texto), Cifrada)
            Assert.Equal(Texto, C.DecryptData(Cifrada, Clave, IV))
            ' ECB takes no IV: an empty one gives the same result.
            If Modo = Cifrado.Modos.ECB Then
                Assert.Equal(Cifrada, C.EncryptData(Texto, Clave, ""))
                Assert.Equal(Texto, C.DecryptData(Cifrada, Clave, ""))
            End If
        Next
    End Sub

    <Fact>
    Public Sub CifradoRechazaClaveDeOtroLargoYCBCSinIV()
        ' "corta" is 5 characters where AES128 needs 16. The second call is CBC with an empty IV.
        ' Both must throw exactly Exception.
        Assert.Throws(Of Exception)(Function() New Cifrado(Cifrado.Algoritmos.AES128, Cifrado.Modos.ECB, Cifrado.Paddings.PKCS7).EncryptData(DATOS, "corta", New String("0"c, 32)))
        Assert.Throws(Of Exception)(Function() New Cifrado(Cifrado.Algoritmos.TDES_DoubleLength, Cifrado.Modos.CBC, Cifrado.Paddings.PKCS7).EncryptData(DATOS, "ABCDEFGHabcdefgh", ""))
    End Sub

    ' FIPS 180 "abc" digests and the RFC 2202 / RFC 4231 "Jefe" HMACs.
    <Theory>
    <InlineData(Hashing.FuncionesHash.MD5, "900150983CD24FB0D6963F7D28E17F72", "75F669A0CA2267C7440049D39BB504A8")>
    <InlineData(Hashing.FuncionesHash.SHA1, "A9993E364706816ABA3E25717850C26C9CD0D89D", "EF7E001BF0928132575415E244B2BC6C276D3627")>
    <InlineData(Hashing.FuncionesHash.SHA_256, "BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD",
                "5BD50CB01311223D7263B9E7E41FE9708DFF2902E0E904655823C5682D5A9732")>
    <InlineData(Hashing.FuncionesHash.SHA_384, "CB00753F45A35E8BB5A03D699AC65007272C32AB0EDED1631A8B605A43FF5BED8086072BA1E7CC2358BAECA134C825A7",
                "AF45D2E376484031617F78D2B58A6B1B9C7EF464F5A01B47E42EC3736322445E8E2240CA5E69E2C78B3239ECFAB21649")>
    <InlineData(Hashing.FuncionesHash.SHA_512, "DDAF35A193617ABACC417349AE20413112E6FA4E89A97EA20A9EEEE64B55D39A2192992A274FC1A836BA3C23A3FEEBBD454D4423643CE80E2A9AC94FA54CA49F",
                "164B7A7BFCF819E2E395FBE73B56E0A387BD64222E831FD610270CD7EA2505549758BF75C05A994A6D034F65F8F0E6FDCAEAB1A34D4A6B4B636E070A38BCE737")>
    Public Sub HashingDaDigestsYHMACConocidos(Funcion As Hashing.FuncionesHash, Digest As String, HMAC As String)
        Dim H As New Hashing(Funcion)
        Assert.Equal(Digest, H.HashData("abc"))
        Assert.Equal(HMAC, H.HMACData("what do ya want for nothing?", "Jefe"))
        ' Keys or data that differ only in a non-ASCII letter (n with tilde, e with acute).
        Assert.NotEqual(H.HMACData("dato", "clave" & ChrW(241)), H.HMACData("dato", "clave" & ChrW(233)))
        Assert.NotEqual(H.HMACData("a" & ChrW(241) & "o", "Jefe"), H.HMACData("a" & ChrW(233) & "o", "Jefe"))
    End Sub

    ''' <summary>
    ''' Lengths below 128 take one byte. Up to 255 the length is &amp;H81 plus one byte, and beyond
    ''' that &amp;H82 plus two big-endian bytes. For example, a 129-byte integer gets 81 81.
    ''' </summary>
    Private Shared Function DER(Tag As Byte, Valor As Byte()) As Byte()
        Dim n As Integer = Valor.Length
        Dim Largo As Byte() = If(n < &H80, {CByte(n)}, If(n < &H100, {CByte(&H81), CByte(n)}, {CByte(&H82), CByte(n >> 8), CByte(n And &HFF)}))
        Return {Tag}.Concat(Largo).Concat(Valor).ToArray()
    End Function

    Private Shared Function Secuencia(ParamArray Enteros As Byte()()) As Byte()
        ' Each value becomes an INTEGER (tag 2), with a zero byte put in front when its top bit is
        ' set so it stays positive. The integers are then wrapped in a SEQUENCE (&H30).
        Return DER(&H30, Enteros.SelectMany(Function(e) DER(2, If(e(0) >= &H80, {CByte(0)}.Concat(e).ToArray(), e))).ToArray())
    End Function

    Private Shared Sub EscribirPEM(Archivo As String, Tipo As String, Der As Byte())
        ' InsertLineBreaks wraps the base64 text at 76 characters per line.
        File.WriteAllText(Archivo, "-----BEGIN " & Tipo & "-----" & vbLf & Convert.ToBase64String(Der, Base64FormattingOptions.InsertLineBreaks) &
                          vbLf & "-----END " & Tipo & "-----" & vbLf)
    End Sub

    ' PKCS#1 key files. The reader drops leading zero bytes of each integer, so keys whose
    ' private parts start with one are skipped.
    <Fact>
    Public Sub CifradoRSAFirmaVerificaYCifraConArchivosPEM()
        Dim Clave As RSACryptoServiceProvider, p As RSAParameters
        Do
            Clave = New RSACryptoServiceProvider(1024)
            p = Clave.ExportParameters(True)
        Loop While {p.D, p.P, p.Q, p.DP, p.DQ, p.InverseQ}.Any(Function(b) b(0) = 0)
        Dim Privada As String = _Archivos(0), Publica As String = _Archivos(1), Archivo As String = _Archivos(2)
        ' The fields follow the PKCS#1 private-key layout, starting with version 0.
        EscribirPEM(Privada, "RSA PRIVATE KEY", Secuencia({0}, p.Modulus, p.Exponent, p.D, p.P, p.Q, p.DP, p.DQ, p.InverseQ))
        EscribirPEM(Publica, "RSA PUBLIC KEY", Secuencia(p.Modulus, p.Exponent))
        Dim R As New CifradoRSA()

        Dim Firma As String = R.SignData(DATOS, Privada)
        ' The framework's own check with SHA256 on the hex-decoded signature must accept what
        ' SignData produced.
        Assert.True(Clave.VerifyData(Encoding.ASCII.GetBytes(DATOS), "SHA256",
                                     Enumerable.Range(0, Firma.Length \ 2).Select(Function(i) Convert.ToByte(Firma.Substring(i * 2, 2), 16)).ToArray()))
        Assert.True(R.VerifyData(DATOS, Firma, Publica))
        Assert.False(R.VerifyData(DATOS & ".", Firma, Publica))

        Dim Cifrada As String = R.EncryptData(DATOS, Publica)
        ' 256 hex digits are 128 bytes, the size of the 1024-bit modulus.
        Assert.Matches("^[0-9A-F]{256}$", Cifrada)
        Assert.Equal(DATOS, R.DecryptData(Cifrada, Privada))

        File.WriteAllText(Archivo, "contenido del archivo")
        For Each ConNombre As Boolean In {False, True}
            Dim FirmaArchivo As String = R.SignFile(Archivo, Privada, ConNombre)
            Assert.True(R.VerifyFile(Archivo, FirmaArchivo, Publica, ConNombre))
            ' The file-name flag must match between signing and verifying.
            Assert.False(R.VerifyFile(Archivo, FirmaArchivo, Publica, Not ConNombre))
        Next
        Dim Firmado As String = R.SignFile(Archivo, Privada)
        ' Adding one character to the file makes the earlier signature fail.
        File.AppendAllText(Archivo, "!")
        Assert.False(R.VerifyFile(Archivo, Firmado, Publica))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Archivo As String In _Archivos
            File.Delete(Archivo)
        Next
    End Sub

End Class
