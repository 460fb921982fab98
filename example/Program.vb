Imports System.IO
Imports SyveNex

Module Program
    ' Encrypts and decrypts the text given on the command line, writes an SMS request for two numbers
    ' into a new folder, and zips that request file beside it.
    Sub Main(ByVal Args As String())
        Const Key As String = "0123456789abcdef0123456789abcdef"
        Dim Text As String = If(Args.Length > 0, Args(0), "Hello from SyveNex")

        Dim Encrypted As String = Encryption.AESEncrypt(Text, Key)
        Console.WriteLine("Encrypted: " & Encrypted)
        Console.WriteLine("Decrypted: " & Encryption.AESDecrypt(Encrypted, Key))

        Dim Folder As String = Path.Combine(Path.GetTempPath(), "SyveNexExample" & Now.ToString("yyyyMMddHHmmss"))
        Directory.CreateDirectory(Folder)
        SMSLibrary.SendSMS(1, Folder, New List(Of String) From {"447700900001", "447700900002"}, Text, "Example", Now)
        Dim Request As String = Directory.GetFiles(Folder)(0)
        Console.WriteLine("SMS request: " & Request)

        ZipLibrary.InsertIntoZipFile(New List(Of String) From {Request}, Folder & Path.DirectorySeparatorChar, "request")
        Console.WriteLine("Zipped: " & Path.Combine(Folder, "request.zip"))
    End Sub
End Module
