' Stand-in for Enterprise Library's SqlDatabase, which no package registry serves: only the members
' that DatabaseLibrary.StoredProc calls. Each Execute opens a SqlConnection from the connection
' string, runs the command on it and closes the connection again.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

Namespace Sql

    Public Class SqlDatabase
        Private ConnectionString As String

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Function GetStoredProcCommand(ByVal storedProcedureName As String) As DbCommand
            Dim Command As New SqlCommand(storedProcedureName)
            Command.CommandType = CommandType.StoredProcedure
            Return Command
        End Function

        Public Sub AddInParameter(ByVal command As DbCommand, ByVal name As String, ByVal dbType As DbType, ByVal value As Object)
            AddParameter(command, name, dbType, ParameterDirection.Input, String.Empty, DataRowVersion.Default, value)
        End Sub

        Public Sub AddOutParameter(ByVal command As DbCommand, ByVal name As String, ByVal dbType As DbType, ByVal size As Integer)
            AddParameter(command, name, dbType, ParameterDirection.Output, String.Empty, DataRowVersion.Default, DBNull.Value)
            command.Parameters(name).Size = size
        End Sub

        Public Sub AddParameter(ByVal command As DbCommand, ByVal name As String, ByVal dbType As DbType, ByVal direction As ParameterDirection, ByVal sourceColumn As String, ByVal sourceVersion As DataRowVersion, ByVal value As Object)
            Dim Parameter As DbParameter = command.CreateParameter()
            ' The name is stored as given, whereas Enterprise Library's SqlDatabase adds a leading
            ' "@" to a name without one; AddOutParameter finds the parameter again by this
            ' unchanged name.
            Parameter.ParameterName = name
            Parameter.DbType = dbType
            Parameter.Direction = direction
            Parameter.SourceColumn = sourceColumn
            Parameter.SourceVersion = sourceVersion
            Parameter.Value = If(value, DBNull.Value)
            command.Parameters.Add(Parameter)
        End Sub

        Public Function ExecuteDataSet(ByVal command As DbCommand) As DataSet
            Dim Result As New DataSet()
            Using Connection As SqlConnection = Open(command)
                Dim Adapter As New SqlDataAdapter(DirectCast(command, SqlCommand))
                Adapter.Fill(Result)
            End Using
            Return Result
        End Function

        Public Function ExecuteNonQuery(ByVal command As DbCommand) As Integer
            Using Connection As SqlConnection = Open(command)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar(ByVal command As DbCommand) As Object
            Using Connection As SqlConnection = Open(command)
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' The XML is read whole before the connection closes; the reader returned reads that copy.
        ''' </summary>
        Public Function ExecuteXmlReader(ByVal command As DbCommand) As XmlReader
            Dim Settings As New XmlWriterSettings()
            Settings.ConformanceLevel = ConformanceLevel.Fragment
            Dim Text As New StringWriter()
            Using Connection As SqlConnection = Open(command)
                Using Reader As XmlReader = DirectCast(command, SqlCommand).ExecuteXmlReader()
                    Using Writer As XmlWriter = XmlWriter.Create(Text, Settings)
                        Reader.Read()
                        Do While Not Reader.EOF
                            Writer.WriteNode(Reader, True)
                        Loop
                    End Using
                End Using
            End Using
            Dim ReaderSettings As New XmlReaderSettings()
            ReaderSettings.ConformanceLevel = ConformanceLevel.Fragment
            Return XmlReader.Create(New StringReader(Text.ToString()), ReaderSettings)
        End Function

        Private Function Open(ByVal command As DbCommand) As SqlConnection
            Dim Connection As New SqlConnection(ConnectionString)
            Connection.Open()
            command.Connection = Connection
            Return Connection
        End Function
    End Class

End Namespace
