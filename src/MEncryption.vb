' Wraps symmetric Rijndael encryption, RSA encryption and RSA signing over byte arrays. One shared
' Rijndael instance produces random keys and IVs and builds every encryptor and decryptor.
' RijndaelLinkKeyAndIV packs a key and IV into one array, and RijndaelUnlinkKeyAndIV splits it
' again using that instance's key size. The RSA routines pass keys around as CSP blobs and build a
' new provider from the blob on each call. RsaSelfTest round-trips a freshly generated key pair
' through encryption and through signing.
Imports System.Security.Cryptography

Public Module MEncryption
    ''' <summary>
    ''' Decrypted output is read in chunks of this many bytes and then joined into one array; the
    ''' reassembly in RijndaelDecrypt computes each chunk's offset from this size.
    ''' </summary>
    Const _RijndaelDecryptBlockSize As Integer = 10000
    Private _Rijndael As Rijndael = Rijndael.Create
    ''' <summary>
    ''' Ticks Mod 1000000000 stays below Integer.MaxValue, so the value fits the Integer seed that
    ''' Random takes.
    ''' </summary>
    Private _Rnd As New Random(DateTime.Now.Ticks Mod 1000000000) ' Used in RsaSelfTest and RandomString.

    ''' <summary>
    ''' This only governs key generation; the other RSA routines take their key size from the
    ''' imported blob.
    ''' </summary>
    Const _RsaKeySize As Integer = 2048

    Public Function RijndaelGenerateRandomKey() As Byte()
        _Rijndael.GenerateKey()
        Return _Rijndael.Key
    End Function

    Public Function RijndaelGenerateRandomIV() As Byte()
        _Rijndael.GenerateIV()
        Return _Rijndael.IV
    End Function

    Public Function RijndaelLinkKeyAndIV(ByVal fo_Key() As Byte, ByVal fo_IV() As Byte) As Byte()
        ' The result holds the key followed directly by the IV, and its upper bound is the total
        ' length minus one; for example, 32 + 16 bytes give indexes 0 to 47.
        Dim lo_KeyAndIV(fo_Key.Length + fo_IV.Length - 1) As Byte
        fo_Key.CopyTo(lo_KeyAndIV, 0)
        fo_IV.CopyTo(lo_KeyAndIV, fo_Key.Length)
        Return lo_KeyAndIV
    End Function

    Public Sub RijndaelUnlinkKeyAndIV(ByVal fo_KeyAndIV() As Byte, ByRef fo_Key() As Byte, ByRef fo_IV() As Byte)
        ' The split point is the shared instance's KeySize in bytes and is not stored in the blob,
        ' so the blob's key must have that size; with KeySize 256 the first 32 bytes become the
        ' key and all remaining bytes the IV.
        ReDim fo_Key(_Rijndael.KeySize \ 8 - 1)
        Array.Copy(fo_KeyAndIV, 0, fo_Key, 0, fo_Key.Length)
        ReDim fo_IV(fo_KeyAndIV.Length - fo_Key.Length - 1)
        Array.Copy(fo_KeyAndIV, fo_Key.Length, fo_IV, 0, fo_IV.Length)
    End Sub

    Public Function RijndaelGenerateRandomKeyAndIV() As Byte()
        ' Key and IV are generated one after the other on the shared instance and packed in the
        ' layout that the key-and-IV overloads of RijndaelEncrypt and RijndaelDecrypt unpack.
        _Rijndael.GenerateKey()
        _Rijndael.GenerateIV()
        Return RijndaelLinkKeyAndIV(_Rijndael.Key, _Rijndael.IV)
    End Function

    Public Function RijndaelEncrypt(ByVal fo_Bytes() As Byte, ByVal fo_KeyAndIV() As Byte) As Byte()
        Dim lo_Key() As Byte = Nothing
        Dim lo_IV() As Byte = Nothing
        RijndaelUnlinkKeyAndIV(fo_KeyAndIV, lo_Key, lo_IV)
        Return RijndaelEncrypt(fo_Bytes, lo_Key, lo_IV)
    End Function

    Public Function RijndaelEncrypt(ByVal fo_Bytes() As Byte, ByVal fo_Key() As Byte, ByVal fo_IV() As Byte) As Byte()
        Dim lo_MemoryStream As New IO.MemoryStream()
        ' The shared instance only supplies the algorithm settings here; the key and IV come from
        ' the arguments.
        Dim lo_CryptoStream As New CryptoStream(lo_MemoryStream, _Rijndael.CreateEncryptor(fo_Key, fo_IV), CryptoStreamMode.Write)
        lo_CryptoStream.Write(fo_Bytes, 0, fo_Bytes.Length)
        ' Closing the CryptoStream flushes the final padded block into the MemoryStream; reading
        ' the array before this would lose the tail of the ciphertext.
        lo_CryptoStream.Close()
        ' ToArray still works after the MemoryStream has been closed along with the CryptoStream.
        Return lo_MemoryStream.ToArray
    End Function

    Public Function RijndaelDecrypt(ByVal fo_Bytes() As Byte, ByVal fo_KeyAndIV() As Byte, Optional ByVal fn_PocatecniIndex As Integer = 0, Optional ByVal fn_Delka As Integer = &H3B9ACA00) As Byte()
        Dim lo_Key() As Byte = Nothing
        Dim lo_IV() As Byte = Nothing
        RijndaelUnlinkKeyAndIV(fo_KeyAndIV, lo_Key, lo_IV)
        Return RijndaelDecrypt(fo_Bytes, lo_Key, lo_IV, fn_PocatecniIndex, fn_Delka)
    End Function

    Public Function RijndaelDecrypt(ByVal fo_Bytes() As Byte, ByVal fo_Key() As Byte, ByVal fo_IV() As Byte, Optional ByVal fn_PocatecniIndex As Integer = 0, Optional ByVal fn_Delka As Integer = &H3B9ACA00) As Byte()
        ' The requested length is clamped to the bytes left after the start index, so the large
        ' default means "to the end"; for a 100-byte array read from index 20, the range is 80
        ' bytes.
        fn_Delka = Math.Min(fn_Delka, fo_Bytes.Length - fn_PocatecniIndex)
        Dim lo_MemoryStream As New IO.MemoryStream(fo_Bytes, fn_PocatecniIndex, fn_Delka)
        ' The MemoryStream reads the given range of the caller's array, and the decryptor strips
        ' the padding, so the plaintext can be shorter than the range.
        Dim lo_BinaryReader As New IO.BinaryReader(New CryptoStream(lo_MemoryStream, _Rijndael.CreateDecryptor(fo_Key, fo_IV), CryptoStreamMode.Read))
        Dim lo_DataList As New List(Of Array)
        Dim ln_DelkaNac As Integer = 0
        ' Each pass allocates a fresh chunk so that chunks already in the list are not
        ' overwritten; a read that returns zero bytes marks the end of the plaintext.
        Do
            Dim lo_BlockData(_RijndaelDecryptBlockSize - 1) As Byte
            Dim ln_Delka As Integer = lo_BinaryReader.Read(lo_BlockData, 0, _RijndaelDecryptBlockSize)
            If ln_Delka = 0 Then Exit Do
            ln_DelkaNac = ln_DelkaNac + ln_Delka
            lo_DataList.Add(lo_BlockData)
        Loop
        ' Closing the reader also closes the CryptoStream and its decryptor.
        lo_BinaryReader.Close()
        Dim lo_Cela() As Byte
        ' When zero bytes were decrypted the upper bound is -1, which gives an empty array, and
        ' the copy loop does not run.
        ReDim lo_Cela(ln_DelkaNac - 1)
        For n As Integer = 0 To lo_DataList.Count - 1
            ' Whole chunks are copied while more than one chunk's worth remains, and then only the
            ' remainder; for 25000 bytes this copies 10000 to offset 0, 10000 to 10000, and 5000
            ' to 20000.
            If ln_DelkaNac > _RijndaelDecryptBlockSize Then
                Array.Copy(lo_DataList(n), 0, lo_Cela, n * _RijndaelDecryptBlockSize, _RijndaelDecryptBlockSize)
                ln_DelkaNac = ln_DelkaNac - _RijndaelDecryptBlockSize
            Else
                Array.Copy(lo_DataList(n), 0, lo_Cela, n * _RijndaelDecryptBlockSize, ln_DelkaNac)
            End If
        Next
        RijndaelDecrypt = lo_Cela
    End Function


    ' RSA: Generates 2048-bit key (=256+16 B).
    Public Sub RsaGenerateRandomKeys(ByRef fo_PublicKey() As Byte, ByRef fo_PrivateKey() As Byte)
        ' The constructor creates a new key pair of _RsaKeySize bits; the public blob leaves out
        ' the private parameters, while the private blob carries both parts.
        Dim lo_RSACryptoServiceProvider As New RSACryptoServiceProvider(_RsaKeySize)
        fo_PublicKey = lo_RSACryptoServiceProvider.ExportCspBlob(False)
        fo_PrivateKey = lo_RSACryptoServiceProvider.ExportCspBlob(True)
    End Sub

    ' RSA: Encrypts the fo_Data by public key fo_PublicKey.
    ' With 2048bit keys, the length of input data must not exceed 245 B and the length of output data is 256 B.
    Public Function RsaEncrypt(ByVal fo_Data() As Byte, ByVal fo_PublicKey() As Byte) As Byte()
        ' The key size follows the imported blob, not this default constructor.
        Dim lo_RSACryptoServiceProvider As New RSACryptoServiceProvider()
        lo_RSACryptoServiceProvider.ImportCspBlob(fo_PublicKey)
        ' False selects PKCS#1 v1.5 padding, which takes 11 bytes. That leaves 256 - 11 = 245
        ' bytes of input.
        Return lo_RSACryptoServiceProvider.Encrypt(fo_Data, False)
    End Function

    ' RSA: Decrypts the fo_Data by private key fo_PrivateKey.
    ' With 2048bit keys, the length of input data is 256 B while the length of the output data is at most 245 B.
    Public Function RsaDecrypt(ByVal fo_Data() As Byte, ByVal fo_PrivateKey() As Byte) As Byte()
        Dim lo_RSACryptoServiceProvider As New RSACryptoServiceProvider()
        lo_RSACryptoServiceProvider.ImportCspBlob(fo_PrivateKey)
        ' Decrypt must also be given False so that it expects the PKCS#1 v1.5 padding that
        ' RsaEncrypt applied.
        Return lo_RSACryptoServiceProvider.Decrypt(fo_Data, False)
    End Function

    ' RSA: Creates a digital signature of fo_Data with private key fo_PrivateKey.
    ' Signature is 2048 bit long (with 2048-bit keys).
    Public Function RsaSign(ByVal fo_Data() As Byte, ByVal fo_PrivateKey() As Byte) As Byte()
        Dim lo_RSACryptoServiceProvider As New RSACryptoServiceProvider()
        lo_RSACryptoServiceProvider.ImportCspBlob(fo_PrivateKey)
        ' The data is hashed with SHA1 and only the hash is signed, so fo_Data may have any
        ' length.
        Dim lo_MessageHash() As Byte = New SHA1Managed().ComputeHash(fo_Data)
        Return lo_RSACryptoServiceProvider.SignHash(lo_MessageHash, Nothing)
    End Function

    ' RSA: Verifies the digital signature of fo_Data. fo_Signature is signature of fo_Data created with partner's private key.
    Public Function RsaVerifySignature(ByVal fo_Data() As Byte, ByVal fo_Signature() As Byte, ByVal fo_PublicKey() As Byte) As Boolean
        Dim lo_RSACryptoServiceProvider As New RSACryptoServiceProvider()
        lo_RSACryptoServiceProvider.ImportCspBlob(fo_PublicKey)
        ' Verification repeats the SHA1 hash and the Nothing algorithm argument used by RsaSign;
        ' changing one side alone would make every signature fail.
        Dim lo_MessageHash() As Byte = New SHA1Managed().ComputeHash(fo_Data)
        Return lo_RSACryptoServiceProvider.VerifyHash(lo_MessageHash, Nothing, fo_Signature)
    End Function

    Public Sub RsaSelfTest()
        Dim lo_PublicKey() As Byte = Nothing
        Dim lo_PrivateKey() As Byte = Nothing
        ' A fresh key pair is made on every run, so the test relies on no stored keys.
        RsaGenerateRandomKeys(lo_PublicKey, lo_PrivateKey)

        ' RSA ENCRYPT-DECRYPT TEST:
        Dim ls_Text As String = "Příliš žluťoučký kůň úpěl ďábelské ódy." & vbCrLf & RandomString(50)
        ' The fixed prefix plus CRLF is 56 UTF-8 bytes, leaving 189 of the 245-byte RSA limit for
        ' the 50 random characters.
        Dim lo_Data() As Byte = System.Text.Encoding.UTF8.GetBytes(ls_Text)
        Dim lo_Encrypted() As Byte = RsaEncrypt(lo_Data, lo_PublicKey)
        Dim lo_Decrypted() As Byte = RsaDecrypt(lo_Encrypted, lo_PrivateKey)
        ' UTF-8 is used in both directions so the diacritics in the text survive the byte round
        ' trip.
        Dim ls_DecryptedText As String = System.Text.Encoding.UTF8.GetString(lo_Decrypted)
        ' The tags A and B tell which half of the test failed.
        CTools.Assert(ls_DecryptedText = ls_Text, "MEncryption.RsaSelfTest():A")

        ' RSA SIGN-VERIFY TEST:
        Dim lo_SignedData(333) As Byte ' May have any length, 334 was chosen for testing purposes. :-) 
        ' The signed bytes are random, so each run signs different data.
        _Rnd.NextBytes(lo_SignedData)
        Dim lo_Signature() As Byte = RsaSign(lo_SignedData, lo_PrivateKey)
        CTools.Assert(RsaVerifySignature(lo_SignedData, lo_Signature, lo_PublicKey), "MEncryption.RsaSelfTest():B")
    End Sub

    Private Function RandomString(Optional ByVal fn_Length As Integer = 16) As String
        ' An upper bound of fn_Length \ 2 + 1 allocates fn_Length \ 2 + 2 bytes, for example 27
        ' bytes for 50 characters.
        Dim lo_Data(fn_Length \ 2 + 1) As Byte
        _Rnd.NextBytes(lo_Data)
        ' Substring throws if the formatted text is shorter than fn_Length, so the byte count must
        ' keep that text at least fn_Length characters long.
        Return MCoding.ByteArrayToHexaString(lo_Data, 0, " ", 0, vbCrLf).Substring(0, fn_Length)
    End Function
End Module
