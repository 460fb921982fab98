Imports System.Messaging
Imports System.Reflection
Imports SyveNex.General
Imports System.Net.Mail

Public Class LogWriter

    ''' <summary>
    ''' LogType is used internally, as it determines the level of logging triggered by the log
    ''' Your application should use the subclass ErrorType or EventType
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum LogType
        Debug = 10
        Info = 11
        Warn = 12
        Trace = 13
        Fatal = 30
        [Error] = 31
    End Enum

    ''' <summary>
    ''' EventType is used to specifiy those items that are "Events"
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> Public Enum EventType

        Debug = LogWriter.LogType.Debug
        Info = LogWriter.LogType.Info
        Warn = LogWriter.LogType.Warn
        Trace = LogWriter.LogType.Trace
    End Enum
  
    ''' <summary>
    ''' ErrorType is used to specifiy those items that are "Errors/Exceptions"
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> Public Enum ErrorType
        Fatal = LogWriter.LogType.Fatal
        [Error] = LogWriter.LogType.[Error]
    End Enum

    ''' <summary>
    ''' The main output, a LogEvent will write to the message queue specified in the config with
    ''' notifications enabled if an appropriate event/error has been logged
    ''' </summary>
    ''' <param name="LogDetails"></param>
    ''' <remarks></remarks>
    Shared Sub LogEvent(ByRef LogDetails As EventDetails, Optional ByVal SendNotification As Boolean = False, Optional ByVal SendFailureNotification As Boolean = True, Optional ByVal MessageQueuePath As String = Nothing)

        Dim logQueue As MessageQueue
        Dim msg As Message
        Dim detailsType As Type
        Dim eventTypeField As FieldInfo

        ' Load the queue path from Web.Config if not given in method parameter
        If MessageQueuePath Is Nothing Then MessageQueuePath = GetConfigurationSetting("LoggingMSMQPath")

        ' Message queue path is still null?!
        If Not MessageQueuePath Is Nothing Then
            logQueue = Nothing
            Try

                ' First of all, if we have to create the new queue, then lets work on it..
                If Not MessageQueue.Exists(MessageQueuePath) Then
                    logQueue = MessageQueue.Create(MessageQueuePath)
                Else
                    ' Create message queue object
                    logQueue = New MessageQueue(MessageQueuePath)
                End If

            Catch ex As ArgumentException
                If SendFailureNotification Then
                    Dim Notification As String = GetConfigurationSetting("NotificationAddresses")
                    If Not Notification Is Nothing Then
                        Dim MsgQueueAccessError As New LogWriter.ErrorDetails
                        MsgQueueAccessError.Type = ErrorType.Error
                        MsgQueueAccessError.Summary = "Error accessing or creating the message queue"
                        MsgQueueAccessError.Description = "The path """ & MessageQueuePath & """ is invalid when trying to create or access a message queue"
                        MsgQueueAccessError.ComponentName = "Log Writer"
                        MsgQueueAccessError.StackTrace = ex.Message & ex.StackTrace

                        EmailNotification(MsgQueueAccessError, Notification)
                    End If
                End If
                logQueue = Nothing

            Catch ex As System.Messaging.MessageQueueException
                If SendFailureNotification Then
                    Dim Notification As String = GetConfigurationSetting("NotificationAddresses")
                    If Not Notification Is Nothing Then
                        Dim MsgQueueAccessError As New LogWriter.ErrorDetails
                        MsgQueueAccessError.Type = ErrorType.Error
                        MsgQueueAccessError.Summary = "Error accessing or creating the message queue"
                        MsgQueueAccessError.Description = "There was an error accessing or creating the message queue at '" & MessageQueuePath & "'"
                        MsgQueueAccessError.ComponentName = "LogWriter"
                        MsgQueueAccessError.StackTrace = ex.Message & ex.StackTrace

                        EmailNotification(MsgQueueAccessError, Notification)
                    End If
                End If
                logQueue = Nothing
            End Try

            If Not logQueue Is Nothing Then

                ' Create plain text message
                msg = New Message(LogDetails, New BinaryMessageFormatter)
                msg.Recoverable = True ' make the messages recoverable

                ' Send message to queue; a failure is notified like one opening the queue, and the
                ' queue is closed either way
                Try
                    logQueue.Send(msg, "LogDetails_" & Now.ToFileTime.ToString)
                Catch ex As Exception
                    If SendFailureNotification Then
                        Dim Notification As String = GetConfigurationSetting("NotificationAddresses")
                        If Not Notification Is Nothing Then
                            Dim MsgQueueSendError As New LogWriter.ErrorDetails
                            MsgQueueSendError.Type = ErrorType.Error
                            MsgQueueSendError.Summary = "Error sending to the message queue"
                            MsgQueueSendError.Description = "There was an error sending to the message queue at '" & MessageQueuePath & "'"
                            MsgQueueSendError.ComponentName = "LogWriter"
                            MsgQueueSendError.StackTrace = ex.Message & ex.StackTrace

                            EmailNotification(MsgQueueSendError, Notification)
                        End If
                    End If
                Finally
                    logQueue.Close()
                End Try
                logQueue = Nothing
            End If
        End If

        ' Read the object that is being passed in and using reflection to find the Severity Type Property
        detailsType = LogDetails.GetType()
        eventTypeField = detailsType.GetField("Type")

        If SendNotification Or eventTypeField.GetValue(LogDetails) = ErrorType.Fatal Then

            Dim NotificationAddresses As String = GetConfigurationSetting("NotificationAddresses")
            If Not NotificationAddresses Is Nothing Then

                EmailNotification(LogDetails, NotificationAddresses)

            End If
        End If

        LogDetails = Nothing
    End Sub

    Private Shared Sub EmailNotification(ByVal LogDetails As EventDetails, ByVal NotificationAddresses As String)

        ' Send Email
        Dim AllEventDetails As String = ""
        Dim oMailMessage As MailMessage
        Dim MailClient As SmtpClient = Nothing
        Dim SmtpServer As String
        Dim messageSender As String
        Dim detailsType As Type
        Dim fields() As FieldInfo
        Dim fieldValue As Object
        Dim fieldItem As FieldInfo

        If Not NotificationAddresses Is Nothing AndAlso NotificationAddresses <> "" Then

            oMailMessage = New MailMessage()
            Try
                oMailMessage.To.Add(NotificationAddresses)
            Catch ex As FormatException
                oMailMessage = Nothing
            End Try

            If Not oMailMessage Is Nothing Then
                ' Defensive coding - Exit with no exception if no addressess
                ' Get Sender Email Address
                messageSender = GetConfigurationSetting("messageSender")
                If messageSender Is Nothing Then messageSender = "logwriter@notifications.example"
                oMailMessage.From = New MailAddress(messageSender, IIf(Not GetConfigurationSetting("SystemName") Is Nothing, GetConfigurationSetting("SystemName"), "Log Writer"))
                oMailMessage.Subject = "Notification from " & IIf(Not GetConfigurationSetting("SystemName") Is Nothing, GetConfigurationSetting("SystemName"), "an VELLENO system")

                ' Reflect onto the message object so that each property and field can be extracted as text and appended to the log message
                oMailMessage.Body = ""

                detailsType = LogDetails.GetType()
                fields = detailsType.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public)
                fieldValue = Nothing
                fieldItem = detailsType.GetField("Type")

                AllEventDetails = AllEventDetails & fieldItem.Name & " - " & fieldItem.GetValue(LogDetails).ToString & vbCrLf

                For Each fieldItem In fields
                    If fieldItem.Name.ToUpper <> "TYPE" Then

                        fieldValue = fieldItem.GetValue(LogDetails)
                        AllEventDetails = AllEventDetails & fieldItem.Name & " - "
                        If Not fieldValue Is Nothing Then
                            AllEventDetails = AllEventDetails & fieldValue.ToString
                        Else
                            AllEventDetails = AllEventDetails & "N/A"
                        End If

                        AllEventDetails = AllEventDetails & vbCrLf

                    End If
                Next

                oMailMessage.Body = AllEventDetails

                ' Send the mail message
                SmtpServer = GetConfigurationSetting("SmtpServer")

                If Not SmtpServer Is Nothing Then

                    Try

                        MailClient = New SmtpClient(SmtpServer)
                        MailClient.Send(oMailMessage)

                    Catch smtpError As SmtpException

                        Dim FailedToSendNotification As New ErrorDetails
                        FailedToSendNotification.Type = ErrorType.Error
                        FailedToSendNotification.Summary = "Error sending notification email"
                        FailedToSendNotification.Description = "There was an error connecting to the Smtp server '" & SmtpServer & "' to send the message '" & oMailMessage.Body & "'"
                        FailedToSendNotification.ComponentName = LogDetails.ComponentName
                        FailedToSendNotification.StackTrace = smtpError.Message & smtpError.StackTrace
                        LogWriter.LogEvent(FailedToSendNotification, False, False)
                    End Try
                End If
            End If

            ' Disposing releases the connection and the message's resources
            If Not MailClient Is Nothing Then MailClient.Dispose()
            If Not oMailMessage Is Nothing Then oMailMessage.Dispose()
            MailClient = Nothing
            oMailMessage = Nothing
        End If
    End Sub

    <Serializable()> Public Class EventDetails
        Public Type As EventType
        Public Summary As String
        Public Description As String
        Public ComponentName As String = Nothing
        Protected Timestamp As DateTime = Now
        Protected IPAddress As String = SyveNex.General.GetLocalIPAddress

        Public ReadOnly Property EventTime() As DateTime
            Get
                Return Timestamp
            End Get
        End Property

        Public ReadOnly Property LocalIP() As String
            Get
                Return IPAddress
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The ErrorDetails Subclass will only accept the ErrorTypes from the Parent LogType enumeration
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> Public Class ErrorDetails
        Inherits EventDetails
        Public Shadows Type As ErrorType
        Public StackTrace As String
    End Class

End Class
