Imports System.Messaging
Imports Xunit
Imports SyveNex

Public Class LogWriterTests
    ''' <summary>
    ''' Receives from the configured logging queue until the message whose Summary is given arrives;
    ''' other tests may log to the same queue.
    ''' </summary>
    Private Shared Function Receive(ByVal Summary As String) As LogWriter.EventDetails
        ' The binary formatter turns each body back into the object that was sent, so the result
        ' can be cast to the derived ErrorDetails and MessagingError types.
        Using Queue As New MessageQueue(General.GetConfigurationSetting("LoggingMSMQPath"))
            Queue.Formatter = New BinaryMessageFormatter()
            Do
                ' Receive throws MessageQueueException if nothing arrives within 10 seconds, so a
                ' missing message fails the test instead of hanging. Messages with other summaries
                ' are taken off the queue and dropped.
                Dim Details As LogWriter.EventDetails = CType(Queue.Receive(TimeSpan.FromSeconds(10)).Body, LogWriter.EventDetails)
                If Details.Summary = Summary Then Return Details
            Loop
        End Using
    End Function

    <Fact>
    Public Sub InfoEventIsQueuedWithoutMail()
        Dim Summary As String = "Info " & Guid.NewGuid().ToString()
        Dim Details As New LogWriter.EventDetails()
        Details.Type = LogWriter.EventType.Info
        Details.Summary = Summary
        LogWriter.LogEvent(Details)

        Assert.Equal(LogWriter.EventType.Info, Receive(Summary).Type)
        ' The mailbox is checked only after the event has come off the queue, so logging has
        ' finished by then.
        Assert.Null(EmailLibraryTests.MailContaining(Summary))
    End Sub

    <Fact>
    Public Sub FatalErrorOrAskedNotificationIsMailed()
        Dim Summary As String = "Fatal " & Guid.NewGuid().ToString()
        Dim Fatal As New LogWriter.ErrorDetails()
        Fatal.Type = LogWriter.ErrorType.Fatal
        Fatal.Summary = Summary
        Fatal.StackTrace = "at somewhere"
        ' A Fatal error is expected to be both queued and mailed, with no flag asking for mail.
        LogWriter.LogEvent(Fatal)

        Assert.Equal("at somewhere", CType(Receive(Summary), LogWriter.ErrorDetails).StackTrace)
        Dim Mail As String = EmailLibraryTests.MailContaining(Summary)
        Assert.Contains("Subject: Notification from SyveNex Tests", Mail)
        Assert.Contains("Type - Fatal", Mail)
        Assert.Contains("Summary - " & Summary, Mail)
        ' No description was set, so the mail is expected to show "N/A" for it.
        Assert.Contains("Description - N/A", Mail)

        Dim Asked As String = "Asked " & Guid.NewGuid().ToString()
        Dim Info As New LogWriter.EventDetails()
        Info.Type = LogWriter.EventType.Info
        Info.Summary = Asked
        ' True as the second argument asks for mail even for an Info event, which would otherwise
        ' only be queued.
        LogWriter.LogEvent(Info, True)
        Assert.Contains("Type - Info", EmailLibraryTests.MailContaining(Asked))
    End Sub

    <Fact>
    Public Sub FailedSendIsMailedNotThrown()
        Dim Name As String = Guid.NewGuid().ToString()
        Dim Details As New LogWriter.EventDetails()
        Details.Type = LogWriter.EventType.Info
        Details.Summary = "Unsent " & Name
        ' The broker refuses a queue name of over 255 characters when the message is sent.
        LogWriter.LogEvent(Details, False, True, ".\private$\" & Name & New String("q"c, 300))
        ' The failed send must be reported by mail while LogEvent returns normally. The GUID in
        ' the queue name makes that mail findable.
        Assert.Contains("Error sending to the message queue", EmailLibraryTests.MailContaining(Name))
    End Sub

    <Fact>
    Public Sub MessagingErrorKeepsItsMessageId()
        Dim Summary As String = "Messaging " & Guid.NewGuid().ToString()
        Dim Details As New MessagingError()
        Details.Type = LogWriter.ErrorType.Error
        Details.Summary = Summary
        Details.MessageId = "MSG-42"
        LogWriter.LogEvent(Details)

        ' The MessageId set on the derived type must survive the trip through the queue.
        Assert.Equal("MSG-42", CType(Receive(Summary), MessagingError).MessageId)
    End Sub
End Class
