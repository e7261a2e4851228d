Option Explicit On
Imports System.Security.Cryptography
Imports System.IO
Imports System.Collections.Generic
Imports System.Text
Imports System.Math

Public Class Cifrado
    ''' <summary>
    ''' The constructor is the only one declared and it assigns all three fields, so these initial
    ''' values are always replaced before any other member runs.
    ''' </summary>
    Private _Algoritmo = Algoritmos.TDES_DoubleLength
    Private _Modo = Modos.ECB
    Private _Padding = Paddings.Propietario

    Public Sub New(ByVal Algoritmo As Algoritmos, ByVal Modo As Modos, ByVal Padding As Paddings)
        _Algoritmo = Algoritmo
        _Modo = Modo
        _Padding = Padding
    End Sub

    Public Enum Algoritmos
        TDES_DoubleLength = 1
        TDES_TripleLength = 2
        AES128 = 3
        AES256 = 4
    End Enum
    Public Enum Modos
        ECB = 1
        CBC = 2
    End Enum
    Public Enum Paddings
        Propietario = 0
        PKCS7 = 1
    End Enum

    ''' <summary>
    ''' Builds a password of LenPass characters by drawing four random bytes per character from the
    ''' cryptographic generator. A LenPass of zero or less skips the loop and returns an empty
    ''' string.
    ''' </summary>
    Public Function GenerarPlainPassword(ByVal LenPass As Integer) As String
        Dim I, L As Integer
        Dim strPassword As String = String.Empty
        Dim rng As New RNGCryptoServiceProvider()
        Dim buffer As Byte() = New Byte(3) {}
        For I = 1 To LenPass
            rng.GetBytes(buffer)
            ' Reduces the random 32-bit value modulo 74 and adds 48, so each character code falls
            ' in 48..121, i.e. '0' through 'y'. For example, a value of 1000 gives 1000 mod 74 =
            ' 38, plus 48 = 86, which is 'V'.
            L = CInt(BitConverter.ToUInt32(buffer, 0) Mod 74UI) + 48
            strPassword = strPassword & Chr(L)
        Next
        Return strPassword
    End Function

    ''' <summary>
    ''' Validates the IV and key length for the configured algorithm, dispatches to the 3DES or AES
    ''' path, and returns the ciphertext hex-encoded through Helper.ASCIIToHEX. DecryptData expects
    ''' exactly that hex form.
    ''' </summary>
    Public Function EncryptData(ByVal PlainData As String, ByVal PlainPassword As String, ByVal HexIV As String) As String
        Dim h As New Helper
        Dim EncryptedData As String = ""
        ' The default IV is a zero-filled array sized to the block length: 16 bytes for AES, 8 for
        ' either 3DES variant. It is kept only when HexIV is blank.
        Dim IV As Byte() = New Byte(If(_Algoritmo = Algoritmos.AES128 OrElse _Algoritmo = Algoritmos.AES256, 15, 7)) {}
        If (Trim(HexIV) <> "") Then
            IV = h.HexStringToByteArray(HexIV)
        End If
        ' Both checks run before any encryption, so a wrong IV or key length fails fast with an
        ' exception. A blank HexIV passes only in ECB mode, because CBC rejects the zero-filled
        ' default.
        VerificarLargoVector(IV)
        VerificarLargoLlave(PlainPassword)
        Try
            If (_Algoritmo = Algoritmos.TDES_DoubleLength Or _Algoritmo = Algoritmos.TDES_TripleLength) Then
                EncryptedData = EncryptData3DES(PlainData, PlainPassword, IV)
            ElseIf (_Algoritmo = Algoritmos.AES128 OrElse _Algoritmo = Algoritmos.AES256) Then
                EncryptedData = EncryptDataAES(PlainData, PlainPassword, IV)
            End If
            EncryptedData = h.ASCIIToHEX(EncryptedData)
        Catch ex As Exception
            Throw
        End Try
        Return EncryptedData
    End Function
    ''' <summary>
    ''' Mirrors EncryptData: it converts HexData back with Helper.HEXToASCII, then decrypts with the
    ''' same algorithm, mode, padding, key and IV used to encrypt.
    ''' </summary>
    Public Function DecryptData(ByVal HexData As String, ByVal PlainPassword As String, ByVal HexIV As String) As String
        Dim h As New Helper
        Dim DecryptedData As String = ""
        Dim IV As Byte() = New Byte(If(_Algoritmo = Algoritmos.AES128 OrElse _Algoritmo = Algoritmos.AES256, 15, 7)) {}
        If (Trim(HexIV) <> "") Then
            IV = h.HexStringToByteArray(HexIV)
        End If
        VerificarLargoVector(IV)
        VerificarLargoLlave(PlainPassword)
        Try
            HexData = h.HEXToASCII(HexData)
            If (_Algoritmo = Algoritmos.TDES_DoubleLength Or _Algoritmo = Algoritmos.TDES_TripleLength) Then
                DecryptedData = DecryptData3DES(HexData, PlainPassword, IV)
            ElseIf (_Algoritmo = Algoritmos.AES128 OrElse _Algoritmo = Algoritmos.AES256) Then
                DecryptedData = DecryptDataAES(HexData, PlainPassword, IV)
            End If
        Catch ex As Exception
            Throw
        End Try
        Return DecryptedData
    End Function

    ''' <summary>
    ''' Compares the password length in characters with the key size each algorithm needs: 16 for
    ''' AES128, 32 for AES256, 24 for triple-length 3DES and 16 otherwise. The string is later
    ''' turned into the key bytes by Helper.GetBytesFromString.
    ''' </summary>
    Private Sub VerificarLargoLlave(ByVal Password As String)
        If (_Algoritmo = Algoritmos.AES128) Then
            If (Len(Password) <> 16) Then
                Throw New Exception("Largo de Password es invalido para AES128, debe ser 16")
            End If
        ElseIf (_Algoritmo = Algoritmos.AES256) Then
            If (Len(Password) <> 32) Then
                Throw New Exception("Largo de Password es invalido para AES256, debe ser 32")
            End If
        ElseIf (_Algoritmo = Algoritmos.TDES_TripleLength) Then
            If (Len(Password) <> 24) Then
                Throw New Exception("Largo de Password es invalido para 3DES Triple Length, debe ser 24")
            End If
        Else
            ' This Else branch covers TDES_DoubleLength and any other stored value.
            If (Len(Password) <> 16) Then
                Throw New Exception("Largo de Password es invalido para 3DES DoubleLength, debe ser 16")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Requires a 16-byte IV for AES and an 8-byte IV for 3DES. In CBC mode it also rejects an IV
    ''' that Helper.IVsIguales reports equal to a new, zero-filled array of that length.
    ''' </summary>
    Private Sub VerificarLargoVector(ByVal _IV As Byte())
        Dim h As New Helper
        If (_Algoritmo = Algoritmos.AES128 OrElse _Algoritmo = Algoritmos.AES256) Then
            If (_IV.Length <> 16) Then
                Throw New Exception("Largo de IV es invalido para AES, debe ser 16")
            End If
            Dim aIV16 As Byte() = New Byte(15) {}
            If (_Modo = Modos.CBC AndAlso h.IVsIguales(_IV, aIV16)) Then
                Throw New Exception("IV es obligatorio para CBC, no puede ser 0")
            End If
        Else
            If (_IV.Length <> 8) Then
                Throw New Exception("Largo de IV es invalido para 3DES, debe ser 8")
            End If
            Dim aIV8 As Byte() = New Byte(7) {}
            If (_Modo = Modos.CBC AndAlso h.IVsIguales(_IV, aIV8)) Then
                Throw New Exception("IV es obligatorio para CBC, no puede ser 0")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Under Propietario padding the data is padded through Helper.PaddString to a multiple of 8,
    ''' with the character from HEXToASCII("FF"), before either mode runs. DecryptData3DES removes
    ''' it with UnPaddString using the same character.
    ''' </summary>
    Private Function EncryptData3DES(ByVal Data As String, ByVal Password As String, ByVal _IV As Byte()) As String
        Dim h As New Helper
        Dim EncryptedData As String = ""
        Try
            If _Padding = Paddings.Propietario Then Data = h.PaddString(Data, 8, h.HEXToASCII("FF"))
            If _Modo = Modos.CBC Then
                EncryptedData = EncryptData3DES_CBC(Data, Password, _IV, h)
            Else
                EncryptedData = EncryptData3DES_ECB(Data, Password, h)
            End If
        Catch ex As Exception
            Throw
        End Try
        Return EncryptedData
    End Function
    ''' <summary>
    ''' Runs 3DES as encrypt-decrypt-encrypt with single-DES calls under keys A, B and C. Data is
    ''' ByRef, so the caller's string is overwritten with each intermediate result.
    ''' </summary>
    Private Function EncryptData3DES_ECB(ByRef Data As String, ByVal Password As String, ByVal Helper As Helper) As String
        Dim sKeyA, sKeyB, sKeyC As String
        sKeyA = ""
        sKeyB = ""
        sKeyC = ""
        Helper.GetTDESKeys(Password, sKeyA, sKeyB, sKeyC)

        ' Only this first pass passes False for NoPadding, so under PKCS7 the DES padding is added
        ' once here and the later passes work on whole blocks. The last step of
        ' DecryptData3DES_ECB mirrors this by removing it.
        Data = EncryptDataDES(Data, sKeyA, False)
        Data = DecryptDataDES(Data, sKeyB, True)
        Data = EncryptDataDES(Data, sKeyC, True)
        Return Data

    End Function
    ''' <summary>
    ''' Chains blocks by hand: each plaintext block is XORed with the previous ciphertext block, or
    ''' with the IV for the first, then run through the three DES passes without padding.
    ''' </summary>
    Private Function EncryptData3DES_CBC(ByRef Data As String, ByVal Password As String, ByVal _IV As Byte(), ByVal Helper As Helper) As String
        Dim Result As String = ""
        Dim CypherBlock As Byte() = _IV ' at start CypherBlock = IV 8 bytes
        Dim sKeyA, sKeyB, sKeyC As String
        sKeyA = ""
        sKeyB = ""
        sKeyC = ""
        Helper.GetTDESKeys(Password, sKeyA, sKeyB, sKeyC)

        Dim LongitudFaltante As Integer
        If _Padding = Paddings.PKCS7 Then
            ' Always adds 1 to 8 characters, each holding the pad count. For example, 13
            ' characters give 8 - 5 = 3, so three Chr(3) are appended; 16 characters give a full
            ' block of eight Chr(8).
            LongitudFaltante = 8 - Len(Data) Mod 8
            Data = Data.PadRight(Len(Data) + LongitudFaltante, CChar(Trim(CStr(Chr(LongitudFaltante)))))
        End If

        ' Each block is XORed byte by byte against CypherBlock, which starts as the IV. The XOR
        ' result is rebuilt as a string so the DES helpers can take it.
        For Each BloqueData8Bytes As String In GetBloques8Bytes(Data)
            Dim aBloqueData8 As Byte() = Helper.GetBytesFromString(BloqueData8Bytes)
            '4.1 XOR block with cipher block 
            Dim i As Integer = 0
            BloqueData8Bytes = ""
            For Each b As Byte In aBloqueData8
                '4.2 Save result from XOR block 
                BloqueData8Bytes &= CStr(Chr(CInt(b) Xor CInt(CypherBlock(i))))
                i += 1
            Next
            '5. encryption of BlockToCrypt
            ' Encrypt with Key A , Encrypt (ToCrypt[1ust must be SinPadding])
            BloqueData8Bytes = EncryptDataDES(BloqueData8Bytes, sKeyA, True)
            ' Decrypt with Key B , Decrypt (ToCrypt[1ust must be SinPadding])
            BloqueData8Bytes = DecryptDataDES(BloqueData8Bytes, sKeyB, True)
            ' Encrypt with Key C , Encrypt (ToCrypt[1ust must be SinPadding])
            BloqueData8Bytes = EncryptDataDES(BloqueData8Bytes, sKeyC, True)
            '6. set CypherBlock = BloqueData8Bytes cripteado
            CypherBlock = Helper.GetBytesFromString(BloqueData8Bytes)
            '7. results append encrypt block
            Result &= BloqueData8Bytes
        Next

        Return Result

    End Function

    ''' <summary>
    ''' The key is split into its three parts once and the parts are passed down, unlike the encrypt
    ''' side, which splits inside each mode method. Propietario padding is removed only after either
    ''' mode has produced the full plaintext.
    ''' </summary>
    Private Function DecryptData3DES(ByVal Data As String, ByVal Password As String, ByVal _IV As Byte()) As String
        Dim h As New Helper
        Dim DecryptedData As String = ""
        Dim sKeyA As String = "", sKeyB As String = "", sKeyC As String = ""
        Try
            h.GetTDESKeys(Password, sKeyA, sKeyB, sKeyC)
            If _Modo = Modos.CBC Then
                DecryptedData = DecryptData3DES_CBC(Data, _IV, h, sKeyA, sKeyB, sKeyC)
            Else
                DecryptedData = DecryptData3DES_ECB(Data, sKeyA, sKeyB, sKeyC)
            End If
            If _Padding = Paddings.Propietario Then
                DecryptedData = h.UnPaddString(DecryptedData, h.HEXToASCII("FF"))
            End If
        Catch ex As Exception
            Throw
        End Try
        Return DecryptedData
    End Function
    ''' <summary>
    ''' Reverses EncryptData3DES_ECB in the opposite key order: decrypt with C, encrypt with B,
    ''' decrypt with A. Only the last pass uses NoPadding False, so under PKCS7 it strips the
    ''' padding added by the first encryption pass.
    ''' </summary>
    Private Function DecryptData3DES_ECB(ByRef Data As String, ByVal sKeyA As String, ByVal sKeyB As String, ByVal sKeyC As String) As String
        Data = DecryptDataDES(Data, sKeyC, True)
        Data = EncryptDataDES(Data, sKeyB, True)
        Data = DecryptDataDES(Data, sKeyA, False)
        Return Data
    End Function
    ''' <summary>
    ''' Undoes the hand-made CBC chain: each block goes through the inverse DES passes, then is
    ''' XORed with the previous ciphertext block, or with the IV for the first.
    ''' </summary>
    Private Function DecryptData3DES_CBC(ByVal Data As String, ByVal _IV As Byte(), ByVal Helper As Helper, ByVal sKeyA As String, ByVal sKeyB As String, ByVal sKeyC As String) As String
        Dim Result As String = ""
        Dim CypherBlock As Byte() = _IV ' at start CypherBlock = IV 8 bytes
        For Each sBloqueData8Bytes As String In GetBloques8Bytes(Data)
            ' The ciphertext block is saved before it is overwritten because it, not the decrypted
            ' text, becomes the chaining value for the next block.
            Dim sBloqueDataTemp As String = sBloqueData8Bytes
            ' Decrypt with Key C , Decrypt (ToCrypt[SinPadding])
            sBloqueData8Bytes = DecryptDataDES(sBloqueData8Bytes, sKeyC, True)
            ' Encrypt with Key B , Encrypt (ToCrypt[SinPadding])
            sBloqueData8Bytes = EncryptDataDES(sBloqueData8Bytes, sKeyB, True)
            ' Decrypt with Key A , Decrypt (ToCrypt[SinPadding])
            sBloqueData8Bytes = DecryptDataDES(sBloqueData8Bytes, sKeyA, True)
            Dim aBloqueData8 As Byte() = Helper.GetBytesFromString(sBloqueData8Bytes)
            ' 4. XOR  block with CypherBlock 
            Dim i As Integer = 0
            sBloqueData8Bytes = ""
            For Each b As Byte In aBloqueData8
                '4.1 XOR block with cipher block 
                sBloqueData8Bytes &= CStr(Chr(CInt(b) Xor CInt(CypherBlock(i))))
                i += 1
            Next
            CypherBlock = Helper.GetBytesFromString(sBloqueDataTemp)
            Result &= sBloqueData8Bytes
        Next

        ' quitar padding
        If _Padding = Paddings.PKCS7 Then
            If Len(Result) > 0 Then
                ' Reads the pad count from the last character's code and drops that many
                ' characters, but only when the result is longer than the count. For example,
                ' "ABCDE" followed by three Chr(3) loses its last 3 characters and leaves "ABCDE".
                Dim LongitudFaltante As Double = Val(Asc(Right(Result, 1)))
                If Len(Result) > LongitudFaltante Then Result = Mid(Result, 1, CInt(Len(Result) - LongitudFaltante))
            End If
        End If

        Return Result
    End Function
    ''' <summary>
    ''' Splits the data into 8-character strings after padding it through Helper.PaddString to a
    ''' multiple of 8 with the HEXToASCII("FF") character. This applies whatever the configured
    ''' padding mode.
    ''' </summary>
    Private Function GetBloques8Bytes(ByVal Data As String) As List(Of String)
        Dim Helper As New Helper
        Dim Bloques As New List(Of String)
        Data = Helper.PaddString(Data, 8, Helper.HEXToASCII("FF"))

        ' Mid is 1-based, so a 16-character string gives blocks starting at positions 1 and 9.
        For I As Integer = 1 To Data.Length Step 8
            Dim sBloqueData8Bytes As String = Mid(Data, I, 8)

            Bloques.Add(sBloqueData8Bytes)
        Next

        Return Bloques
    End Function

    ''' <summary>
    ''' Encrypts with one DES key in ECB mode, so the zero IV has no effect. The Helper string/byte
    ''' conversions let callers chain passes as strings.
    ''' </summary>
    Private Function EncryptDataDES(ByVal Data As String, ByVal Password As String, ByVal NoPadding As Boolean) As String
        Dim Helper As New Helper
        Dim EncryptedData As String = ""
        Try
            Dim objDES As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim aPassword As Byte()
            Dim aIV As Byte() = New Byte(7) {}
            aPassword = Helper.GetBytesFromString(Password)
            Dim aData As Byte() = Helper.GetBytesFromString(Data)
            objDES.Mode = CipherMode.ECB
            objDES.Key = aPassword
            objDES.IV = aIV
            ' Padding is turned off for Propietario data, which callers have already padded, and
            ' whenever a pass is asked for raw blocks. PKCS7 is applied only when both conditions
            ' are false.
            If _Padding = Paddings.Propietario OrElse NoPadding Then
                objDES.Padding = PaddingMode.None
            Else
                objDES.Padding = PaddingMode.PKCS7
            End If
            Dim objMemoryStream As New MemoryStream()
            Dim objCryptoStream As New CryptoStream(objMemoryStream, objDES.CreateEncryptor(), CryptoStreamMode.Write)
            objCryptoStream.Write(aData, 0, aData.Length)
            ' FlushFinalBlock pushes the last block, and any PKCS7 padding, into the memory stream
            ' before ToArray reads it.
            objCryptoStream.FlushFinalBlock()
            EncryptedData = Helper.GetStringFromBytes(objMemoryStream.ToArray)
        Catch ex As Exception
            Throw
        End Try
        Return EncryptedData
    End Function
    ''' <summary>
    ''' Same setup as EncryptDataDES but with a decryptor. Under PKCS7 with NoPadding False the
    ''' provider strips the padding while flushing.
    ''' </summary>
    Private Function DecryptDataDES(ByVal Data As String, ByVal Password As String, ByVal NoPadding As Boolean) As String
        Dim Helper As New Helper
        Dim DecryptedData As String = ""
        Try
            Dim objDES As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim aPassword As Byte()
            Dim aIV As Byte() = New Byte(7) {}
            aPassword = Helper.GetBytesFromString(Password)
            Dim aData As Byte() = Helper.GetBytesFromString(Data)
            objDES.Mode = CipherMode.ECB
            objDES.Key = aPassword
            objDES.IV = aIV
            If _Padding = Paddings.Propietario OrElse NoPadding Then
                objDES.Padding = PaddingMode.None
            Else
                objDES.Padding = PaddingMode.PKCS7
            End If
            Dim objMemoryStream As New MemoryStream()
            Dim objCryptoStream As New CryptoStream(objMemoryStream, objDES.CreateDecryptor(), CryptoStreamMode.Write)
            objCryptoStream.Write(aData, 0, aData.Length)
            objCryptoStream.FlushFinalBlock()
            DecryptedData = Helper.GetStringFromBytes(objMemoryStream.ToArray)
        Catch ex As Exception
            Throw
        End Try
        Return DecryptedData
    End Function

    ''' <summary>
    ''' Unlike 3DES, AES uses the provider's own chaining, with the mode mapped from _Modo and the
    ''' caller's IV, so no block loop is needed here.
    ''' </summary>
    Private Function EncryptDataAES(ByVal data As String, ByVal password As String, ByVal _IV As Byte()) As String
        Dim Helper As New Helper
        Dim EncryptedData As String = ""
        Try
            ' Propietario data is padded to a multiple of 16, the AES block size, before
            ' encryption.
            If _Padding = Paddings.Propietario Then data = Helper.PaddString(data, 16, Helper.HEXToASCII("FF"))
            Dim objAES As New System.Security.Cryptography.AesCryptoServiceProvider()
            Dim aPassword As Byte() = Helper.GetBytesFromString(password)
            Dim aData As Byte() = Helper.GetBytesFromString(data)
            objAES.Mode = ObtenerCipherModeByModo(CType(_Modo, Modos))
            objAES.Key = aPassword
            objAES.IV = _IV
            If _Padding = Paddings.Propietario Then
                objAES.Padding = PaddingMode.None
            Else
                objAES.Padding = PaddingMode.PKCS7
            End If
            Dim objMemoryStream As New MemoryStream()
            Dim objCryptoStream As New CryptoStream(objMemoryStream, objAES.CreateEncryptor(), CryptoStreamMode.Write)
            objCryptoStream.Write(aData, 0, aData.Length)
            objCryptoStream.FlushFinalBlock()
            EncryptedData = Helper.GetStringFromBytes(objMemoryStream.ToArray)
        Catch ex As Exception
            Throw
        End Try
        Return EncryptedData
    End Function
    ''' <summary>
    ''' Decrypts in a single provider call with the same mode, key, IV and padding used in
    ''' EncryptDataAES, then removes Propietario padding with the same HEXToASCII("FF") character.
    ''' </summary>
    Private Function DecryptDataAES(ByVal data As String, ByVal password As String, ByVal _IV As Byte()) As String
        Dim Helper As New Helper
        Dim DecryptedData As String = ""
        Try
            Dim objAES As New System.Security.Cryptography.AesCryptoServiceProvider()
            Dim aPassword As Byte() = Helper.GetBytesFromString(password)
            Dim aData As Byte() = Helper.GetBytesFromString(data)
            objAES.Mode = ObtenerCipherModeByModo(CType(_Modo, Modos))
            objAES.Key = aPassword
            objAES.IV = _IV
            If _Padding = Paddings.Propietario Then
                objAES.Padding = PaddingMode.None
            Else
                objAES.Padding = PaddingMode.PKCS7
            End If
            Dim objMemoryStream As New MemoryStream()
            Dim objCryptoStream As New CryptoStream(objMemoryStream, objAES.CreateDecryptor(), CryptoStreamMode.Write)
            objCryptoStream.Write(aData, 0, aData.Length)
            objCryptoStream.FlushFinalBlock()
            DecryptedData = Helper.GetStringFromBytes(objMemoryStream.ToArray)
            If _Padding = Paddings.Propietario Then
                DecryptedData = Helper.UnPaddString(DecryptedData, Helper.HEXToASCII("FF"))
            End If
        Catch ex As Exception
            Throw
        End Try
        Return DecryptedData
    End Function

    ''' <summary>
    ''' Maps the class's own mode values to the framework's CipherMode; any value other than CBC
    ''' yields ECB.
    ''' </summary>
    Private Function ObtenerCipherModeByModo(ByVal Modo As Modos) As System.Security.Cryptography.CipherMode
        Select Case Modo
            Case Modos.ECB
                Return CipherMode.ECB
            Case Modos.CBC
                Return CipherMode.CBC
            Case Else
                Return CipherMode.ECB
        End Select
    End Function

End Class
