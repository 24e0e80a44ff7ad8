Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Convert

''' <summary>
''' Shared helpers only, with no instance state: TripleDES string encryption to Base64 and back, an
''' MD5 hash with a hex formatter, and single-DES encryption of whole files.
''' </summary>
Public Class twStringCrypto

    ''' <summary>
    ''' Returns Base64 of the TripleDES encryption (CBC mode with PKCS7 padding, the provider's
    ''' defaults) of AString's UTF-8 bytes; DecryptString with the same sIV and sKey reverses it.
    ''' sIV and sKey must not be Nothing, since their Length is read first.
    ''' </summary>
    Public Shared Function EncryptString(ByVal sIV As String, ByVal sKey As String, ByVal AString As String) As String

        Try
            Dim mStream As Stream
            Dim cStream As CryptoStream
            Dim sWriter As StreamWriter

            Dim oEncryptor As ICryptoTransform

            ' In VB a Nothing string also equals String.Empty, so both Nothing and "" come back
            ' unchanged, with no encryption.
            If AString = String.Empty Then
                EncryptString = AString
            Else
                ' The key text is cut or left-padded with spaces to exactly 16 characters, so
                ' "abc" becomes 13 spaces then "abc". Through ASCII this gives a 16-byte TripleDES
                ' key. DecryptString shapes the key the same way, and the two must stay in step.
                If sKey.Length > 16 Then
                    sKey = sKey.Substring(0, 16)
                Else
                    Do Until sKey.Length >= 16
                        sKey = " " & sKey
                    Loop
                End If


                ' The IV gets the same treatment at 8 characters, the DES block size, so "12"
                ' becomes 6 spaces then "12".
                If sIV.Length > 8 Then
                    sIV = sIV.Substring(0, 8)
                Else
                    Do Until sIV.Length >= 8
                        sIV = " " & sIV
                    Loop
                End If

                ' ASCII turns each non-ASCII character into '?', so keys that differ only in such
                ' characters give the same bytes.
                Dim ascEncoding As New ASCIIEncoding()
                Dim oDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider
                oDES.IV = ascEncoding.GetBytes(sIV)
                oDES.Key = ascEncoding.GetBytes(sKey)

                oEncryptor = oDES.CreateEncryptor()

                Try
                    mStream = New MemoryStream()
                    Try
                        cStream = New CryptoStream(mStream, oEncryptor, CryptoStreamMode.Write)
                        Try
                            ' A StreamWriter built without an encoding writes UTF-8 without a byte
                            ' order mark, which matches the Encoding.UTF8 decode in DecryptString.
                            sWriter = New StreamWriter(cStream)
                            sWriter.Write(AString)
                            ' Flush pushes the writer's buffered text into the CryptoStream, and
                            ' FlushFinalBlock then pads and encrypts the last partial block;
                            ' without both, mStream would lack its tail. With PKCS7, 5 bytes of
                            ' text give 8 bytes of ciphertext, and 8 bytes give 16.
                            sWriter.Flush()
                            cStream.FlushFinalBlock()

                            ' The ciphertext is read back inside the innermost Try because closing
                            ' the writer in the Finally below also closes cStream and mStream.
                            mStream.Position = 0

                            ' A VB array bound is the last index, so this array holds one byte
                            ' more than the ciphertext and ends in a zero byte that is
                            ' Base64-encoded too: 16 ciphertext bytes become 17 encoded bytes.
                            ' DecryptString drops that last byte, so the two methods must change
                            ' together.
                            Dim bTemp(CInt(mStream.Length)) As Byte
                            mStream.Read(bTemp, 0, CInt(mStream.Length))

                            EncryptString = ToBase64String(bTemp, 0, bTemp.Length)
                        Catch ex As Exception
                            ' A Source that starts with "*" has already been tagged by an inner
                            ' handler, so the outer catches keep the first tag rather than
                            ' overwriting it.
                            If ex.Source.Substring(0, 1) <> "*" Then ex.Source = "*twStringCrypt.EncryptString"
                            Throw ex
                        Finally
                            If Not IsNothing(sWriter) Then sWriter.Close()
                        End Try
                    Catch ex As Exception
                        If ex.Source.Substring(0, 1) <> "*" Then ex.Source = "*twStringCrypt.EncryptString"
                        Throw ex
                    Finally
                        If Not IsNothing(cStream) Then cStream.Close()
                    End Try
                Catch ex As Exception
                    If ex.Source.Substring(0, 1) <> "*" Then ex.Source = "*twStringCrypt.EncryptString"
                    Throw ex
                Finally
                    If Not IsNothing(mStream) Then mStream.Close()
                End Try
            End If
        Catch ex As Exception
            If ex.Source.Substring(0, 1) <> "*" Then ex.Source = "*twStringCrypt.EncryptString"
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Reverses EncryptString: the key and IV are shaped exactly as there, the Base64 is decoded,
    ''' its extra trailing byte is dropped, and the rest is decrypted and read as UTF-8. Nothing and
    ''' "" again come back unchanged.
    ''' </summary>
    Public Shared Function DecryptString(ByVal sIV As String, ByVal sKey As String, ByVal AString As String) As String

        If AString = String.Empty Then
            DecryptString = AString
        Else
            If sKey.Length > 16 Then
                sKey = sKey.Substring(0, 16)
            Else
                Do Until sKey.Length >= 16
                    sKey = " " & sKey
                Loop
            End If


            If sIV.Length > 8 Then
                sIV = sIV.Substring(0, 8)
            Else
                Do Until sIV.Length >= 8
                    sIV = " " & sIV
                Loop
            End If

            Dim ascEncoding As New ASCIIEncoding()
            Dim oDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider
            oDES.IV = ascEncoding.GetBytes(sIV)
            oDES.Key = ascEncoding.GetBytes(sKey)

            Dim lByteCount As Integer
            Dim oTemp() As Byte
            Dim mStream As MemoryStream
            Dim DecryptStream As CryptoStream

            ' FromBase64String throws a FormatException for text that is not valid Base64, before
            ' any stream is opened.
            oTemp = Convert.FromBase64String(AString)

            Try
                mStream = New MemoryStream()
                Try
                    Dim oDecryptor As ICryptoTransform = oDES.CreateDecryptor()

                    DecryptStream = New CryptoStream(mStream, oDecryptor, CryptoStreamMode.Write)

                    ' Length - 1 skips the zero byte that EncryptString appends and leaves a whole
                    ' number of 8-byte blocks: 17 decoded bytes give 16 to decrypt.
                    DecryptStream.Write(oTemp, 0, oTemp.Length - 1)
                    ' FlushFinalBlock decrypts the last block and strips its padding. A wrong key
                    ' or IV, or input not made by EncryptString, usually ends in a
                    ' CryptographicException here.
                    DecryptStream.FlushFinalBlock()

                    mStream.Position = 0

                    lByteCount = CInt(mStream.Length)

                    ReDim oTemp(lByteCount - 1)

                    mStream.Read(oTemp, 0, lByteCount)

                    DecryptString = Encoding.UTF8.GetString(oTemp, 0, lByteCount)
                Finally
                    Try
                        DecryptStream.Close()
                    Finally
                    End Try
                End Try
            Finally

                Try
                    mStream.Close()
                Finally
                End Try
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the MD5 of sValue's UTF-8 bytes, which is always 16 bytes; a Nothing sValue makes
    ''' GetBytes throw ArgumentNullException.
    ''' </summary>
    Public Shared Function GetHash(ByVal sValue As String) As Byte()
        Try
            Dim MD5 As New MD5CryptoServiceProvider

            Dim encoding As New UTF8Encoding

            GetHash = MD5.ComputeHash(encoding.GetBytes(sValue))
        Catch ex As Exception
            If ex.Source.Substring(0, 1) <> "*" Then ex.Source = "*twStringCrypt.GetHash"
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Gives "0x" followed by two uppercase hex digits per byte, so {&amp;H0A, &amp;HFF} gives
    ''' "0x0AFF". An empty array gives just "0x", and Nothing makes the For Each throw.
    ''' </summary>
    Public Shared Function ConvertToHexString(ByVal oData() As Byte) As String
        Try
            Dim byt As Byte
            Dim sHexString As String = "0x"

            For Each byt In oData
                sHexString = sHexString & String.Format("{0:X2}", byt)
            Next

            ConvertToHexString = sHexString
        Catch ex As Exception
            If ex.Source.Substring(0, 1) <> "*" Then ex.Source = "*twStringCrypt.ConvertToHexString"
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Encrypts the whole input file with single DES, using the 8 ASCII bytes of sKey as both key
    ''' and IV, so the decrypt methods need only the same key string. With PKCS7, the output is
    ''' always the next multiple of 8 above the input length: 20 bytes give 24, 16 give 24, and an
    ''' empty file gives 8.
    ''' </summary>
    Public Shared Sub EncryptFile(ByVal sInputFilename As String, ByVal sOutputFilename As String, ByVal sKey As String)

        Dim bufferByte() As Byte

        ' Both files are opened before the key length is checked, so with a key of the wrong
        ' length the output file has already been created or emptied when the exception is thrown.
        Dim reader As New System.IO.FileStream(sInputFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        Dim writer As New System.IO.FileStream(sOutputFilename, System.IO.FileMode.Create, System.IO.FileAccess.Write)

        Dim encryptor As New System.Security.Cryptography.DESCryptoServiceProvider

        'As DESCryptoServiceProvider() is 64 bit hashing/encoding algorithm, the key should be 8 alphabates long.
        If sKey.Length <> 8 Then
            Throw New Exception("Key should be 8 characters long!")
        Else
            encryptor.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
            encryptor.IV = System.Text.Encoding.ASCII.GetBytes(sKey)

            'Calls the funciton to encrypt the input file using the key entered
            Dim encrypt As System.Security.Cryptography.ICryptoTransform = encryptor.CreateEncryptor()
            Dim encryptStream As New System.Security.Cryptography.CryptoStream(writer, encrypt, System.Security.Cryptography.CryptoStreamMode.Write)

            ' The bound reader.Length - 1 sizes the buffer to exactly the file's length, so the
            ' whole file is held in memory at once.
            ReDim bufferByte(CInt(reader.Length - 1))
            reader.Read(bufferByte, 0, bufferByte.Length)
            encryptStream.Write(bufferByte, 0, bufferByte.Length)
            ' Closing the CryptoStream writes the padded final block and also closes writer.
            encryptStream.Close()
            reader.Close()

        End If

    End Sub

    ''' <summary>
    ''' Reverses EncryptFile into sOutputFilename. There is no length check here: a key whose ASCII
    ''' bytes are not 8 long makes the DES Key setter throw.
    ''' </summary>
    Public Shared Sub DecryptFile(ByVal sInputFilename As String, ByVal sOutputFilename As String, ByVal sKey As String)

        Dim decryptor As New System.Security.Cryptography.DESCryptoServiceProvider()

        'As DESCryptoServiceProvider() is 64 bit hashing/encoding algorithm, the key should be 8 alphabates long.
        decryptor.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
        decryptor.IV = System.Text.Encoding.ASCII.GetBytes(sKey)

        Dim decrypt As System.Security.Cryptography.ICryptoTransform = decryptor.CreateDecryptor()
        Dim decryptStream As System.Security.Cryptography.CryptoStream
        Dim bufferByte() As Byte

        Dim reader As New System.IO.FileStream(sInputFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        decryptStream = New System.Security.Cryptography.CryptoStream(reader, decrypt, System.Security.Cryptography.CryptoStreamMode.Read)
        ' Plaintext is never longer than its ciphertext, so reader.Length bytes are room enough.
        ' ReDim Preserve then cuts the array to the count this single Read returned, for example
        ' 20 for the 24-byte file made from a 20-byte original.
        ReDim bufferByte(CInt(reader.Length))
        ReDim Preserve bufferByte(decryptStream.Read(bufferByte, 0, CInt(reader.Length)) - 1)

        ' The output file is created only after decryption, so a Read that throws leaves any
        ' existing output file as it was.
        Dim writer As New System.IO.FileStream(sOutputFilename, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        writer.Write(bufferByte, 0, bufferByte.Length)

        decryptStream.Close()
        reader.Close()
        writer.Close()

    End Sub

    ''' <summary>
    ''' Decrypts the same way as DecryptFile, but returns the plaintext instead of writing it to a
    ''' file.
    ''' </summary>
    Public Shared Function DecryptFileToByteArray(ByVal sInputFilename As String, ByVal sKey As String) As Byte()

        Dim decryptor As New System.Security.Cryptography.DESCryptoServiceProvider()

        'As DESCryptoServiceProvider() is 64 bit hashing/encoding algorithm, the key should be 8 alphabates long.
        decryptor.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
        decryptor.IV = System.Text.Encoding.ASCII.GetBytes(sKey)

        Dim decrypt As System.Security.Cryptography.ICryptoTransform = decryptor.CreateDecryptor()
        Dim decryptStream As System.Security.Cryptography.CryptoStream
        Dim bufferByte() As Byte

        Dim reader As New System.IO.FileStream(sInputFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        decryptStream = New System.Security.Cryptography.CryptoStream(reader, decrypt, System.Security.Cryptography.CryptoStreamMode.Read)
        ReDim bufferByte(CInt(reader.Length))
        ReDim Preserve bufferByte(decryptStream.Read(bufferByte, 0, CInt(reader.Length)) - 1)

        decryptStream.Close()
        reader.Close()

        Return bufferByte

    End Function

End Class
