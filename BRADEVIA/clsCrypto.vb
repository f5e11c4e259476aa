Option Explicit On 
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Raised by DecryptFile when the tag, the stored hash or the number of bytes recovered does not
''' match.
''' </summary>
Public Class CryptoHelpException
    Inherits ApplicationException
    Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class

''' <summary>
''' Encrypts and decrypts whole files with a password. Encrypted output is laid out as a 16-byte IV
''' and a 16-byte salt in clear, then, encrypted, the 8-byte original length, the 8-byte tag, the
''' file contents and a 32-byte SHA-256 of the contents. DecryptFile reads back in exactly that
''' order, so both methods must change together.
''' </summary>
Public Class iQCrypt

    'Tag written after the file size to identify an encrypted file.
    Private Const FC_TAG As ULong = &HFC010203040506CFUL

    ''' <summary>
    ''' Copy chunk size; DecryptFile also splits the stored length by it, e.g. 300,000 bytes gives 2
    ''' full blocks of 131,072 plus 37,856.
    ''' </summary>
    Private Const BUFFER_SIZE As Integer = 128 * 1024

    ''' <summary>
    ''' Shared generator that supplies a fresh IV and salt for every encrypted file.
    ''' </summary>
    Private Shared rand As RandomNumberGenerator = New RNGCryptoServiceProvider()

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Different lengths give False at once; two empty arrays give True.
    ''' </summary>
    Private Shared Function CheckByteArrays(ByVal b1 As Byte(), ByVal b2 As Byte()) As Boolean
        If (b1.Length = b2.Length) Then

            For i As Integer = 0 To b1.Length - 1
                If b1(i) <> b2(i) Then
                    Return False
                End If
            Next

            Return True

        End If

        Return False
    End Function

    ''' <summary>
    ''' PBKDF2 with 1000 iterations turns password and salt into a 256-bit key, so the same pair
    ''' always yields the same key, which is why the salt is stored in the output. The IV is left
    ''' for the caller to set.
    ''' </summary>
    Private Shared Function CreateRijndael(ByVal password As String, ByVal salt As Byte()) As SymmetricAlgorithm
        Dim pdb As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(password, salt, 1000)

        Dim alg As SymmetricAlgorithm = Rijndael.Create()
        alg.KeySize = 256
        alg.Key = pdb.GetBytes(32)
        alg.Padding = PaddingMode.PKCS7

        Return alg
    End Function

    Private Shared Function GenerateRandomBytes(ByVal count As Integer) As Byte()
        Dim bytes As Byte() = New Byte(count - 1) {}
        rand.GetBytes(bytes)
        Return bytes
    End Function

    Public Shared Sub EncryptFile(ByVal inFile As String, ByVal outFile As String, ByVal password As String)

        Using fsIn As FileStream = File.OpenRead(inFile)
            Using fsOut As FileStream = File.Create(outFile)
                ' The plaintext length goes into the header so DecryptFile knows where the
                ' contents end and the hash begins.
                Dim fileSize As Long = fsIn.Length
                Dim initMachLen As Long = fileSize
                Dim bytes As Byte() = New Byte(BUFFER_SIZE - 1) {}
                Dim read As Integer = -1
                Dim value As Long = 0

                Dim rngIV As Byte() = GenerateRandomBytes(16)
                Dim rngSalt As Byte() = GenerateRandomBytes(16)

                Dim alg As SymmetricAlgorithm = CreateRijndael(password, rngSalt)
                alg.IV = rngIV

                ' IV and salt are written unencrypted because decryption needs them before it can
                ' build the key.
                fsOut.Write(rngIV, 0, rngIV.Length)
                fsOut.Write(rngSalt, 0, rngSalt.Length)

                Dim hashAlg As HashAlgorithm = SHA256.Create()

                ' The second CryptoStream writes to Stream.Null only to run the plaintext through
                ' SHA-256 alongside encryption.
                Using cs As CryptoStream = New CryptoStream(fsOut, alg.CreateEncryptor(), CryptoStreamMode.Write), csHash As CryptoStream = New CryptoStream(Stream.Null, hashAlg, CryptoStreamMode.Write)
                    Dim bwEncrypt As BinaryWriter = New BinaryWriter(cs)
                    bwEncrypt.Write(fileSize)
                    bwEncrypt.Write(FC_TAG)

                    'Read from the input file, then copy to the output file
                    Do While Not (InlineAssignHelper(read, fsIn.Read(bytes, 0, bytes.Length))) = 0
                        cs.Write(bytes, 0, read)
                        csHash.Write(bytes, 0, read)
                        value += read
                    Loop

                    csHash.Flush()
                    ' Closing the hashing stream finalises the hash; hashAlg.Hash is read only
                    ' after this.
                    csHash.Close()

                    Dim sha As Byte() = hashAlg.Hash

                    ' The hash is written inside the encrypted stream, after the contents.
                    cs.Write(sha, 0, sha.Length)

                    cs.Flush()
                    ' Closing the encrypting stream writes the final PKCS7-padded block to fsOut.
                    cs.Close()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' outFile is created before any check, so it exists even when a check below throws.
    ''' </summary>
    Public Shared Sub DecryptFile(ByVal inFile As String, ByVal outFile As String, ByVal password As String)

        Using fsIn As FileStream = File.OpenRead(inFile)
            Using fsOut As FileStream = File.Create(outFile)
                Dim fileSize As Long = fsIn.Length
                Dim bytes As Byte()
                Dim read As Integer = -1
                Dim value As Long = 0
                Dim totalRead As Long = 0

                Dim iv As Byte() = New Byte(15) {}
                fsIn.Read(iv, 0, 16)

                Dim salt As Byte() = New Byte(15) {}
                fsIn.Read(salt, 0, 16)

                Dim alg As SymmetricAlgorithm = CreateRijndael(password, salt)

                alg.IV = iv

                ' Counts the 32 clear-text bytes of IV and salt already consumed; value is only
                ' accumulated, never tested.
                value = 32

                Dim origRead As Long = -1

                Dim hashAlg As HashAlgorithm = SHA256.Create()

                Using cs As CryptoStream = New CryptoStream(fsIn, alg.CreateDecryptor(), CryptoStreamMode.Read), csHash As CryptoStream = New CryptoStream(Stream.Null, hashAlg, CryptoStreamMode.Write)
                    Dim br As BinaryReader = New BinaryReader(cs)

                    ' Length and tag come through the decrypting stream, in the order EncryptFile
                    ' wrote them.
                    origRead = br.ReadInt64()
                    Dim currTag As ULong = br.ReadUInt64()

                    ' The tag is the first check that the password and salt produced the right
                    ' key.
                    If FC_TAG <> currTag Then
                        Throw New CryptoHelpException("File Corrupted!")
                    End If

                    Dim numReads As Long = origRead \ BUFFER_SIZE
                    Dim remainingBytes As Long = origRead Mod BUFFER_SIZE

                    ' ReadBytes fills the count asked for unless the data ends; Read may stop short.
                    For blockNum As Integer = 0 To numReads - 1
                        ' Each block goes both to the output file and through the hash so the two
                        ' can be compared at the end.
                        bytes = br.ReadBytes(BUFFER_SIZE)
                        read = bytes.Length
                        fsOut.Write(bytes, 0, read)
                        csHash.Write(bytes, 0, read)
                        value += read
                        totalRead += read
                    Next

                    If remainingBytes > 0 Then
                        bytes = br.ReadBytes(CInt(remainingBytes))
                        read = bytes.Length
                        fsOut.Write(bytes, 0, read)
                        csHash.Write(bytes, 0, read)
                        value += read
                        totalRead += read
                    End If

                    csHash.Flush()
                    csHash.Close()

                    fsOut.Flush()
                    fsOut.Close()

                    'get the hash
                    Dim hash As Byte() = hashAlg.Hash

                    ' HashSize is in bits, so dividing by 8 reads 32 bytes, which sit straight
                    ' after the contents.
                    Dim storedHash As Byte() = br.ReadBytes(CInt(hashAlg.HashSize / 8))

                    read = storedHash.Length

                    ' The length test catches a stored hash cut short by the end of the data.
                    If hash.Length <> read OrElse Not (CheckByteArrays(storedHash, hash)) Then
                        Throw New CryptoHelpException("File Corrupted!")
                    End If
                End Using

                ' totalRead sums what ReadBytes returned, so it falls below origRead if the data
                ' ended early.
                If totalRead <> origRead Then
                    Throw New CryptoHelpException("File Sizes don't match!")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Assigns and returns the same value, letting the read loop test a freshly stored count.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

End Class
