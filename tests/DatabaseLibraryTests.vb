Imports Xunit
Imports SyveNex

Public Class DatabaseLibraryTests
    <Fact>
    Public Sub GetFieldValueDefaultsForDBNull()
        Assert.Equal(7, DatabaseLibrary.GetFieldValue(Of Integer)(7, 0))
        Assert.Equal(-1, DatabaseLibrary.GetFieldValue(Of Integer)(DBNull.Value, -1))
        Assert.Throws(Of InvalidCastException)(Function() DatabaseLibrary.GetFieldValue(Of Integer)(CShort(7), 0))
    End Sub
End Class
