' Holds the conversion and key-file plumbing used by the RSA and hashing classes. Helper converts
' between strings, bytes and hex, pads and unpads strings, compares byte arrays and splits a
' password into three 8-character parts. CertificadoPEM reads a PEM file and extracts the Base64
' body between the BEGIN and END lines for the requested label. It then walks the DER bytes of an
' RSA key with a BinaryReader, using GetIntegerSize to read each INTEGER's length before copying
' its bytes into RSAParameters. Load failures are written to the console and come back as Nothing.
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

Friend Class Helper

#Region "Variables privadas"


#End Region

#Region "Conversiones"

    ''' <summary>
    ''' Parses each pair of characters as one base-16 byte into an array of s.Length \ 2 entries;
    ''' "0AFF" gives {10, 255}. An empty string gives an empty array. An odd length such as "ABC"
    ''' throws on the last Substring, because only one character remains.
    ''' </summary>
    Friend Function HexStringToByteArray(ByVal s As String) As Byte()

        Dim indx As Integer = 0
        Dim indx2 As Integer = 0
        Dim uplim As Integer = (s.Length \ 2) - 1
        Dim result As Byte() = New Byte(uplim) {}

        Do While indx <= s.Length - 1
            result(indx2) = Convert.ToByte(s.Substring(indx, 2), 16)
            indx += 2
            indx2 += 1
        Loop
        Return result
    End Function


    ''' <summary>
    ''' Writes two uppercase hex digits per byte, so {10, 255} gives "0AFF"; an empty array gives an
    ''' empty string.
    ''' </summary>
    Friend Function ByteArrayToHexString(ByVal bData As Byte()) As String
        Dim build As New StringBuilder()
        For Each b As Byte In bData
            build.AppendFormat("{0:X2}", b)
        Next
        Dim Result As String = build.ToString()
        build = Nothing
        Return (Result)
    End Function


    ''' <summary>
    ''' The encoding comes from the current culture's ANSI code page, so the bytes depend on the
    ''' machine's culture settings. GetStringFromBytes uses the same code page, so a round trip
    ''' needs both ends to run under the same culture.
    ''' </summary>
    Friend Function GetBytesFromString(ByVal str As String) As Byte()
        Return System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage()).GetBytes(str)
    End Function

    Friend Function GetStringFromBytes(ByVal b As Byte()) As String
        Return (New String(System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage()).GetChars(b)))
    End Function


    ''' <summary>
    ''' Mid$ is 1-based, so i runs from 1 to the length. Asc gives each character's code and Hex$
    ''' writes it in uppercase, with a leading zero added below 16: "A\n" gives "410A". Codes above
    ''' 255 produce more than two digits.
    ''' </summary>
    Friend Function ASCIIToHEX(ByVal sAsciiData As String) As String
        Dim intLen As Integer
        Dim i As Integer
        Dim sHex As String
        Dim sTemp As String = ""

        intLen = Len(sAsciiData)

        For i = 1 To intLen
            sHex = Hex$(Asc(Mid$(sAsciiData, i, 1)))

            If Len(sHex) < 2 Then
                sHex = "0" & sHex
            End If
            sTemp = sTemp & sHex
            sHex = ""
        Next i
        Return sTemp
    End Function


    ''' <summary>
    ''' Reads two hex digits at a time and appends Chr of their value, so "410A" gives "A" followed
    ''' by a line feed. With an odd length, the last Mid$ returns one digit, which is parsed on its
    ''' own.
    ''' </summary>
    Friend Function HEXToASCII(ByVal sHexData As String) As String
        Dim intLen As Integer
        Dim i As Integer
        Dim sAscii As String
        Dim sTemp As String = ""

        intLen = Len(sHexData)

        For i = 1 To intLen Step 2
            sAscii = Chr(CInt("&H" & Mid$(sHexData, i, 2)))

            sTemp = sTemp & sAscii
            sAscii = ""
        Next i
        Return sTemp
    End Function


    ''' <summary>
    ''' Appends PadCar until the length is a whole multiple of PadFact. Example with PadFact 4:
    ''' "abcde" has length 5, 5/4 = 1.25, so three characters are added to reach length 8. A string
    ''' that is already a multiple, including an empty one, comes back unchanged.
    ''' </summary>
    Friend Function PaddString(ByVal Cadena As String, ByVal PadFact As Integer, ByVal PadCar As String) As String
        Dim Padds As Double
        Dim sPadds As Double
        Dim sTemp As String = ""


        sTemp = Cadena

        Do
            Padds = CDbl(Len(sTemp)) / CDbl(PadFact)
            sPadds = Math.Truncate(CDbl(Len(sTemp)) / CDbl(PadFact))
            If Padds - sPadds = 0 Then
                Exit Do
            End If
            sTemp += PadCar
        Loop While (Padds - sPadds) <> 0

        PaddString = sTemp

    End Function


    ''' <summary>
    ''' Removes PadCar characters from the end, stopping at the first character that differs.
    ''' Content that itself ends in PadCar loses those characters too. PadCar is compared with a
    ''' single character, so a PadCar longer than one character never matches.
    ''' </summary>
    Friend Function UnPaddString(ByVal Cadena As String, ByVal PadCar As String) As String
        Dim intLen As Integer
        Dim i As Integer
        Dim car As String
        Dim sTemp As String = ""


        sTemp = Cadena

        intLen = Len(sTemp)
        For i = intLen To 1 Step -1
            car = Mid$(sTemp, i, 1)
            If car = PadCar Then
                sTemp = Mid(sTemp, 1, i - 1)
            Else
                Exit For
            End If
        Next i
        UnPaddString = sTemp

    End Function


    ''' <summary>
    ''' Arrays of different lengths are unequal; otherwise bytes are compared in order, stopping at
    ''' the first difference. Two empty arrays compare as equal.
    ''' </summary>
    Friend Function IVsIguales(ByVal IV1 As Byte(), ByVal IV2 As Byte()) As Boolean

        Dim ret As Boolean
        Dim index As Integer

        ret = True


        If IV1.Length = IV2.Length Then

            index = 0

            For Each b As Byte In IV1
                If b <> IV2(index) Then
                    ret = False
                    Exit For

                Else
                    index += 1
                End If
            Next
        Else
            ret = False
        End If

        Return (ret)

    End Function


    ''' <summary>
    ''' Splits the password into 8-character parts at positions 1, 9 and 17. The third part repeats
    ''' the first unless the password is exactly 24 characters long, so a 16-character password
    ''' gives A, B, A. Mid past the end returns a shorter or empty string, so a 10-character
    ''' password gives a 2-character sKeyB.
    ''' </summary>
    Friend Sub GetTDESKeys(ByVal Password As String, ByRef sKeyA As String, ByRef sKeyB As String, ByRef sKeyC As String)

        sKeyA = Mid(Password, 1, 8)
        sKeyB = Mid(Password, 9, 8)
        If Password.Length = 24 Then
            sKeyC = Mid(Password, 17, 8)
        Else
            sKeyC = Mid(Password, 1, 8)
        End If

    End Sub

