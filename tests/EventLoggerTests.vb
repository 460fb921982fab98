Imports System.Reflection
Imports Xunit
Imports SyveNex

Public Class EventLoggerTests
    <Fact>
    Public Sub SaveInsertsThenUpdatesTheSameEvent()
        Dim SystemEvent As New EventLogger.SystemEvent()
        SystemEvent.SystemID = EventLogger.Systems.Messaging
        SystemEvent.EventTypeID = EventLogger.EventTypes.Warning
        SystemEvent.EventDate = New DateTime(2024, 2, 29, 13, 45, 30)
        SystemEvent.EventDetails = "first"
        ' The first Save inserts a row and stores its new ID in the non-public EventID field,
        ' which is read back here by reflection.
        SystemEvent.Save()
        Dim IDField As FieldInfo = GetType(EventLogger.SystemEvent).GetField("EventID", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim EventID As Integer = CInt(IDField.GetValue(SystemEvent))
        Assert.True(EventID > 0)
        ' With no resolution values set yet, the stored XML must carry no Resolution attributes.
        Assert.DoesNotContain("Resolution", DatabaseLibraryTests.EventXml(EventID))

        SystemEvent.EventDetails = "second"
        SystemEvent.ResolutionTypeID = CType(2, EventLogger.ResolutionTypes)
        SystemEvent.ResolutionNotes = "fixed"
        SystemEvent.ClosedByUserID = 9
        ' A second Save on the same object must update the existing row, not insert another, so
        ' the ID stays the same.
        SystemEvent.Save()
        Assert.Equal(EventID, CInt(IDField.GetValue(SystemEvent)))
        ' The enums are stored as numbers (Messaging as 5, Warning as 2). The date has no
        ' fractional seconds or zone, and the unset ExceptionMessage and StackTrace become empty
        ' attributes.
        Assert.Equal("<SystemEvent EventID=""" & EventID & """ SystemID=""5"" EventTypeID=""2"" EventDate=""2024-02-29T13:45:30"" EventDetails=""second"" ExceptionMessage="""" StackTrace="""" Internal=""false"" ResolutionTypeID=""2"" ResolutionNotes=""fixed"" ClosedByUserID=""9"" />", DatabaseLibraryTests.EventXml(EventID))
    End Sub
End Class
