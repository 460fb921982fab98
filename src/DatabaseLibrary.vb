''' <summary>
''' Wraps SQL Server stored-procedure calls. A StoredProc collects named parameters in a dictionary,
''' and each Exec method builds a fresh command from them, runs it through an Enterprise Library
''' SqlDatabase, and then copies output and return values back into the dictionary in a Finally
''' block. A Transaction opens one SqlConnection and SqlTransaction and runs StoredProc objects on
''' it, building each command from cloned parameters and writing results back the same way. Callers
''' add parameters, execute, then read GetParameter or GetReturnParameter. The shared factories
''' create both types, and GetFieldValue turns DBNull fields into a caller-supplied default.
''' </summary>
Public Class DatabaseLibrary
    ''' <summary>
    ''' StoredProc's constructor is Friend, so code outside this assembly gets instances here;
    ''' Timeout is in seconds and becomes the command timeout at every execution.
    ''' </summary>
    Public Shared Function CreateStoredProcedure(ByVal StoredProcedureName As String, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = 30) As StoredProc
        Dim Proc As StoredProc = Nothing

        Proc = New StoredProc(StoredProcedureName, ConnectionString, Timeout)

        Return Proc
    End Function

    ''' <summary>
    ''' The connection is opened and the transaction begun inside the Transaction constructor, so a
    ''' bad connection string or an unreachable server throws here rather than at the first proc.
    ''' </summary>
    Public Shared Function CreateTransaction(ByVal ConnectionString As String, Optional ByVal Timeout As Integer = 30) As Transaction
        Dim Trans As Transaction
        Trans = New Transaction(ConnectionString, Timeout)
        Return Trans
    End Function

    ''' <summary>
    ''' Holds a procedure name and its parameters between calls; the command and database exist only
    ''' between InitializeProcedure and UninitializeProcedure, so one instance can be executed
    ''' repeatedly, each run rebuilding the command from the dictionary.
    ''' </summary>
    Public Class StoredProc
#Region "Member Variables"
        Protected ConnectionString As String
        ''' <summary>
        ''' Created anew by each InitializeProcedure and set back to Nothing by
        ''' UninitializeProcedure.
        ''' </summary>
        Protected Database As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        ''' <summary>
        ''' These members are Friend so that Transaction can build and clear a command from the same
        ''' state that StoredProc uses.
        ''' </summary>
        Friend ProcedureName As String
        Friend Command As System.Data.Common.DbCommand
        ''' <summary>
        ''' Keyed by ParameterName exactly as given, with the default case-sensitive comparison, so
        ''' GetParameter must use the same spelling.
        ''' </summary>
        Friend Parameters As Collections.Generic.Dictionary(Of String, System.Data.Common.DbParameter)
        Friend CommandTimeout As Integer
#End Region

        Friend Sub New(ByVal ProcedureName As String, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = 30)
            Me.ConnectionString = ConnectionString
            Me.ProcedureName = ProcedureName
            Me.CommandTimeout = Timeout

            ' The dictionary must exist before any AddParameter call, because AddParameter adds
            ' straight into it.
            Me.Parameters = New System.Collections.Generic.Dictionary(Of String, System.Data.Common.DbParameter)
        End Sub

        ''' <summary>
        ''' Leaves every field unset; InitializeProcedure checks Parameters for Nothing, so such an
        ''' instance can still execute with no parameters.
        ''' </summary>
        Friend Sub New()

        End Sub


