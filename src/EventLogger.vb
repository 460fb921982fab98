' Defines serializable enumerations for systems, event types and resolution types, and a
' SystemEvent record that persists itself. Save reads the "Systems" connection string and sends
' the event's fields to the SystemEvents_Save stored procedure. It writes the scalar result back
' into the private EventID, so a later Save on the same object passes that returned ID instead of
' 0.
Imports SyveNex.DatabaseLibrary
Imports System.Configuration
Public Class EventLogger
    <Serializable()> _
    Public Enum Systems
        IOD = 2
        MobilePayments = 3
        iVIEW = 4
        Messaging = 5
        QA = 6
        Storefronts = 7
        PlayGames = 8
        TwoFourSevenSport = 9
        GameZone = 10
        TwoFourSevenSportEE = 11
        GamesAddOn = 12
    End Enum

    <Serializable()> _
    Public Enum EventTypes
        Exception = 1
        Warning = 2
        Failure = 3
        Info = 4
    End Enum

    <Serializable()> _
    Public Enum ResolutionTypes
        ''' <summary>
        ''' Zero doubles as "no resolution": Save then leaves out all three resolution parameters.
        ''' </summary>
        [Nothing] = 0
    End Enum
    <Serializable()> _
    Public Class SystemEvent
        ''' <summary>
        ''' Starts at 0 for a new event and is replaced by the value the stored procedure returns.
        ''' </summary>
        Private EventID As Integer = 0
        Public SystemID As Systems
        Public EventTypeID As EventTypes
        Public EventDate As Date
        Public EventDetails As String
        Public ExceptionMessage As String = ""
        Public StackTrace As String = ""
        Public [Internal] As Boolean
        Public ResolutionTypeID As ResolutionTypes
        Public ResolutionNotes As String
        Public ClosedByUserID As Integer
        Sub Save()
            Dim sp As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("SystemEvents_Save", System.Configuration.ConfigurationManager.ConnectionStrings("Systems").ConnectionString, 30)
            sp.AddParameter("EventID", EventID, ParameterDirection.Input)
            sp.AddParameter("SystemID", CInt(SystemID), ParameterDirection.Input)
            sp.AddParameter("EventTypeID", CInt(EventTypeID), ParameterDirection.Input)
            sp.AddParameter("EventDate", EventDate, ParameterDirection.Input)
            sp.AddParameter("EventDetails", EventDetails, False, False, ParameterDirection.Input)
            sp.AddParameter("ExceptionMessage", ExceptionMessage, False, False, ParameterDirection.Input)
            sp.AddParameter("StackTrace", StackTrace, False, False, ParameterDirection.Input)
            sp.AddParameter("Internal", [Internal], ParameterDirection.Input)
            ' A default SystemEvent has ResolutionTypeID 0, so it is saved without
            ' ResolutionTypeID, ResolutionNotes or ClosedByUserID.
            If ResolutionTypeID <> ResolutionTypes.[Nothing] Then
                sp.AddParameter("ResolutionTypeID", CInt(ResolutionTypeID), ParameterDirection.Input)
                sp.AddParameter("ResolutionNotes", ResolutionNotes, False, False, ParameterDirection.Input)
                sp.AddParameter("ClosedByUserID", ClosedByUserID, ParameterDirection.Input)
            End If
            ' CInt throws if the procedure returns no value, leaving EventID unchanged.
            EventID = CInt(sp.ExecuteScalar())
        End Sub
    End Class
End Class
