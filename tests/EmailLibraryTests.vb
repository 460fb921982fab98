Imports System.IO
Imports Xunit
Imports SyveNex

Public Class EmailLibraryTests
    ''' <summary>
    ''' The text of the mail in the test SMTP server's mailbox (MAILBOX, set by tests/run.sh) that
    ''' contains Text, or Nothing.
    ''' </summary>
    Friend Shared Function MailContaining(ByVal Text As String) As String
        ' Scans every file in the mailbox's "new" subfolder and returns the first whose whole text
        ' contains Text. If two mails match, which one comes back follows Directory.GetFiles
        ' order. If MAILBOX is unset, Path.Combine gets Nothing and throws.
        For Each MailFile As String In Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("MAILBOX"), "new"))
            Dim Mail As String = File.ReadAllText(MailFile)
            If Mail.Contains(Text) Then Return Mail
        Next
        ' Returning Nothing rather than throwing lets callers assert that no mail was sent, as
        ' LogWriterTests does for Info events.
        Return Nothing
    End Function

    <Fact>
    Public Sub SendMailWithCCAndAttachment()
        ' A fresh GUID in the subject makes this mail findable among the others in the shared
        ' mailbox.
        Dim Subject As String = "Mail " & Guid.NewGuid().ToString()
        Dim Attachment As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        File.WriteAllText(Attachment, "attached text")
        Dim ErrorMessage As String = Nothing

        ' The assertions below expect the CC address in a Cc header and again among the
        ' recipients, an HTML body, and the attachment by file name.
        Assert.True(EmailLibrary.SendMail("to@example.com", "from@example.com", Subject, "<b>Hello</b>", "127.0.0.1", ErrorMessage, "", "", New List(Of String) From {Attachment}, True, "cc@example.com"))

        Dim Mail As String = MailContaining(Subject)
        Assert.NotNull(Mail)
        Assert.Contains("Cc: cc@example.com", Mail)
        Assert.Contains("X-RcptTo: to@example.com, cc@example.com", Mail)
        Assert.Contains("text/html", Mail)
        Assert.Contains("filename=" & Path.GetFileName(Attachment), Mail)
        ' The attachment travels Base64-encoded, so the test looks for the encoded form of its
        ' ASCII bytes, not the plain text.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("attached text")), Mail)
        ' The attachment file is closed again once the mail is sent.
        File.WriteAllText(Attachment, "sent")

        ' For an unparsable To address, SendMail is expected to throw FormatException and still
        ' leave ErrorMessage filled in, which the next assertion checks.
        Assert.Throws(Of FormatException)(Function() EmailLibrary.SendMail("not an address", "from@example.com", "Bad", "Body", "127.0.0.1", ErrorMessage, "", ""))
        Assert.False(String.IsNullOrEmpty(ErrorMessage))
    End Sub
End Class
