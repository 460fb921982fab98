' The stored procedures that the SQL Server stand-in answers, on tables held in memory. The access
' list, VAT rates and handsets are loaded at start from the tab-separated files beside the program;
' system events start empty.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Module Procedures
    Private ReadOnly IntType As Byte() = {&H26, 4}
    Private ReadOnly BitType As Byte() = {&H68, 1}
    Private ReadOnly RateType As Byte() = {&H6A, 5, 5, 2}
    Private ReadOnly TextType As Byte() = {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34}

    Private AccessList As String()()
    Private VATRates As String()()
    Private Handsets As String()()
    Private ReadOnly Events As New Dictionary(Of Integer, Dictionary(Of String, Object))

    Private ReadOnly All As New Dictionary(Of String, Func(Of Dictionary(Of String, Parameter), Reply, Integer))(StringComparer.OrdinalIgnoreCase) From {
        {"SystemEvents_Save", AddressOf SaveEvent},
        {"SystemEvents_GetXml", AddressOf GetEventXml},
        {"IPAccessList_CheckIP", AddressOf CheckIP},
        {"VAT_GetRate", AddressOf GetRate},
        {"DSiteHandsetAttributesUAFULL", AddressOf FindHandset}}

    Public Sub Load(ByVal Folder As String)
        AccessList = ReadTable(Path.Combine(Folder, "IPAccessList.tsv"))
        VATRates = ReadTable(Path.Combine(Folder, "VATRates.tsv"))
        Handsets = ReadTable(Path.Combine(Folder, "Handsets.tsv"))
    End Sub

    ''' <summary>
    ''' Rows after the header line, fields split on tabs.
    ''' </summary>
    Private Function ReadTable(ByVal FileName As String) As String()()
        Return File.ReadAllLines(FileName).Skip(1).Where(Function(Line) Line <> "").Select(Function(Line) Line.Split(vbTab(0))).ToArray()
    End Function

    ''' <summary>
    ''' False for an unknown procedure. Names match without regard to case and to a leading "dbo.".
    ''' </summary>
    Public Function Run(ByVal Name As String, ByVal Parameters As List(Of Parameter), ByVal Results As Reply, ByRef Status As Integer) As Boolean
        If Name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then Name = Name.Substring(4)
        If Not All.ContainsKey(Name) Then Return False

        Dim Arguments As New Dictionary(Of String, Parameter)(StringComparer.OrdinalIgnoreCase)
        For Each Param As Parameter In Parameters
            Arguments(Param.Name) = Param
        Next
        Status = All(Name)(Arguments, Results)
        Return True
    End Function

    Private Function Argument(ByVal Arguments As Dictionary(Of String, Parameter), ByVal Name As String) As Object
        If Arguments.ContainsKey(Name) Then Return Arguments(Name).Value
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' EventID 0 (or NULL) inserts a new event with the next ID; another ID replaces that event's
    ''' fields. Returns the ID as a row, as the output @EventID and as the return status.
    ''' </summary>
    Private Function SaveEvent(ByVal Arguments As Dictionary(Of String, Parameter), ByVal Results As Reply) As Integer
        Dim ID As Object = Argument(Arguments, "EventID")
        Dim EventID As Integer = If(ID Is DBNull.Value, 0, CInt(ID))
        Dim Fields As Dictionary(Of String, Object) = Arguments.Values.ToDictionary(Function(Param) Param.Name, Function(Param) Param.Value)

        SyncLock Events
            If EventID = 0 Then
                EventID = If(Events.Count = 0, 0, Events.Keys.Max()) + 1
                Results.Affected(&HC3, 1)
            Else
                Results.Affected(&HC5, 1)
            End If
            Fields("EventID") = EventID
            Events(EventID) = Fields
        End SyncLock

        Results.Rows({"EventID"}, {IntType}, New List(Of Object()) From {New Object() {EventID}})
        If Arguments.ContainsKey("EventID") Then Arguments("EventID").Value = EventID
        Return EventID
    End Function

    ''' <summary>
    ''' The stored event, or every event for a NULL @EventID, as one element a row whose attributes
    ''' are its non-NULL fields; no row for an unknown ID.
    ''' </summary>
    Private Function GetEventXml(ByVal Arguments As Dictionary(Of String, Parameter), ByVal Results As Reply) As Integer
        Dim Rows As New List(Of Object())
        Dim ID As Object = Argument(Arguments, "EventID")
        SyncLock Events
            For Each Fields As Dictionary(Of String, Object) In Events.Where(Function(Entry) ID Is DBNull.Value OrElse Entry.Key = CInt(ID)).Select(Function(Entry) Entry.Value)
                Dim Element As New XElement("SystemEvent", Fields.Where(Function(Field) Field.Value IsNot DBNull.Value).Select(Function(Field) New XAttribute(Field.Key, Field.Value)))
                Rows.Add(New Object() {Element.ToString()})
            Next
        End SyncLock
        Results.Rows({"SystemEvent"}, {TextType}, Rows)
        Return 0
    End Function

    Private Function CheckIP(ByVal Arguments As Dictionary(Of String, Parameter), ByVal Results As Reply) As Integer
        Dim Address As String = CStr(Argument(Arguments, "IPAddress"))
        Dim AccessType As String = CStr(Argument(Arguments, "IPAccessTypeID"))
        Dim Rows As List(Of Object()) = AccessList.Where(Function(Entry) Entry(0) = Address AndAlso Entry(1) = AccessType).Take(1).Select(Function(Entry) New Object() {Entry(2) = "1"}).ToList()
        Results.Rows({"Allowed"}, {BitType}, Rows)
        Return 0
    End Function

    ''' <summary>
    ''' The rate whose start date is the latest on or before @Date.
    ''' </summary>
    Private Function GetRate(ByVal Arguments As Dictionary(Of String, Parameter), ByVal Results As Reply) As Integer
        Dim OnDate As DateTime = CDate(Argument(Arguments, "Date"))
        Dim Rows As List(Of Object()) = VATRates.Where(Function(Rate) DateTime.Parse(Rate(0), CultureInfo.InvariantCulture) <= OnDate).OrderByDescending(Function(Rate) Rate(0)).Take(1).Select(Function(Rate) New Object() {Decimal.Parse(Rate(1), CultureInfo.InvariantCulture)}).ToList()
        Results.Rows({"Rate"}, {RateType}, Rows)
        Return 0
    End Function

    ''' <summary>
    ''' UAShort for a full user agent the handset list holds; "NULL" in the file is a NULL.
    ''' </summary>
    Private Function FindHandset(ByVal Arguments As Dictionary(Of String, Parameter), ByVal Results As Reply) As Integer
        Dim UserAgent As String = CStr(Argument(Arguments, "UAFull"))
        Dim Rows As List(Of Object()) = Handsets.Where(Function(Handset) Handset(0) = UserAgent).Take(1).Select(Function(Handset) New Object() {If(Handset(1) = "NULL", CObj(DBNull.Value), Handset(1))}).ToList()
        Results.Rows({"UAShort"}, {TextType}, Rows)
        Return 0
    End Function
End Module
