Option Explicit On 

'Stellt einige Funktionen zum De- und Encrpytieren zur Verfügung
Public Class TCryptString

    Private Shared CryptKeyword As String = "<CRYPT_KEYWORD>"      'autom Allesverschlüsseler

    ''' <summary>
    ''' Encrypts with the .NET Rijndael class at its defaults (128-bit block, CBC, PKCS7 padding)
    ''' and returns Base64 of the IV followed by the ciphertext. Because the IV is random on each
    ''' call, the same input gives a different output every time, while DeCrypt still recovers it.
    ''' Example: "abc" is 3 UTF-8 bytes and pads to one 16-byte block. With the 16-byte IV that
    ''' makes 32 bytes, which is 44 Base64 characters.
    ''' </summary>
    Public Shared Function Crypt(ByVal Str As String) As String
        ' CryptStr starts as the input but is overwritten before the return. No Try is present, so
        ' an exception here reaches the caller.
        Dim CryptStr As String = Str
        Dim RijndaelCSP As System.Security.Cryptography.RijndaelManaged
        Dim MD5CSP As System.Security.Cryptography.MD5CryptoServiceProvider
        Dim CryptKey As Byte()
        Dim IV As Byte()
        Dim msEncrypt As System.IO.MemoryStream
        Dim encryptor As System.Security.Cryptography.ICryptoTransform
        Dim csEncrypt As System.Security.Cryptography.CryptoStream
        Dim PlaintextBytes As Byte()
        Dim CipherTextBytes As Byte()

        ' Nothing here sets the block size, so the default 128 bits applies. DeCrypt depends on
        ' this when it takes exactly 16 bytes as the IV.
        RijndaelCSP = New System.Security.Cryptography.RijndaelManaged()
        MD5CSP = New System.Security.Cryptography.MD5CryptoServiceProvider()
        ' MD5 always yields 16 bytes, so the Rijndael key is 128 bits whatever the keyword's
        ' length. DeCrypt repeats this same derivation, so the two stay in step.
        CryptKey = MD5CSP.ComputeHash(System.Text.UTF8Encoding.UTF8.GetBytes(CryptKeyword))
        MD5CSP.Clear()

        'Now we can encrypt
        RijndaelCSP.Key = CryptKey
        'This generates a random IV (initialization vector) [Should rather call it salt]
        RijndaelCSP.GenerateIV()
        ' The IV is copied out here so it can be written in front of the ciphertext. DeCrypt reads
        ' it from the first 16 bytes.
        IV = RijndaelCSP.IV
        'Create the memory stream for us to write to
        msEncrypt = New System.IO.MemoryStream()

        'And write the IV to the memory stream (unencrypted) for us to retrieve.
        'This is necessary since every call generates another IV.
        msEncrypt.Write(IV, 0, IV.Length)

        'Create a CryptoStream to write to the memory stream
        encryptor = RijndaelCSP.CreateEncryptor()
        ' The CryptoStream writes into msEncrypt after the IV bytes that are already there. This
        ' gives the layout IV || ciphertext.
        csEncrypt = New System.Security.Cryptography.CryptoStream(msEncrypt, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
        ' UTF-8 is used on both sides, so characters outside ASCII survive the round trip.
        PlaintextBytes = System.Text.UTF8Encoding.UTF8.GetBytes(Str)
        'Write the bytes through the Stream
        csEncrypt.Write(PlaintextBytes, 0, PlaintextBytes.Length)
        ' FlushFinalBlock pads the input and writes the final block. If ToArray ran before it, the
        ' last block would be missing from the output.
        csEncrypt.FlushFinalBlock()

        'Get us the data out of the MemoryStream
        CipherTextBytes = msEncrypt.ToArray()

        'Return ToB64 array
        CryptStr = System.Convert.ToBase64String(CipherTextBytes)

        'All done now:
        csEncrypt.Close()
        ' Clear releases the key material held by the Rijndael object once the result string
        ' exists.
        RijndaelCSP.Clear()
        Return CryptStr

    End Function

    ''' <summary>
    ''' Reverses Crypt. It decodes the Base64, takes the first 16 bytes as the IV and decrypts the
    ''' rest with the MD5-derived key. Any exception, such as invalid Base64, a wrong key or bad
    ''' padding, is caught silently and the input string is returned unchanged. Callers therefore
    ''' cannot tell a failure from a string that happens to equal its own decryption.
    ''' </summary>
    Public Shared Function DeCrypt(ByVal Str As String) As String
        Dim CryptStr As String = Str
        Try
            Dim RijndaelCSP As System.Security.Cryptography.RijndaelManaged
            Dim CryptKey As Byte()
            ' This matches the 16-byte IV that Crypt writes, which is the size of the default
            ' Rijndael block.
            Dim IV_Length As Integer = 16
            Dim MD5CSP As System.Security.Cryptography.MD5CryptoServiceProvider

            RijndaelCSP = New System.Security.Cryptography.RijndaelManaged()
            MD5CSP = New System.Security.Cryptography.MD5CryptoServiceProvider()
            ' This must produce the same key as Crypt, so it also hashes CryptKeyword with UTF-8
            ' and MD5.
            CryptKey = MD5CSP.ComputeHash(System.Text.UTF8Encoding.UTF8.GetBytes(CryptKeyword))
            MD5CSP.Clear()

            ' A malformed string throws FormatException here, and the Catch below turns that into
            ' returning the input.
            Dim encrypted As Byte() = System.Convert.FromBase64String(Str)

            ' Build the IV and read it from the stream
            Dim IV() As Byte
            ' The stream's position advances past the IV when it is read below, so the
            ' CryptoStream starts at the ciphertext.
            Dim msDecrypt As System.IO.MemoryStream = New System.IO.MemoryStream(encrypted)
            ' ReDim takes an upper bound, so IV_Length - 1 gives 16 elements.
            ReDim IV(IV_Length - 1)

            ' read the IV from the stream
            msDecrypt.Read(IV, 0, IV_Length)

            ' parameterize the key
            RijndaelCSP.IV = IV
            RijndaelCSP.Key = CryptKey
            ' The decryptor uses the IV read from the data together with the shared key.
            Dim decryptor As System.Security.Cryptography.ICryptoTransform = RijndaelCSP.CreateDecryptor()
            ' The CryptoStream reads from msDecrypt at its current position, which is just after
            ' the IV.
            Dim csDecrypt As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(msDecrypt, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)

            ' fills a byte() array with the decrypted bytes
            Dim cleartext As Byte() = New Byte(msDecrypt.Length() - IV_Length) {}
            ' Only actualcleartext bytes are valid. The rest of the buffer stays zero and is left
            ' out of the string conversion below.
            Dim actualcleartext As Integer = csDecrypt.Read(cleartext, 0, cleartext.Length)

            ' Convert to string
            CryptStr = System.Text.UTF8Encoding.UTF8.GetString(cleartext, 0, actualcleartext)

            'All done now
            csDecrypt.Close()
            RijndaelCSP.Clear()
        Catch ex As Exception

        End Try
        ' This returns either the decrypted text or, when anything threw, the original input.
        Return CryptStr
    End Function

    ''' <summary>
    ''' A block cipher over two 32-bit halves built from 8-entry key words and eight 4-bit
    ''' substitution tables. Its text layer adds a hex length header, pads to 8 characters and
    ''' writes each byte as two letters from 'A' to 'P'. The key schedule is built once, on the
    ''' first CryptString or DeCryptString call on an instance.
    ''' </summary>
    Public Class Gost
        ''' <summary>
        ''' Set to False after the first key build, so any CryptKey passed to later calls on the
        ''' same instance is ignored.
        ''' </summary>
        Dim FirstCall As Boolean = True
        Dim C1 As UInt32 = &H1010104UI
        Dim C2 As UInt32 = &H1010101UI
        Dim CRYPT_KEYSIZE As Integer = 16
        Dim CRYPT_BLOCKSIZE As Integer = 8
        Dim CRYPT_ROUNDS As Integer = 8
        Dim CRYPT_KEYLEN As Integer = 6 * CRYPT_ROUNDS + 4

        ''' <summary>
        ''' These are eight 16-entry nibble tables, filled in New. buildkey merges them in pairs
        ''' into k87, k65, k43 and k21.
        ''' </summary>
        Dim k8(15) As Byte
        Dim k7(15) As Byte
        Dim k6(15) As Byte
        Dim k5(15) As Byte
        Dim k4(15) As Byte
        Dim k3(15) As Byte
        Dim k2(15) As Byte
        Dim k1(15) As Byte
        ''' <summary>
        ''' These are 256-entry byte tables. Each substitutes a whole byte in one lookup: the high
        ''' nibble comes from the first table of the pair and the low nibble from the second.
        ''' </summary>
        Dim k87(255) As Byte
        Dim k65(255) As Byte
        Dim k43(255) As Byte
        Dim k21(255) As Byte

        Dim defaultKey As Byte()

        ''' <summary>
        ''' m_resultlen and m_result are shared by encrypt and decrypt as a work buffer. Each call
        ''' reallocates them.
        ''' </summary>
        Dim m_resultlen As Long
        Dim m_result() As Byte
        ''' <summary>
        ''' These are the eight 32-bit key words read from the 32-byte key in buildkey. New sizes
        ''' the array before any key is built.
        ''' </summary>
        Dim m_key() As UInt32

        Private Function TextStringToByteArray(ByRef str As String) As Byte()
            ' Encoding.Default is the system ANSI code page. encrypt and decrypt use it for their
            ' internal byte and string conversions.
            Dim encoding As System.Text.Encoding = System.Text.Encoding.Default
            Return encoding.GetBytes(str)
        End Function

        ''' <summary>
        ''' The text layer uses UTF-8, so characters outside the ANSI range become multi-byte
        ''' sequences before encryption.
        ''' </summary>
        Private Function TextStringToUtf8ByteArray(ByRef str As String) As Byte()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Return encoding.GetBytes(str)
        End Function

        Private Function ByteArrayToTextString(ByRef Barr As Byte()) As String
            Dim encoding As System.Text.Encoding = System.Text.Encoding.Default
            Return encoding.GetString(Barr)
        End Function

        Private Function Utf8ByteArrayToTextString(ByRef Barr As Byte()) As String
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Return encoding.GetString(Barr)
        End Function

        Private Sub removeResult()
            m_resultlen = 0
        End Sub

        ''' <summary>
        ''' Builds a header of the length in lowercase hex, padded to 4 digits. Inputs of 64000
        ''' characters or more get "§" and 8 digits instead. The header is joined to the data and
        ''' converted to UTF-8 for encrypt. Example: "abc" gets the header "0003".
        ''' </summary>
        Private Function encrypt4(ByVal data As String) As String
            'Hull the length of the data in front of the crypted data...
            Dim ret As String = ""
            Dim tt As String = ""
            'First prepend the length of the string in Hex

            ret = data.Length.ToString("x")

            'Either 4 hex digits ..
            If (data.Length < 64000) Then
                Do While (ret.Length < 4)
                    ret = "0" + ret
                Loop
                ret = ret + data
            Else 'Or 8 hex digits
                Do While (ret.Length < 8)
                    ret = "0" + ret
                Loop
                ret = "§" + ret + data
            End If

            ret = ret + data
            'Now, ret contains the data including the 4/8 bytes length followed by the data.

            ' String in byteArray umwandeln
            Dim ba As Byte() = TextStringToUtf8ByteArray(ret)
            ' Verschlüsseln
            tt = encrypt(ba)

            Return tt
        End Function

        ''' <summary>
        ''' Reverses encrypt4's framing. It reads a 4-digit hex length, or 8 digits after "§", then
        ''' returns that many characters from just after the header. Padding and anything else after
        ''' the payload are dropped. A length of zero returns Nothing.
        ''' </summary>
        Private Function decrypt4(ByVal data As String) As String
            Dim ret As String = Nothing
            Dim ba As Byte() = decrypt(data)
            Dim str As String = Utf8ByteArrayToTextString(ba)
            Dim pos As Integer = 4
            Dim oblivion As String
            If (str.StartsWith("§")) Then
                ' With "§" the header spans characters 1 to 9, so the payload begins at character
                ' 10. Otherwise it spans 1 to 4 and the payload begins at 5.
                pos = 9
                oblivion = Mid(str, 2, 8)
            Else
                oblivion = Left(str, 4)
            End If
            ' CInt accepts a "&H"-prefixed string as hex. Example: "0003" becomes "&H0003", which
            ' is 3. A header that is not valid hex throws here.
            Dim laenge As Integer = CInt("&H" + oblivion)
            If (laenge <= 0) Then Return Nothing
            ' Mid is 1-based. Example: from "0003abc@BC…" this takes Mid(str, 5, 3) = "abc".
            ret = Mid(str, pos + 1, laenge)
            Return ret
        End Function

        ''' <summary>
        ''' Stores Value little-endian at keyarray(Index..Index+3). This is the inverse of GetKey.
        ''' Example: &amp;H04030201 becomes the bytes 01 02 03 04.
        ''' </summary>
        Private Sub WriteKey(ByRef keyarray() As Byte, ByVal Index As Int32, ByVal Value As UInt32)
            Dim b3 As Byte = (Value And &HFF000000) >> 24
            Dim b2 As Byte = (Value And &HFF0000) >> 16
            Dim b1 As Byte = (Value And &HFF00) >> 8
            Dim b0 As Byte = (Value And &HFF)

            keyarray(Index) = b0
            keyarray(Index + 1) = b1
            keyarray(Index + 2) = b2
            keyarray(Index + 3) = b3
        End Sub

        ''' <summary>
        ''' The input is padded to a multiple of 8 characters. Consecutive 8-byte spans are passed
        ''' through gostcrypt in place. Each resulting byte is then written as two letters, low
        ''' nibble first, so the output is twice the padded length.
        ''' </summary>
        Private Function encrypt(ByVal data As Byte()) As String
            Dim ba As Byte()
            Dim data_len, padding, blocks, i As Int32
            Dim block(1) As UInt32
            Dim str As String

            str = ByteArrayToTextString(data)

            'Padding
            padding = 0
            ' Padding always adds at least one character: "@" first, then "B", "C" and so on.
            ' Example: a 5-character string becomes "…@BC" with 8 characters. decrypt4 ignores the
            ' padding because the header states the length.
            Do
                If (padding = 0) Then
                    str = str & "@"
                Else
                    str = str & ChrW(65 + padding)
                End If
                padding = padding + 1
            Loop Until str.Length Mod 8 = 0

            removeResult()
            ' The extra 1 counts the terminating zero byte that is written after the letter pairs
            ' below.
            data_len = str.Length + 1

            If data_len = 1 Then
                m_result = Nothing
                Return ""
            End If

            ba = TextStringToByteArray(str)

            'Blocks to encrypt
            blocks = str.Length / 8

            'increase blocks, two UINT32 form a 64 bit block

            i = 0
            ' Each pass reads two little-endian words at byte offsets i*4 and (i+1)*4 and
            ' transforms them with gostcrypt. It writes them back into ba, and i advances by 2 so
            ' each pass covers the next 8-byte span.
            While (i < blocks)
                block(0) = GetKey(ba, i * 4)
                block(1) = GetKey(ba, (i + 1) * 4)
                ' The same array is passed as input and output. This works because gostcrypt
                ' copies both halves into locals before writing.
                gostcrypt(block, block, m_key)
                WriteKey(ba, i * 4, block(0))
                WriteKey(ba, (i + 1) * 4, block(1))
                i = i + 2
            End While

            m_resultlen = str.Length * 2 + 1
            ReDim m_result(m_resultlen - 1)
            padding = 0

            i = 0
            While (i < data_len - 1)
                ' Each byte becomes two characters from 'A' to 'P'. Example: &H3C gives 'M'
                ' (65+12) and then 'D' (65+3).
                m_result(padding) = 65 + (ba(i) And 15)
                padding = padding + 1
                m_result(padding) = 65 + (ba(i) >> 4 And 15)
                padding = padding + 1
                i = i + 1
            End While

            m_result(padding) = 0

            str = ByteArrayToTextString(m_result)

            ' This drops the final character, which came from the terminating zero byte in
            ' m_result.
            Return Left(str, str.Length - 1)
        End Function

        ''' <summary>
        ''' Reverses encrypt's letter encoding and block transform and returns raw bytes for
        ''' decrypt4 to read as UTF-8. The returned array has one trailing zero byte.
        ''' </summary>
        Private Function decrypt(ByVal data As String) As Byte()
            Dim blocks, i As Int32
            Dim block(1) As UInt32
            Dim str As String

            str = data
            Dim padding As Int32 = 0
            While (str.Length Mod 8 <> 0)
                If (padding = 0) Then
                    str = str & "@"
                Else
                    str = str & ChrW(65 + padding)
                End If
            End While

            ' Only m_resultlen is reset. The ReDim below replaces the array.
            removeResult()

            ' Two letters make one byte, and one extra slot holds the trailing zero.
            m_resultlen = (str.Length / 2) + 1
            ReDim m_result(m_resultlen - 1)


            i = 0
            While (i < m_resultlen - 1)
                ' This mirrors encrypt. The character at 2i+1 gives the high nibble and the
                ' character at 2i the low nibble. Example: "MD" gives 3<<4 + 12 = &H3C.
                m_result(i) = ((Asc(str(i * 2 + 1)) - 65) And 15) << 4
                m_result(i) += ((Asc(str(i * 2)) - 65) And 15)
                i = i + 1
            End While
            m_result(i) = 0

            ' blocks to decrypt
            blocks = m_resultlen / 8
            i = 0

            While (i < blocks)
                ' The block walk is the same as in encrypt, with the same offsets and a step of 2,
                ' so each span is decrypted at the position where it was encrypted.
                block(0) = GetKey(m_result, i * 4)
                block(1) = GetKey(m_result, (i + 1) * 4)
                gostdecrypt(block, block, m_key)
                WriteKey(m_result, i * 4, block(0))
                WriteKey(m_result, (i + 1) * 4, block(1))
                i += 2
            End While

            Return m_result
        End Function

        ''' <summary>
        ''' Reads four bytes little-endian into a UInt32. Example: bytes 01 02 03 04 at Index give
        ''' &amp;H04030201.
        ''' </summary>
        Private Function GetKey(ByVal keyarray() As Byte, ByVal Index As Int32) As UInt32
            Dim b0 As UInt32 = keyarray(Index)
            Dim b1 As UInt32 = keyarray(Index + 1)
            Dim b2 As UInt32 = keyarray(Index + 2)
            Dim b3 As UInt32 = keyarray(Index + 3)
            Dim retVal As UInt32 = b0 Or b1 << 8 Or b2 << 16 Or b3 << 24
            Return retVal
        End Function

        ''' <summary>
        ''' Reads 32 bytes of key into the eight words of m_key. It then precomputes the 256-entry
        ''' byte tables from the nibble tables, which must already be filled by New. Called only
        ''' from CheckFirstCall.
        ''' </summary>
        Private Sub buildkey(ByVal key() As Byte)
            Dim i As Integer
            'Make 8 4 Byte Keys
            For i = 0 To 7
                m_key(i) = GetKey(key, i * 4)
            Next i

            ' build halfbyte -> bytvectors
            For i = 0 To 255
                ' For each byte value i, the high nibble passes through the first table and the
                ' low nibble through the second. Example: i = &H3A combines k8(3) shifted left 4
                ' with k7(&HA).
                k87(i) = CType(CType(k8(i >> 4) << 4, Byte) Or CType(k7(i And 15), Byte), Byte)
                k65(i) = CType(CType(k6(i >> 4) << 4, Byte) Or CType(k5(i And 15), Byte), Byte)
                k43(i) = CType(CType(k4(i >> 4) << 4, Byte) Or CType(k3(i And 15), Byte), Byte)
                k21(i) = CType(CType(k2(i >> 4) << 4, Byte) Or CType(k1(i And 15), Byte), Byte)
            Next
        End Sub

        ''' <summary>
        ''' The round function. It takes a word plus a key word, substitutes each byte through the
        ''' combined tables and rotates the 32-bit result left by 11.
        ''' </summary>
        Private Function f(ByVal Uebergabe As UInt64) As UInt32
            'Entweder Bereich Überschreitung oder Konvertieren
            'Diese Funktion arbeitet auch flott mit 32 Bit
            Const MaxULong As UInt64 = 4294967295
            Dim b0, b1, b2, b3 As UInt32
            Dim tmp, dummy As UInt32

            ' The argument is a UInt64 sum, so masking to the low 32 bits gives addition modulo
            ' 2^32. Example: &HFFFFFFFF + 2 = &H100000001, which becomes 1.
            dummy = CType(Uebergabe And MaxULong, UInt32)

            b3 = k87((dummy >> 24) And &HFF)
            b2 = k65((dummy >> 16) And &HFF)
            b1 = k43((dummy >> 8) And &HFF)
            b0 = k21(dummy And &HFF)


            tmp = b3 << 24 Or b2 << 16 Or b1 << 8 Or b0
            ' Rotates left by 11. Example: tmp = 1 gives &H800, and tmp = &H80000000 gives &H400.
            dummy = tmp << 11 Or tmp >> 21

            Return dummy
        End Function

        ''' <summary>
        ''' Runs 32 rounds that alternate between the two halves, each XORing f(other half + key
        ''' word) into one half. The key words go 0 to 7 three times and then 7 to 0, and the halves
        ''' are swapped on output.
        ''' </summary>
        Private Sub gostcrypt(ByVal invalue() As UInt32, ByRef outvalue() As UInt32, ByVal key() As UInt32)
            Dim N_31_0, N_63_32 As UInt32
            ' dummy is UInt64 so that adding a key word to a half cannot raise an overflow
            ' exception. f then keeps the low 32 bits.
            Dim dummy As UInt64

            N_31_0 = invalue(0)
            N_63_32 = invalue(1)

            dummy = N_31_0

            N_63_32 = N_63_32 Xor f(dummy + key(0))

            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(1))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(2))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(3))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(4))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(5))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(6))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(7))


            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(0))

            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(1))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(2))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(3))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(4))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(5))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(6))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(7))

            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(0))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(1))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(2))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(3))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(4))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(5))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(6))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(7))

            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(7))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(6))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(5))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(4))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(3))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(2))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(1))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(0))

            ' Writing the halves crossed is the final swap. It lets gostdecrypt undo this
            ' transform with the same round structure.
            outvalue(0) = N_63_32
            outvalue(1) = N_31_0

        End Sub


        ''' <summary>
        ''' Uses the same round structure as gostcrypt but with the key words in exact reverse
        ''' order: 0 to 7 once, then 7 to 0 three times. Given the same m_key, it inverts gostcrypt.
        ''' </summary>
        Public Sub gostdecrypt(ByVal inValue() As UInt32, ByRef outValue() As UInt32, ByVal key() As UInt32)
            Dim N_31_0, N_63_32 As UInt32
            Dim dummy As UInt64

            N_31_0 = inValue(0)
            N_63_32 = inValue(1)

            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(0))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(1))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(2))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(3))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(4))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(5))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(6))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(7))

            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(7))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(6))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(5))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(4))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(3))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(2))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(1))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(0))

            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(7))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(6))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(5))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(4))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(3))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(2))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(1))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(0))

            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(7))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(6))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(5))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(4))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(3))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(2))
            dummy = N_31_0
            N_63_32 = N_63_32 Xor f(dummy + key(1))
            dummy = N_63_32
            N_31_0 = N_31_0 Xor f(dummy + key(0))

            outValue(0) = N_63_32
            outValue(1) = N_31_0
        End Sub

        ''' <summary>
        ''' Builds the key schedule only on the first call for an instance. A key that is Nothing or
        ''' shorter than 32 bytes falls back to defaultKey without any error. Decrypting in a new
        ''' instance therefore needs the same key on its first call.
        ''' </summary>
        Private Sub CheckFirstCall(ByVal CryptKey() As Byte)
            If (FirstCall = True) Then
                FirstCall = False
                If (CryptKey Is Nothing) Then
                    buildkey(defaultKey)
                ElseIf (CryptKey.Length < 32) Then
                    buildkey(defaultKey)
                Else
                    buildkey(CryptKey)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The result is letters from 'A' to 'P' only. The key takes effect only if this is the
        ''' instance's first call.
        ''' </summary>
        Public Function CryptString(ByVal str As String, Optional ByVal CryptKey() As Byte = Nothing) As String
            Dim ret As String

            CheckFirstCall(CryptKey)
            ret = encrypt4(str)

            Return ret
        End Function


        ''' <summary>
        ''' This returns Nothing when the decoded length header is zero or less.
        ''' </summary>
        Public Function DeCryptString(ByVal str As String, Optional ByVal CryptKey() As Byte = Nothing) As String
            Dim ret As String

            CheckFirstCall(CryptKey)
            ret = decrypt4(str)

            Return ret
        End Function

        ''' <summary>
        ''' Runs a round trip on a fresh instance with the default key and shows the decrypted text
        ''' in a message box.
        ''' </summary>
        Public Sub Test()
            Dim tss As String = "Kräuterhübls Aussergewöhnlicher TestßString"
            Dim tss2 As String = CryptString(tss)
            Dim tss3 As String = DeCryptString(tss2)
            MsgBox("String nach dem decrypten" + vbCrLf + tss3)
        End Sub

        ''' <summary>
        ''' Fills the eight nibble tables, which must exist before buildkey runs. It also sets the
        ''' default key and allocates the eight key words.
        ''' </summary>
        Sub New()
            ' k8 Vektor aufbauen
            k8(0) = &HE
            k8(1) = &H4
            k8(2) = &HD
            k8(3) = &H1
            k8(4) = &H2
            k8(5) = &HF
            k8(6) = &HB
            k8(7) = &H8
            k8(8) = &H3
            k8(9) = &HA
            k8(10) = &H6
            k8(11) = &HC
            k8(12) = &H5
            k8(13) = &H9
            k8(14) = &H0
            k8(15) = &H7
            ' k7 Vektor aufbauen
            k7(0) = &HF
            k7(1) = &H1
            k7(2) = &H8
            k7(3) = &HE
            k7(4) = &H6
            k7(5) = &HB
            k7(6) = &H3
            k7(7) = &H4
            k7(8) = &H9
            k7(9) = &H7
            k7(10) = &H2
            k7(11) = &HD
            k7(12) = &HC
            k7(13) = &H0
            k7(14) = &H5
            k7(15) = &HA
            'k6 Vektor aufbauen
            k6(0) = &HA
            k6(1) = &H0
            k6(2) = &H9
            k6(3) = &HE
            k6(4) = &H6
            k6(5) = &H3
            k6(6) = &HF
            k6(7) = &H5
            k6(8) = &H1
            k6(9) = &HD
            k6(10) = &HC
            k6(11) = &H7
            k6(12) = &HB
            k6(13) = &H4
            k6(14) = &H2
            k6(15) = &H8
            ' k5 Vektor aufbauen
            k5(0) = &H7
            k5(1) = &HD
            k5(2) = &HE
            k5(3) = &H3
            k5(4) = &H0
            k5(5) = &H6
            k5(6) = &H9
            k5(7) = &HA
            k5(8) = &H1
            k5(9) = &H2
            k5(10) = &H8
            k5(11) = &H5
            k5(12) = &HB
            k5(13) = &HC
            k5(14) = &H4
            k5(15) = &HF
            ' k4 Vektor aufbauen
            k4(0) = &H2
            k4(1) = &HC
            k4(2) = &H4
            k4(3) = &H1
            k4(4) = &H7
            k4(5) = &HA
            k4(6) = &HB
            k4(7) = &H6
            k4(8) = &H8
            k4(9) = &H5
            k4(10) = &H3
            k4(11) = &HF
            k4(12) = &HD
            k4(13) = &H0
            k4(14) = &HE
            k4(15) = &H9
            ' k3 Vektor aufbauen
            k3(0) = &HC
            k3(1) = &H1
            k3(2) = &HA
            k3(3) = &HF
            k3(4) = &H9
            k3(5) = &H2
            k3(6) = &H6
            k3(7) = &H8
            k3(8) = &H0
            k3(9) = &HD
            k3(10) = &H3
            k3(11) = &H4
            k3(12) = &HE
            k3(13) = &H7
            k3(14) = &H5
            k3(15) = &HB
            ' k2 Vektor aufbauen
            k2(0) = &H4
            k2(1) = &HB
            k2(2) = &H2
            k2(3) = &HE
            k2(4) = &HF
            k2(5) = &H0
            k2(6) = &H8
            k2(7) = &HD
            k2(8) = &H3
            k2(9) = &HC
            k2(10) = &H9
            k2(11) = &H7
            k2(12) = &H5
            k2(13) = &HA
            k2(14) = &H6
            k2(15) = &H1
            ' k1 Vektor aufbauen
            k1(0) = &HD
            k1(1) = &H2
            k1(2) = &H8
            k1(3) = &H4
            k1(4) = &H6
            k1(5) = &HF
            k1(6) = &HB
            k1(7) = &H1
            k1(8) = &HA
            k1(9) = &H9
            k1(10) = &H3
            k1(11) = &HE
            k1(12) = &H5
            k1(13) = &H0
            k1(14) = &HC
            k1(15) = &H7

            ' The key bytes come from Encoding.Default. buildkey reads 32 bytes from whichever key
            ' CheckFirstCall passes it.
            defaultKey = TextStringToByteArray("<DEFAULT-GOST-KEY-AT-LEAST-32-BYTES>")
            m_resultlen = 0
            ReDim m_key(7)
        End Sub
    End Class

End Class
