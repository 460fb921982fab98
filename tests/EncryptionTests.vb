Imports Xunit
Imports SyveNex

Public Class EncryptionTests
    Private Const Key As String = "0123456789abcdef0123456789abcdef"

    <Fact>
    Public Sub AESRoundTripAndWrongKey()
        ' Only the round trip is compared, because each encryption of the same text may give
        ' different ciphertext.
        Dim Encrypted As String = Encryption.AESEncrypt("hello world", Key)
        Assert.Equal("hello world", Encryption.AESDecrypt(Encrypted, Key))
        ' A fixed ciphertext made with Key, so the wrong key's result does not depend on a random IV.
        Const Fixed As String = "3W0nckC/A7KgkoOhc/V37k1s41EfvksR8CIBDD64P2o="
        Assert.Equal("hello world", Encryption.AESDecrypt(Fixed, Key))
        ' A wrong key of the same 32-character length is expected to give the empty string, not an
        ' exception.
        Assert.Equal("", Encryption.AESDecrypt(Fixed, "fedcba9876543210fedcba9876543210"))
        ' A key shorter than 32 characters makes encryption give "" instead of throwing.
        Assert.Equal("", Encryption.AESEncrypt("hello", "short key"))
    End Sub

    <Fact>
    Public Sub MD5WithAndWithoutHyphens()
        ' False gives the 16-byte digest as 32 lowercase hex digits. True puts a hyphen between
        ' each pair, giving 47 characters.
        Assert.Equal("5d41402abc4b2a76b9719d911017c592", Encryption.MD5Encrypt("hello", False))
        Assert.Equal("5d-41-40-2a-bc-4b-2a-76-b9-71-9d-91-10-17-c5-92", Encryption.MD5Encrypt("hello", True))
    End Sub
End Class
