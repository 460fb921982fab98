Imports System.Data.SqlClient
Imports Xunit
Imports SyveNex

Public Class DatabaseLibraryTests
    ''' <summary>
    ''' All tests here share this one connection string.
    ''' </summary>
    Friend Shared ReadOnly Systems As String = General.GetConnectionString("Systems")

    ''' <summary>
    ''' Reads an event back through SystemEvents_GetXml and returns it as a string. The tests
    ''' compare this string whole, so it must hold exactly the elements the procedure returns, and
    ''' it is empty when no event matches.
    ''' </summary>
    Friend Shared Function EventXml(ByVal EventID As Integer) As String
        Dim Proc As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("SystemEvents_GetXml", Systems)
        Proc.AddParameter("EventID", EventID)
        Return Proc.ExecuteXMLReader()
    End Function

    <Fact>
    Public Sub StoredProcResultKinds()
        ' Procedures.Run strips the "dbo." prefix, so this call reaches VAT_GetRate. GetDataSet
        ' and GetDataTable(0) must give the same single Rate row.
        Dim Rate As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("dbo.VAT_GetRate", Systems)
        Rate.AddParameter("Date", New DateTime(2010, 6, 1))
        Assert.Equal(17.5D, CDec(Rate.GetDataSet().Tables(0).Rows(0)("Rate")))
        Assert.Equal(17.5D, CDec(Rate.GetDataTable(0).Rows(0)("Rate")))

        Dim Save As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("SystemEvents_Save", Systems)
        Save.AddParameter("EventID", DbType.Int32, 4, DatabaseLibrary.ParameterDirection.Output)
        Save.AddParameter("EventDetails", "kinds", False, False)
        Save.AddReturnParameter(DbType.Int32)
        ' SaveEvent reports one row affected, and ExecuteNonQuery returns that count. It also
        ' sends the new ID back both as the @EventID output and as the return status, so the two
        ' values checked next agree.
        Assert.Equal(1, Save.ExecuteNonQuery())
        Dim EventID As Integer = CInt(Save.GetParameter("EventID").Value)
        Assert.Equal(EventID, CInt(Save.GetReturnParameter().Value))
        ' Executing again inserts another event; the scalar is its ID.
        Assert.Equal(EventID + 1, CInt(Save.ExecuteScalar()))

        ' Attributes appear in parameter order. EventID was added first, and SaveEvent overwrites
        ' its value in place, so it stays ahead of EventDetails.
        Assert.Equal("<SystemEvent EventID=""" & EventID & """ EventDetails=""kinds"" />", EventXml(EventID))
        ' No event has ID -1, so GetEventXml sends no row and the reader gives an empty string.
        Assert.Equal("", EventXml(-1))
        ' A NULL EventID reads every event back, one element each.
        Dim All As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("SystemEvents_GetXml", Systems)
        All.AddParameter("EventID")
        Dim Events As String = All.ExecuteXMLReader()
        Assert.Contains("<SystemEvent EventID=""" & EventID & """", Events)
        Assert.Contains("<SystemEvent EventID=""" & (EventID + 1) & """", Events)
    End Sub

    <Fact>
    Public Sub TransactionSavesAndReadsBackBeforeCommit()
        Dim Trans As DatabaseLibrary.Transaction = DatabaseLibrary.CreateTransaction(Systems)
        Dim Save As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("SystemEvents_Save", Systems)
        Save.AddParameter("EventID", 0)
        Save.AddParameter("EventDetails", "in transaction", True)
        ' EventID 0 makes SaveEvent insert a new event, and the scalar is the first column of the
        ' ID row it returns.
        Dim EventID As Integer = CInt(Trans.ExecuteScalar(Save))
        ' The same procedure runs again, as does one that already ran on its own with an output.
        Assert.True(CInt(Trans.ExecuteScalar(Save)) > EventID)
        Dim Output As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("SystemEvents_Save", Systems)
        Output.AddParameter("EventID", DbType.Int32, 4, DatabaseLibrary.ParameterDirection.Output)
        Output.ExecuteNonQuery()
        Assert.Equal(1, Trans.ExecuteNonQuery(Output))

        Dim Read As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("SystemEvents_GetXml", Systems)
        Read.AddParameter("EventID", EventID)
        ' The read runs on the same transaction before Commit, so the saved details must already
        ' be visible to it.
        Assert.Contains("EventDetails=""in transaction""", Trans.ExecuteXMLReader(Read))
        Trans.Commit()
    End Sub

    <Fact>
    Public Sub UnknownProcedureRaisesSqlException()
        Dim Proc As DatabaseLibrary.StoredProc = DatabaseLibrary.CreateStoredProcedure("NoSuchProc", Systems)
        ' 2812 is the number the server sends for a procedure it can't find, and it comes through
        ' as SqlException.Number.
        Assert.Equal(2812, Assert.Throws(Of SqlException)(Function() Proc.ExecuteNonQuery()).Number)
    End Sub

    <Fact>
    Public Sub GetFieldValueDefaultsForDBNull()
        Assert.Equal(7, DatabaseLibrary.GetFieldValue(Of Integer)(7, 0))
        Assert.Equal(-1, DatabaseLibrary.GetFieldValue(Of Integer)(DBNull.Value, -1))
        ' A boxed Short is expected to be refused with InvalidCastException rather than widened to
        ' Integer, while DBNull gives the supplied default.
        Assert.Throws(Of InvalidCastException)(Function() DatabaseLibrary.GetFieldValue(Of Integer)(CShort(7), 0))
    End Sub
End Class