#Region "Exec Methods"
        Public Overridable Function GetDataSet() As DataSet
            Dim dataSet As DataSet = Nothing
            Try
                ' The base InitializeProcedure returns True or throws, so its exceptions skip
                ' straight to the Finally.
                If Me.InitializeProcedure Then

                    dataSet = Database.ExecuteDataSet(Me.Command)

                End If
            Catch SqlEx As System.Data.SqlClient.SqlException
                dataSet = Nothing
                Throw
            Finally

                ' Runs on success and on failure alike, so output and return values are copied
                ' back and the command is dropped even when the procedure raised an error.
                Me.UninitializeProcedure()

            End Try

            Return dataSet
        End Function

        ''' <summary>
        ''' TableIndex is zero-based into the DataSet's tables; for example, a proc with two SELECTs
        ''' gives tables 0 and 1. An index past the last table throws from Tables, and the Finally
        ''' still clears the command.
        ''' </summary>
        Public Overridable Function GetDataTable(ByVal TableIndex As Integer) As DataTable
            Dim dataTable As DataTable = Nothing
            Try
                If Me.InitializeProcedure Then

                    dataTable = Database.ExecuteDataSet(Me.Command).Tables(TableIndex)

                End If
            Catch SqlEx As System.Data.SqlClient.SqlException
                dataTable = Nothing
                Throw
            Finally

                Me.UninitializeProcedure()

            End Try

            Return dataTable
        End Function

        Public Overridable Function ExecuteNonQuery() As Integer
            ' On success this holds the server's count of affected rows; a proc that uses SET
            ' NOCOUNT ON reports -1, the same value as this default.
            Dim Result As Integer = -1
            Try
                If Me.InitializeProcedure Then

                    Result = Database.ExecuteNonQuery(Me.Command)

                End If
            Catch SqlEx As System.Data.SqlClient.SqlException
                Result = -1
                Throw
            Finally

                Me.UninitializeProcedure()

            End Try

            Return Result
        End Function

        Public Overridable Function ExecuteScalar() As String
            Dim Result As String = Nothing
            Try
                If Me.InitializeProcedure Then

                    ' A result with no rows makes ExecuteScalar return Nothing, and ToString on it
                    ' raises the NullReferenceException caught below, giving Nothing. A NULL first
                    ' value comes back as DBNull, whose ToString gives an empty string.
                    Result = Database.ExecuteScalar(Me.Command).ToString

                End If
            Catch NullEx As System.NullReferenceException
                Result = Nothing
            Catch SqlEx As System.Data.SqlClient.SqlException
                Result = Nothing
                Throw
            Finally

                Me.UninitializeProcedure()

            End Try

            Return Result
        End Function

        Public Overridable Function ExecuteXMLReader() As String
            Dim MyXMLReader As System.Xml.XmlReader = Nothing
            Dim Result As String = ""
            Try
                If Me.InitializeProcedure Then
                    MyXMLReader = Me.Database.ExecuteXmlReader(Me.Command)

                    ' ReadOuterXml moves on to the next element itself, so every element is joined,
                    ' as the Transaction version joins all rows.
                    MyXMLReader.Read()
                    Do While Not MyXMLReader.EOF
                        Result = Result & MyXMLReader.ReadOuterXml
                    Loop

                    ' Setting the variable to Nothing keeps the Finally from closing this reader a
                    ' second time.
                    MyXMLReader.Close()
                    MyXMLReader = Nothing
                End If
            Catch ex As NullReferenceException
                Result = ""
            Catch SqlEx As System.Data.SqlClient.SqlException
                Result = ""
                Throw
            Finally

                ' The reader leaves the command's connection open, so both are closed here, also
                ' after an error.
                If Not MyXMLReader Is Nothing Then MyXMLReader.Close()
                If Not Me.Command Is Nothing AndAlso Not Me.Command.Connection Is Nothing Then Me.Command.Connection.Close()
                Me.UninitializeProcedure()

            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Builds a new SqlDatabase and stored-procedure command on every call, then copies each
        ''' dictionary entry onto the command through the Enterprise Library Add methods, so values
        ''' changed in the dictionary between runs are picked up.
        ''' </summary>
        Protected Overridable Function InitializeProcedure() As Boolean
            Dim Result As Boolean = False


            Me.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Me.ConnectionString)

            Command = Me.Database.GetStoredProcCommand(Me.ProcedureName)
            Command.CommandType = CommandType.StoredProcedure

            Command.CommandTimeout = Me.CommandTimeout

            If Not Me.Parameters Is Nothing Then

                For Each Param As System.Data.Common.DbParameter In Me.Parameters.Values

                    ' Output parameters keep their DbType and Size, and return values get only
                    ' name, type and direction. Any other direction is added as an input with its
                    ' current value, and its Size is not passed on.
                    If Param.Direction = System.Data.ParameterDirection.Output Or Param.Direction = System.Data.ParameterDirection.ReturnValue Then
                        If Param.Direction = System.Data.ParameterDirection.Output Then
                            Me.Database.AddOutParameter(Me.Command, Param.ParameterName, Param.DbType, Param.Size)
                        Else
                            Me.Database.AddParameter(Me.Command, Param.ParameterName, Param.DbType, Param.Direction, String.Empty, DataRowVersion.Default, Nothing)
                        End If
                    Else
                        Me.Database.AddInParameter(Me.Command, Param.ParameterName, Param.DbType, Param.Value)
                    End If
                Next
            End If
            Result = True

            Return Result
        End Function

        ''' <summary>
        ''' Must follow every execution: it reads back output values and sets Command and Database
        ''' to Nothing, so the next run rebuilds them.
        ''' </summary>
        Protected Overridable Sub UninitializeProcedure()
            If Not (Me.Command Is Nothing) Then

                'Store the values from all the output and return parameters.
                Dim DBParam As System.Data.Common.DbParameter
                For Each DBParam In Me.Command.Parameters

                    ' Input parameters are left alone. For the rest, if neither the name nor the
                    ' name with "@" removed is a key, the assignment below adds a new entry
                    ' instead of throwing.
                    If DBParam.Direction <> System.Data.ParameterDirection.Input Then

                        ' The dictionary entry is replaced with the command's parameter, which
                        ' holds the value the server set. The key is the name as it was added, with
                        ' or without "@".
                        Me.Parameters.Item(If(Me.Parameters.ContainsKey(DBParam.ParameterName), DBParam.ParameterName, Replace(DBParam.ParameterName, "@", ""))) = DBParam

                    End If

                Next


                Me.Command = Nothing
            End If
            Me.Database = Nothing
        End Sub


