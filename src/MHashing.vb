' Computes MD5 over a byte range and returns the digest either whole or folded by XOR into 1, 2, 4
' or 8 bytes, given as a Byte or as signed integers. Every public function goes through MD5Hash,
' which clamps the range and takes a hasher from a per-thread cache. The narrower variants then
' pass the 16-byte digest to _ShrinkHash. The cache is a dictionary keyed by managed thread id and
' guarded by SyncLock, so each thread reuses its own hasher instance.
Imports System.Security.Cryptography

Public Module MHashing
    Public Function MD5Hash8Bit(ByVal fo_Bajty() As Byte, Optional ByVal fn_Offset As Integer = 0, Optional ByVal fn_Delka As Integer = &H7FFFFFFF) As Byte
        Return _ShrinkHash(MD5Hash(fo_Bajty, fn_Offset, fn_Delka), 1)(0)
    End Function
    Public Function MD5Hash16Bit(ByVal fo_Bajty() As Byte, Optional ByVal fn_Offset As Integer = 0, Optional ByVal fn_Delka As Integer = &H7FFFFFFF) As Int16
        ' BitConverter reads the folded bytes in the machine's byte order, so the integer values
        ' differ between little-endian and big-endian platforms.
        Return BitConverter.ToInt16(_ShrinkHash(MD5Hash(fo_Bajty, fn_Offset, fn_Delka), 2), 0)
    End Function
    Public Function MD5Hash32Bit(ByVal fo_Bajty() As Byte, Optional ByVal fn_Offset As Integer = 0, Optional ByVal fn_Delka As Integer = &H7FFFFFFF) As Int32
        Return BitConverter.ToInt32(_ShrinkHash(MD5Hash(fo_Bajty, fn_Offset, fn_Delka), 4), 0)
    End Function
    Public Function MD5Hash64Bit(ByVal fo_Bajty() As Byte, Optional ByVal fn_Offset As Integer = 0, Optional ByVal fn_Delka As Integer = &H7FFFFFFF) As Int64
        Return BitConverter.ToInt64(_ShrinkHash(MD5Hash(fo_Bajty, fn_Offset, fn_Delka), 8), 0)
    End Function
    Public Function MD5Hash128Bit(ByVal fo_Bajty() As Byte, Optional ByVal fn_Offset As Integer = 0, Optional ByVal fn_Delka As Integer = &H7FFFFFFF) As Byte()
        Return MD5Hash(fo_Bajty, fn_Offset, fn_Delka)
    End Function
    Public Function MD5Hash(ByVal fo_Bajty() As Byte, Optional ByVal fn_Offset As Integer = 0, Optional ByVal fn_Delka As Integer = &H7FFFFFFF) As Byte()
        ' Clamping turns the large default into "to the end"; an offset past the end of the array
        ' gives a negative count, and ComputeHash then throws.
        fn_Delka = Math.Min(fn_Delka, fo_Bajty.Length - fn_Offset)
        Return _MD5Hasher().ComputeHash(fo_Bajty, fn_Offset, fn_Delka)
    End Function

    ''' <summary>
    ''' Entries are added per thread and are never removed.
    ''' </summary>
    Private _MD5Hashers As New Dictionary(Of Integer, System.Security.Cryptography.MD5CryptoServiceProvider)
    Private Function _MD5Hasher() As System.Security.Cryptography.MD5CryptoServiceProvider
        Dim ln_ManagedThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim lo_Hasher As System.Security.Cryptography.MD5CryptoServiceProvider = Nothing
        ' The lock covers only the lookup and the insertion, because Dictionary does not allow
        ' concurrent writes; the hashing itself runs outside the lock on the thread's own
        ' instance.
        SyncLock _MD5Hashers
            If Not _MD5Hashers.TryGetValue(ln_ManagedThreadId, lo_Hasher) Then
                lo_Hasher = New System.Security.Cryptography.MD5CryptoServiceProvider
                _MD5Hashers(ln_ManagedThreadId) = lo_Hasher
            End If
        End SyncLock
        Return lo_Hasher
    End Function

    Private Function _ShrinkHash(ByVal fn_Hash() As Byte, ByVal fn_Sirka As Integer) As Byte()
        Dim ln_NoveHashChunk(fn_Sirka) As Byte
        ' Inicializace nov.hash. chunk na 00 00.
        For n As Integer = 0 To fn_Sirka - 1
            ln_NoveHashChunk(n) = &H0
        Next
        ' Xor hash prepocitavana do cipky.
        Dim n2 As Integer
        ' Byte n of the digest is XORed into slot n Mod fn_Sirka; for width 4, slot 0 becomes h0
        ' Xor h4 Xor h8 Xor h12, and for width 1 all 16 bytes fold into one.
        For n As Integer = 0 To fn_Hash.Length - 1
            n2 = n Mod fn_Sirka
            ln_NoveHashChunk(n2) = ln_NoveHashChunk(n2) Xor fn_Hash(n)
        Next
        Return ln_NoveHashChunk
    End Function

End Module
