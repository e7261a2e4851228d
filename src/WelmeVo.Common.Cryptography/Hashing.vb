' Computes keyed (HMAC) and plain digests of strings and returns them as uppercase hex text. The
' constructor fixes the algorithm for the instance, and HMACData and CalcHash both read it from
' _FuncionHash. HMACData encodes its key and data as UTF-8, while HashData goes through Helper's
' ANSI code-page conversion. As a result, the two paths can turn the same non-ASCII text into
' different bytes.
Imports System.Text

Public Class Hashing

#Region "Constantes publicas"

    Public Enum FuncionesHash
        SHA1 = 1
        MD5 = 2
        SHA_256 = 3
        SHA_384 = 4
        SHA_512 = 5
    End Enum
#End Region

#Region "Variables privadas"

    Private _FuncionHash As FuncionesHash = FuncionesHash.SHA_256

#End Region

    ''' <summary>
    ''' The value given here replaces the field's SHA_256 initializer; nothing else in this class
    ''' assigns it.
    ''' </summary>
    Public Sub New(ByVal FuncionHash As FuncionesHash)
        _FuncionHash = FuncionHash
    End Sub

#Region "Implementaciones Publicas"

    ''' <summary>
    ''' Creates the HMAC object for the selected algorithm, keyed with the UTF-8 bytes of
    ''' PlainPassword, hashes the UTF-8 bytes of PlainData, and disposes the object before
    ''' returning. The digest is mapped to characters through the ANSI code page, and ASCIIToHEX
    ''' then writes each character's code as at least two uppercase hex digits. A value outside the
    ''' enum reaches Case Else and yields an empty string, not an exception.
    ''' </summary>
    Public Function HMACData(ByVal PlainData As String, ByVal PlainPassword As String) As String
        Dim _Helper As New Helper()
        ' UTF-8 keeps every character distinct, and ASCII text gives the same bytes as in ASCII.
        Dim Encoder As New System.Text.UTF8Encoding()
        Select Case _FuncionHash
            Case FuncionesHash.MD5

                Dim myhmacmd5 As New System.Security.Cryptography.HMACMD5(Encoder.GetBytes(PlainPassword))
                Dim chMACData As Byte() = myhmacmd5.ComputeHash(Encoder.GetBytes(PlainData))
                myhmacmd5.Dispose()
                Return (_Helper.ASCIIToHEX(_Helper.GetStringFromBytes(chMACData)))
            Case FuncionesHash.SHA1
                Dim myhmacsha1 As New System.Security.Cryptography.HMACSHA1(Encoder.GetBytes(PlainPassword))
                Dim cHMACData As Byte() = myhmacsha1.ComputeHash(Encoder.GetBytes(PlainData))
                myhmacsha1.Dispose()
                Return (_Helper.ASCIIToHEX(_Helper.GetStringFromBytes(cHMACData)))
            Case FuncionesHash.SHA_256
                Dim myhmacsha256 As New System.Security.Cryptography.HMACSHA256(Encoder.GetBytes(PlainPassword))
                Dim cHMACData As Byte() = myhmacsha256.ComputeHash(Encoder.GetBytes(PlainData))
                myhmacsha256.Dispose()
                Return (_Helper.ASCIIToHEX(_Helper.GetStringFromBytes(cHMACData)))
            Case FuncionesHash.SHA_384
                Dim myhmacsha384 As New System.Security.Cryptography.HMACSHA384(Encoder.GetBytes(PlainPassword))
                Dim cHMACData As Byte() = myhmacsha384.ComputeHash(Encoder.GetBytes(PlainData))
                myhmacsha384.Dispose()
                Return (_Helper.ASCIIToHEX(_Helper.GetStringFromBytes(cHMACData)))
            Case FuncionesHash.SHA_512
                Dim myhmacsha512 As New System.Security.Cryptography.HMACSHA512(Encoder.GetBytes(PlainPassword))
                Dim cHMACData As Byte() = myhmacsha512.ComputeHash(Encoder.GetBytes(PlainData))
                myhmacsha512.Dispose()
                Return (_Helper.ASCIIToHEX(_Helper.GetStringFromBytes(cHMACData)))
            Case Else
                Return ("")
        End Select
    End Function

    ''' <summary>
    ''' Text becomes bytes through the current ANSI code page, is digested by CalcHash, and is
    ''' written as two uppercase hex digits per byte, so a 32-byte SHA-256 digest becomes 64
    ''' characters. If CalcHash returns Nothing, ByteArrayToHexString throws on its For Each and the
    ''' Catch returns an empty string.
    ''' </summary>
    Public Function HashData(ByVal PlainData As String) As String
        Dim _Helper As New Helper()
        Try
            Dim bData As Byte() = _Helper.GetBytesFromString(PlainData)
            Dim bHash As Byte() = CalcHash(bData)
            Return (_Helper.ByteArrayToHexString(bHash))
        Catch ex As Exception
            Return ("")
        End Try
    End Function

    ''' <summary>
    ''' Creates a new HashAlgorithm on every call, then computes and disposes it. A value matching
    ''' no Case leaves hash as Nothing, and the resulting exception is caught, so this returns
    ''' Nothing instead of a digest.
    ''' </summary>
    Private Function CalcHash(ByVal Data As Byte()) As Byte()
        Try
            Dim hash As System.Security.Cryptography.HashAlgorithm = Nothing
            Select Case _FuncionHash
                Case FuncionesHash.SHA1
                    hash = New System.Security.Cryptography.SHA1Managed()

                Case FuncionesHash.MD5
                    hash = New System.Security.Cryptography.MD5CryptoServiceProvider()
                Case FuncionesHash.SHA_256
                    hash = New System.Security.Cryptography.SHA256Managed()
                Case FuncionesHash.SHA_384
                    hash = New System.Security.Cryptography.SHA384Managed()
                Case FuncionesHash.SHA_512
                    hash = New System.Security.Cryptography.SHA512Managed()
            End Select
            Dim aHash As Byte() = hash.ComputeHash(Data)
            hash.Dispose()
            Return aHash
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class