#End Region

End Class

''' <summary>
''' Holds no state; each load reads and decodes its file afresh.
''' </summary>
Friend Class CertificadoPEM

#Region "Variables"


#End Region

#Region "Cargar archivos PEM"
    ''' <summary>
    ''' Returns Nothing when the file cannot be read or the PEM block is not found; the error
    ''' message goes to the console. The decoder also returns Nothing, without any message, when the
    ''' DER bytes have an unexpected layout.
    ''' </summary>
    Public Function LoadRSAPrivateKey(ByVal fileName As String) As RSACryptoServiceProvider
        Dim rsa As RSACryptoServiceProvider = Nothing
        Try
            Dim privateKeyBytes As Byte() = LoadArrayKeyFile(fileName, True)
            rsa = DecodeRSAPrivateKey(privateKeyBytes)
        Catch ex As Exception
            Console.WriteLine("Error - " & ex.Message)
        End Try
        Return rsa
    End Function

    Public Function LoadRSAPublicKey(ByVal fileName As String) As RSACryptoServiceProvider
        Dim rsa As RSACryptoServiceProvider = Nothing
        Try
            Dim publicKeyBytes As Byte() = LoadArrayKeyFile(fileName, False)
            rsa = DecodeRSAPublicKey(publicKeyBytes)
        Catch ex As Exception
            Console.WriteLine("Error - " & ex.Message)
        End Try
        Return rsa
    End Function

#End Region