#End Region

#Region "Add Parameter"

        ''' <summary>
        ''' Suited to parameters whose value comes back from the server, because the value starts as
        ''' DBNull. Example: AddParameter("Total", DbType.Int32, 4, ParameterDirection.Output), then
        ''' ExecuteNonQuery, then GetParameter("Total").Value holds what the procedure set. The
        ''' defaults give a 50-character String.
        ''' </summary>
        Public Function AddParameter(ByVal ParameterName As String, Optional ByVal Type As System.Data.DbType = DbType.String, Optional ByVal Size As Integer = 50, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = DBNull.Value
            Param.DbType = Type
            Param.Size = Size
            ' Assigns this library's enum to the System.Data one; Input = 1 and Output = 2 match
            ' the System.Data.ParameterDirection values, so the conversion keeps the meaning.
            Param.Direction = Direction

            Result = Me.AddParameter(Param)

            Return Result
        End Function

        ''' <summary>
        ''' Picks the DbType from two flags: Unicode with fixed length gives StringFixedLength,
        ''' Unicode alone gives String, fixed length alone gives AnsiStringFixedLength, and neither
        ''' gives AnsiString. No Size is set here, and a Nothing value becomes DBNull in the shared
        ''' AddParameter.
        ''' </summary>
        Public Function AddParameter(ByVal ParameterName As String, ByVal ParameterValue As String, Optional ByVal UseUnicode As Boolean = False, Optional ByVal UseFixedLength As Boolean = False, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = ParameterValue
            Param.Direction = Direction

            If UseUnicode Then
                If UseFixedLength Then
                    Param.DbType = DbType.StringFixedLength
                Else
                    Param.DbType = DbType.String
                End If
            Else
                If UseFixedLength Then
                    Param.DbType = DbType.AnsiStringFixedLength
                Else
                    Param.DbType = DbType.AnsiString
                End If
            End If

            Result = Me.AddParameter(Param)

            Return Result
        End Function

        ''' <summary>
        ''' The typed overloads differ only in the value type and the fixed DbType they set;
        ''' overload resolution picks one by the argument's type, so 5 goes to the Int32 version and
        ''' 5D to this Decimal one.
        ''' </summary>
        Public Function AddParameter(ByVal ParameterName As String, ByVal ParameterValue As Decimal, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = ParameterValue
            Param.DbType = DbType.Decimal
            Param.Direction = Direction

            Result = Me.AddParameter(Param)

            Return Result
        End Function

        Public Function AddParameter(ByVal ParameterName As String, ByVal ParameterValue As Int16, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = ParameterValue
            Param.DbType = DbType.Int16
            Param.Direction = Direction

            Result = Me.AddParameter(Param)

            Return Result
        End Function

        Public Function AddParameter(ByVal ParameterName As String, ByVal ParameterValue As Int32, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = ParameterValue
            Param.DbType = DbType.Int32
            Param.Direction = Direction

            Result = Me.AddParameter(Param)

            Return Result
        End Function

        Public Function AddParameter(ByVal ParameterName As String, ByVal ParameterValue As Int64, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = ParameterValue
            Param.DbType = DbType.Int64
            Param.Direction = Direction

            Result = Me.AddParameter(Param)

            Return Result
        End Function

        Public Function AddParameter(ByVal ParameterName As String, ByVal ParameterValue As Guid, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = ParameterValue
            Param.DbType = DbType.Guid
            Param.Direction = Direction

            Result = Me.AddParameter(Param)

            Return Result
        End Function

        Public Function AddParameter(ByVal ParameterName As String, ByVal ParameterValue As DateTime, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = ParameterValue
            Param.DbType = DbType.DateTime
            Param.Direction = Direction

            Result = Me.AddParameter(Param)

            Return Result
        End Function

        Public Function AddParameter(ByVal ParameterName As String, ByVal ParameterValue As Boolean, Optional ByVal Direction As SyveNex.DatabaseLibrary.ParameterDirection = ParameterDirection.Input) As Boolean
            Dim Result As Boolean = False

            Dim Param As System.Data.Common.DbParameter

            Param = New System.Data.SqlClient.SqlParameter()

            Param.ParameterName = ParameterName
            Param.Value = ParameterValue
            Param.DbType = DbType.Boolean
            Param.Direction = Direction

            Result = Me.AddParameter(Param)

            Return Result
        End Function


        ''' <summary>
        ''' Every overload ends here. A Nothing value becomes DBNull, so the server receives SQL
        ''' NULL. Dictionary.Add throws ArgumentException when the name is already present, so each
        ''' name can be added once per instance. Returns True whenever nothing is thrown.
        ''' </summary>
        Public Function AddParameter(ByVal Parameter As System.Data.Common.DbParameter) As Boolean
            Dim Result As Boolean = False

            If Parameter.Value Is Nothing Then
                Parameter.Value = DBNull.Value
            End If

            Me.Parameters.Add(Parameter.ParameterName, Parameter)
            Result = True

            Return Result
        End Function

        Public Function AddReturnParameter(Optional ByVal Type As System.Data.DbType = System.Data.DbType.String) As Boolean
            Dim Result As Boolean = False
            Dim ReturnParam As System.Data.Common.DbParameter
            ReturnParam = New System.Data.SqlClient.SqlParameter()

            ' GetReturnParameter looks up this exact key, and the "@"-stripping write-back in
            ' UninitializeProcedure stores the server's return value under it.
            ReturnParam.ParameterName = "Return"
            ReturnParam.Value = System.DBNull.Value
            ReturnParam.DbType = Type
            ReturnParam.Direction = System.Data.ParameterDirection.ReturnValue

            Result = Me.AddParameter(ReturnParam)

            Return Result
        End Function

        ''' <summary>
        ''' Returns Nothing for a name that was never added, instead of throwing; after a run,
        ''' output and return entries hold the server's values.
        ''' </summary>
        Public Function GetParameter(ByVal ParameterName As String) As System.Data.Common.DbParameter
            Dim Result As System.Data.Common.DbParameter = Nothing

            If Me.Parameters.ContainsKey(ParameterName) Then
                Result = Me.Parameters.Item(ParameterName)
            End If

            Return Result
        End Function

        Public Function GetReturnParameter() As System.Data.Common.DbParameter
            Dim Result As System.Data.Common.DbParameter = Nothing

            Result = Me.GetParameter("Return")

            Return Result
        End Function

#End Region
    End Class

    ''' <summary>
    ''' Carries a procedure name and the returned and expected table counts; both counts are -1 when
    ''' the caller does not supply them.
    ''' </summary>
    Public Class InvalidStoredProcResultException
        Inherits System.Exception

        Sub New()

        End Sub

        Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Sub New(ByVal Message As String, ByVal inner As Exception)
            MyBase.New(Message, inner)
        End Sub

        Sub New(ByVal Message As String, ByVal StoredProcName As String, Optional ByVal NumberOfTablesReturned As Integer = -1, Optional ByVal NumberOfTablesExpected As Integer = -1)
            MyBase.New(Message)
            Me.StoredProcName = StoredProcName
            Me.NumberOfTablesReturned = NumberOfTablesReturned
            Me.NumberOfTablesExpected = NumberOfTablesExpected
        End Sub

        Protected NumberOfTablesExpected As Integer
        Protected NumberOfTablesReturned As Integer
        Protected StoredProcName As String

        Public ReadOnly Property ProcedureName() As String
            Get
                Return Me.StoredProcName
            End Get
        End Property

        Public ReadOnly Property ExpectedNumberOfTables() As Integer
            Get
                Return Me.NumberOfTablesExpected
            End Get
        End Property

        Public ReadOnly Property ReturnedNumberOfTables() As Integer
            Get
                Return Me.NumberOfTablesReturned
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds the two directions that callers can request through the typed AddParameter overloads;
    ''' return values go through AddReturnParameter instead.
    ''' </summary>
    Public Enum ParameterDirection
        Input = 1
        Output = 2
    End Enum

    ''' <summary>
    ''' Keeps one open connection and transaction for its whole life, and every proc passed in runs
    ''' on that connection inside the transaction. Commit both commits and closes the connection, so
    ''' later calls have no open connection to use.
    ''' </summary>
    Public Class Transaction
        Protected Connection As System.Data.SqlClient.SqlConnection
        Protected Trans As System.Data.SqlClient.SqlTransaction

#Region "Constructor/Destructor"


        Friend Sub New(ByVal ConnectionString As String, Optional ByVal CommandTimeout As Integer = 30)
            Connection = New System.Data.SqlClient.SqlConnection(ConnectionString)
            Connection.Open()

            Trans = Connection.BeginTransaction
        End Sub

#End Region

#Region "Transaction/Database Management Methods"

        Public Sub Commit()
            Trans.Commit()
            Connection.Close()
        End Sub

        ''' <summary>
        ''' Unlike the StoredProc version, this builds the command from the shared connection and
        ''' binds it to the transaction, so procs run here see each other's uncommitted changes.
        ''' </summary>
        Protected Function InitializeProcedure(ByVal proc As StoredProc) As Boolean
            Dim Result As Boolean = False

            proc.Command = Connection.CreateCommand()
            proc.Command.CommandType = CommandType.StoredProcedure
            proc.Command.CommandText = proc.ProcedureName
            proc.Command.CommandTimeout = proc.CommandTimeout
            proc.Command.Transaction = Trans

            If Not proc.Parameters Is Nothing Then

                For Each Param As System.Data.Common.DbParameter In proc.Parameters.Values

                    ' Copies of the proc's parameter objects are added, with the direction, type,
                    ' size and value set by AddParameter; a parameter can belong to one command
                    ' only, so the same proc can run again.
                    proc.Command.Parameters.Add(CType(Param, ICloneable).Clone())

                Next
            End If

            Result = True

            Return Result
        End Function


        ''' <summary>
        ''' Leaves the connection and transaction untouched, so they stay open for the next proc in
        ''' the same transaction.
        ''' </summary>
        Protected Sub UninitializeProcedure(ByVal proc As StoredProc)
            If Not (proc.Command) Is Nothing Then

                'Store the values from all the output and return parameters.
                Dim DBParam As System.Data.Common.DbParameter
                For Each DBParam In proc.Command.Parameters

                    If DBParam.Direction <> System.Data.ParameterDirection.Input Then

                        ' Same write-back as in StoredProc, under the key the name was added with.
                        proc.Parameters.Item(If(proc.Parameters.ContainsKey(DBParam.ParameterName), DBParam.ParameterName, Replace(DBParam.ParameterName, "@", ""))) = DBParam

                    End If

                Next

                proc.Command = Nothing
            End If
        End Sub

#End Region

#Region "Stored Proc Execution Methods"

        ''' <summary>
        ''' Every result set becomes a table in the DataSet. Fill leaves an already-open connection
        ''' open, so the shared connection and transaction stay usable after this call.
        ''' </summary>
        Public Function GetDataSet(ByVal proc As StoredProc) As DataSet
            Dim DataAdapter As System.Data.Common.DbDataAdapter
            Dim dataSet As DataSet = New DataSet()

            Dim Prov As System.Data.SqlClient.SqlClientFactory

            Prov = System.Data.SqlClient.SqlClientFactory.Instance

            Try
                If Me.InitializeProcedure(proc) Then


                    DataAdapter = Prov.CreateDataAdapter()

                    DataAdapter.SelectCommand = proc.Command
                    DataAdapter.Fill(dataSet)
                End If
            Catch SqlEx As System.Data.SqlClient.SqlException
                dataSet = Nothing
                Throw
            Finally

                Me.UninitializeProcedure(proc)

            End Try

            Return dataSet
        End Function

        ''' <summary>
        ''' Fills a whole DataSet and returns one zero-based table; an out-of-range TableIndex
        ''' throws after Fill, and the Finally still writes back outputs.
        ''' </summary>
        Public Function GetDataTable(ByVal proc As StoredProc, ByVal TableIndex As Integer) As DataTable
            Dim DataAdapter As System.Data.Common.DbDataAdapter
            Dim dataSet As DataSet = New DataSet()
            Dim dataTable As DataTable = Nothing

            Dim Prov As System.Data.SqlClient.SqlClientFactory

            Prov = System.Data.SqlClient.SqlClientFactory.Instance

            Try
                If Me.InitializeProcedure(proc) Then


                    DataAdapter = Prov.CreateDataAdapter()

                    DataAdapter.SelectCommand = proc.Command
                    DataAdapter.Fill(dataSet)

                    dataTable = dataSet.Tables(TableIndex)

                End If
            Catch SqlEx As System.Data.SqlClient.SqlException
                dataSet = Nothing
                Throw
            Finally

                Me.UninitializeProcedure(proc)

            End Try

            Return dataTable
        End Function

        Public Function ExecuteNonQuery(ByVal proc As StoredProc) As Integer
            Dim Result As Integer = -1
            Try
                If Me.InitializeProcedure(proc) Then


                    Result = proc.Command.ExecuteNonQuery()

                End If
            Catch SqlEx As System.Data.SqlClient.SqlException
                Result = -1
                Throw
            Finally

                Me.UninitializeProcedure(proc)

            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Gives the same Nothing-versus-empty-string results as StoredProc.ExecuteScalar: no rows
        ''' yields Nothing, and a NULL first value yields an empty string.
        ''' </summary>
        Public Function ExecuteScalar(ByVal proc As StoredProc) As String
            Dim Result As String = Nothing
            Try
                If Me.InitializeProcedure(proc) Then

                    Result = proc.Command.ExecuteScalar().ToString

                End If
            Catch NullEx As System.NullReferenceException
                Result = Nothing
            Catch SqlEx As System.Data.SqlClient.SqlException
                Result = Nothing
                Throw
            Finally

                Me.UninitializeProcedure(proc)

            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Reads a plain data reader and appends the first column of every row, which is how a FOR
        ''' XML result arrives when SQL Server splits it over several rows.
        ''' </summary>
        Public Overridable Function ExecuteXMLReader(ByVal proc As StoredProc) As String
            Dim MyXMLReader As System.Data.Common.DbDataReader = Nothing
            Dim Result As String = ""
            Try
                If Me.InitializeProcedure(proc) Then
                    MyXMLReader = proc.Command.ExecuteReader()


                    Do While MyXMLReader.Read
                        Result = Result & MyXMLReader(0)
                    Loop

                    ' The reader is closed before returning so the shared connection is free for
                    ' the next command; without MARS, a SqlConnection allows only one open reader
                    ' at a time.
                    MyXMLReader.Close()
                    MyXMLReader = Nothing
                End If
            Catch ex As NullReferenceException
                Result = ""
            Catch SqlEx As System.Data.SqlClient.SqlException
                Result = ""
                Throw
            Finally

                Me.UninitializeProcedure(proc)

            End Try

            Return Result
        End Function

#End Region

    End Class


    ''' <summary>
    ''' Returns FieldDefault when the field is DBNull and otherwise unboxes with DirectCast, which
    ''' needs the exact type: an Int32 field read as GetFieldValue(Of Long) throws
    ''' InvalidCastException. Example: GetFieldValue(row("Name"), "") gives "" for a NULL column.
    ''' </summary>
    Public Shared Function GetFieldValue(Of DataType)(ByVal FieldObject As Object, ByVal FieldDefault As DataType) As DataType
        Dim Result As DataType = FieldDefault

        If FieldObject IsNot DBNull.Value Then
            Result = DirectCast(FieldObject, DataType)
        Else
            Result = FieldDefault
        End If

        Return Result
    End Function

End Class
