Imports SyveNex.LogWriter

#Region "Logging Namespace"

''' <summary>
''' The classes in this section are obsolete
''' Use the ErrorDetails and EventDetails classes with LogWriter.LogEvent
''' </summary>
''' <remarks></remarks>

#Region "Logging Classes"

#Region "TrackingExtensions"
<Serializable()> Public Class MessagingEvent
    Inherits LogWriter.EventDetails
    Public MessageId As String
End Class

<Serializable()> Public Class MessagingError
    Inherits LogWriter.ErrorDetails
    Public MessageId As String
End Class
#End Region

#End Region
#End Region