#Region "Cargar Bytes del RSA"
    Private Function DecodeRSAPrivateKey(ByVal privkey As Byte()) As RSACryptoServiceProvider

        ' ---------  Set up stream to decode the asn.1 encoded RSA private key  ------
        Dim mem As New MemoryStream(privkey)
        Dim binr As New BinaryReader(mem) 'wrap Memory Stream with BinaryReader for easy reading
        Dim bt As Byte = 0
        Dim twobytes As UInt16 = 0
        Dim elems As Integer = 0

        Try
            twobytes = binr.ReadUInt16()
            If (twobytes = &H8130) Then 'data read as little endian order (actual data order for Sequence is 30 81)
                binr.ReadByte()
                'advance 1 byte
            ElseIf (twobytes = &H8230) Then
                ' With the long-form 82 length, the two length bytes are skipped unread, just as
                ' the 81 case skips one.
                binr.ReadInt16()
            Else
                ' Any other start is rejected, including a SEQUENCE whose length fits in one
                ' short-form byte (under 128 content bytes).
                Return Nothing
            End If
            twobytes = binr.ReadUInt16()
            ' Bytes 02 01 (an INTEGER of length 1), read little-endian, give &H0102; the byte
            ' after them is the version value itself, which must be 0.
            If (twobytes <> &H102I) Then 'version number
                Return Nothing
            End If
            bt = binr.ReadByte()
            If (bt <> &H0) Then
                Return Nothing
            End If
            ' ---------  all private key components are Integer sequences ----
            elems = GetIntegerSize(binr)
            ' The fields follow the RSAPrivateKey order: modulus, public exponent, private
            ' exponent, p, q, d mod (p-1), d mod (q-1) and q^-1 mod p. GetIntegerSize has already
            ' skipped any leading zero bytes, so each array holds the unsigned big-endian value
            ' that RSAParameters expects.
            Dim MODULUS As Byte() = binr.ReadBytes(elems)

            elems = GetIntegerSize(binr)
            Dim E As Byte() = binr.ReadBytes(elems)

            elems = GetIntegerSize(binr)
            Dim D As Byte() = binr.ReadBytes(elems)

            elems = GetIntegerSize(binr)
            Dim P As Byte() = binr.ReadBytes(elems)

            elems = GetIntegerSize(binr)
            Dim Q As Byte() = binr.ReadBytes(elems)

            elems = GetIntegerSize(binr)
            Dim DP As Byte() = binr.ReadBytes(elems)

            elems = GetIntegerSize(binr)
            Dim DQ As Byte() = binr.ReadBytes(elems)

            elems = GetIntegerSize(binr)
            Dim IQ As Byte() = binr.ReadBytes(elems)
            ' ------- create RSACryptoServiceProvider instance and initialize with private key -----
            Dim RSA As New RSACryptoServiceProvider()
            Dim RSAparams As New RSAParameters()
            RSAparams.Modulus = MODULUS
            RSAparams.Exponent = E
            RSAparams.D = D
            RSAparams.P = P
            RSAparams.Q = Q
            RSAparams.DP = DP
            RSAparams.DQ = DQ
            RSAparams.InverseQ = IQ
            ' If ImportParameters rejects the components, it throws, and the Catch returns
            ' Nothing.
            RSA.ImportParameters(RSAparams)


            Return RSA
        Catch ex As Exception
            Return Nothing
        Finally
            ' Closing the reader also closes the MemoryStream, and this runs on every path,
            ' including the early Return Nothing ones.
            binr.Close()
        End Try
    End Function


    ''' <summary>
    ''' Uses the same SEQUENCE header check as the private key, but no version field follows: the
    ''' body is just the modulus and then the exponent. A key wrapped in an algorithm-identifier
    ''' SEQUENCE fails the INTEGER tag check in GetIntegerSize.
    ''' </summary>
    Private Function DecodeRSAPublicKey(ByVal pubkey As Byte()) As RSACryptoServiceProvider

        ' ---------  Set up stream to read the asn.1 encoded RSA public key  ------
        Dim mem As New MemoryStream(pubkey)
        Dim binr As New BinaryReader(mem) 'wrap Memory Stream with BinaryReader for easy reading
        Dim twobytes As UInt16 = 0
        Dim elems As Integer = 0

        Try
            twobytes = binr.ReadUInt16()
            If (twobytes = &H8130) Then 'data read as little endian order (actual data order for Sequence is 30 81)
                binr.ReadByte()
                'advance 1 byte
            ElseIf (twobytes = &H8230) Then
                binr.ReadInt16()
                'advance 2 bytes
            Else
                Return Nothing
            End If

            elems = GetIntegerSize(binr)
            Dim MODULUS As Byte() = binr.ReadBytes(elems)

            elems = GetIntegerSize(binr)
            Dim E As Byte() = binr.ReadBytes(elems)

            ' ------- create RSACryptoServiceProvider instance and initialize with public key -----
            Dim RSA As New RSACryptoServiceProvider()
            Dim RSAKeyInfo As New RSAParameters()
            RSAKeyInfo.Modulus = MODULUS
            RSAKeyInfo.Exponent = E
            RSA.ImportParameters(RSAKeyInfo)
            Return RSA
        Catch ex As Exception
            Return Nothing
        Finally
            binr.Close()
        End Try
    End Function


    ''' <summary>
    ''' Reads an INTEGER's tag and DER length, then moves past leading zero bytes, so the caller's
    ''' ReadBytes copies only the significant bytes.
    ''' </summary>
    Private Shared Function GetIntegerSize(ByVal binr As BinaryReader) As Integer
        Dim bt As Byte = 0
        Dim lowbyte As Byte = &H0
        Dim highbyte As Byte = &H0
        Dim count As Integer = 0
        bt = binr.ReadByte()

        ' On a wrong tag it returns 0 after consuming that byte, so the caller's ReadBytes(0)
        ' gives an empty array.
        If bt <> &H2 Then
            'expect integer
            Return 0
        End If
        bt = binr.ReadByte()

        If bt = &H81 Then
            count = binr.ReadByte()
            ' data size in next byte
        ElseIf bt = &H82 Then
            highbyte = binr.ReadByte()
            ' data size in next 2 bytes
            lowbyte = binr.ReadByte()
            ' The two length bytes arrive high byte first. Placing them low byte first in a 4-byte
            ' array lets BitConverter, on little-endian hardware, read 82 01 01 as 257.
            Dim modint As Byte() = {lowbyte, highbyte, &H0, &H0}
            count = BitConverter.ToInt32(modint, 0)
        Else
            count = bt
            'we already have the data size
        End If

        ' Example: 02 81 81 00 C1 ... gives count 129. The 00 is read and subtracted, leaving 128
        ' bytes, and the C1 that ended the loop is then stepped back over.
        While binr.ReadByte() = &H0
            'remove high order zeros in data
            count -= 1
        End While
        'last ReadByte wasn't a removed zero, so back up a byte
        binr.BaseStream.Seek(-1, SeekOrigin.Current)
        Return count
    End Function
#End Region

#Region " Carga de arrays de los datos binarios PEM "
    ''' <summary>
    ''' Reads the whole file into memory and closes it, then picks the PEM label. A file whose BEGIN
    ''' line carries another label, such as a plain PRIVATE KEY block, is not matched, and GetPem
    ''' throws.
    ''' </summary>
    Private Function LoadArrayKeyFile(ByVal fileName As String, ByVal keyPrivate As Boolean) As Byte()
        Dim fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
        Dim largo As Integer = CInt(fs.Length)
        Dim resultado As Byte() = New Byte(largo - 1) {}
        largo = fs.Read(resultado, 0, largo)
        fs.Close()
        If (keyPrivate) Then
            Return GetPem("RSA PRIVATE KEY", resultado)
        Else
            Return GetPem("RSA PUBLIC KEY", resultado)
        End If
    End Function

    ''' <summary>
    ''' Decodes the file as UTF-8 text and takes the first block with the requested label. The body
    ''' starts right after the header and runs up to the matching footer.
    ''' </summary>
    Private Function GetPem(ByVal type As [String], ByVal data As Byte()) As Byte()
        Dim pem As String = UTF8Encoding.UTF8.GetString(data)
        Dim header As String = [String].Format("-----BEGIN {0}-----", type)
        Dim footer As String = [String].Format("-----END {0}-----", type)
        Dim start As Integer = pem.IndexOf(header) + header.Length
        ' If the footer is missing, IndexOf returns -1, the Substring length goes negative and
        ' throws, and the LoadRSA functions catch that.
        Dim [end] As Integer = pem.IndexOf(footer, start)
        Dim base64 As String = pem.Substring(start, ([end] - start))
        ' Only line feeds are removed here. Carriage returns and other whitespace left inside are
        ' ignored by Convert.FromBase64String, so files with CRLF line endings decode as well.
        base64 = base64.Replace(vbLf, "")
        base64 = base64.Trim()
        Return Convert.FromBase64String(base64)
    End Function
#End Region
End Class
