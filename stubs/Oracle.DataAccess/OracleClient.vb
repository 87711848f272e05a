' Oracle.DataAccess.Client: a stand-in for the Oracle client ODP.NET, only the members H0103MT calls.
' Every call is handed on to Npgsql and a local PostgreSQL server that stands in for the Oracle server.
' The Oracle SQL of the program runs there unchanged through compat.sql (NVL, DECODE, TO_CHAR, DUAL,
' USER_TABLES, USER_TAB_COLUMNS) and through OracleSql.Rewrite (ROWNUM = 1, (+) outer joins).
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace Global.Oracle.DataAccess.Client

    ''' <summary>Oracle connection, held as an NpgsqlConnection. Opens again after Close.</summary>
    Public Class OracleConnection
        Friend mcnnPg As New NpgsqlConnection
        Private mstrConnectionString As String

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Oracle style "Data Source=HOST:PORT/DBNAME;User Id=U;Password=P", handed on to Npgsql as
        ''' "Host=HOST;Port=PORT;Database=DBNAME;Username=U;Password=P" (port 5432 when none is given).
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return mstrConnectionString
            End Get
            Set(value As String)
                Dim ora As New DbConnectionStringBuilder With {.ConnectionString = value}
                Dim src As Match = Regex.Match(CStr(ora("Data Source")), "^/*([^:/]+)(?::(\d+))?/(.+)$")
                If Not src.Success Then Throw New ArgumentException("Data Source must be HOST:PORT/DBNAME: " & value)
                Dim pg As New NpgsqlConnectionStringBuilder With {
                    .Host = src.Groups(1).Value,
                    .Database = src.Groups(3).Value,
                    .Username = CStr(ora("User Id")),
                    .Password = CStr(ora("Password"))}
                If src.Groups(2).Success Then pg.Port = CInt(src.Groups(2).Value)
                mcnnPg.ConnectionString = pg.ConnectionString
                mstrConnectionString = value
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return mcnnPg.State
            End Get
        End Property

        Public Sub Open()
            mcnnPg.Open()
        End Sub

        Public Sub Close()
            mcnnPg.Close()
        End Sub

        Public Function CreateCommand() As OracleCommand
            Return New OracleCommand("", Me)
        End Function

        Public Function BeginTransaction() As OracleTransaction
            Return New OracleTransaction(mcnnPg.BeginTransaction())
        End Function

        Public Shared Sub ClearAllPools()
            NpgsqlConnection.ClearAllPools()
        End Sub
    End Class

    ''' <summary>Oracle transaction, held as an NpgsqlTransaction.</summary>
    Public Class OracleTransaction
        Friend mtrnPg As NpgsqlTransaction

        Friend Sub New(trn As NpgsqlTransaction)
            mtrnPg = trn
        End Sub

        Public Sub Commit()
            mtrnPg.Commit()
        End Sub

        Public Sub Rollback()
            mtrnPg.Rollback()
        End Sub
    End Class

    ''' <summary>
    ''' Oracle command, held as an NpgsqlCommand. The text keeps its :NAME placeholders (Npgsql binds
    ''' them by name); OracleSql.Rewrite turns the Oracle-only forms into PostgreSQL when it runs.
    ''' </summary>
    Public Class OracleCommand
        Implements IDisposable
        Private mcmdPg As New NpgsqlCommand
        Private mcnn As OracleConnection
        Private mtrn As OracleTransaction

        Public Sub New()
            Parameters = New OracleParameterCollection(mcmdPg)
        End Sub

        Public Sub New(sql As String, conn As OracleConnection)
            Me.New()
            CommandText = sql
            Connection = conn
        End Sub

        Public Property CommandText As String = ""

        Public ReadOnly Property Parameters As OracleParameterCollection

        Public Property CommandType As CommandType
            Get
                Return mcmdPg.CommandType
            End Get
            Set(value As CommandType)
                mcmdPg.CommandType = value
            End Set
        End Property

        Public Property Connection As OracleConnection
            Get
                Return mcnn
            End Get
            Set(value As OracleConnection)
                mcnn = value
                mcmdPg.Connection = If(value Is Nothing, Nothing, value.mcnnPg)
            End Set
        End Property

        Public Property Transaction As OracleTransaction
            Get
                Return mtrn
            End Get
            Set(value As OracleTransaction)
                mtrn = value
                mcmdPg.Transaction = If(value Is Nothing, Nothing, value.mtrnPg)
            End Set
        End Property

        Public Function ExecuteNonQuery() As Integer
            mcmdPg.CommandText = OracleSql.Rewrite(CommandText)
            Return mcmdPg.ExecuteNonQuery()
        End Function

        ''' <summary>
        ''' Oracle lets a connection run other commands while a reader is open; PostgreSQL does not, so
        ''' the rows are read at once and the reader goes over them.
        ''' </summary>
        Public Function ExecuteReader() As OracleDataReader
            mcmdPg.CommandText = OracleSql.Rewrite(CommandText)
            Dim tbl As New DataTable
            Using rdr As New OracleDataReader(mcmdPg.ExecuteReader())
                tbl.Load(rdr)
            End Using
            Return New OracleDataReader(tbl.CreateDataReader())
        End Function

        Public Function ExecuteScalar() As Object
            mcmdPg.CommandText = OracleSql.Rewrite(CommandText)
            Return OracleDataReader.AsOracle(mcmdPg.ExecuteScalar())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mcmdPg.Dispose()
        End Sub
    End Class

    ''' <summary>Parameters of an OracleCommand, handed on to the NpgsqlCommand.</summary>
    Public Class OracleParameterCollection
        Private mcmdPg As NpgsqlCommand

        Friend Sub New(cmd As NpgsqlCommand)
            mcmdPg = cmd
        End Sub

        ''' <summary>
        ''' Binds :NAME (the name given with or without the ':'). A String goes as an untyped value,
        ''' so PostgreSQL reads it as the type of what it is compared with (TENPO = :TENPO with "12"),
        ''' as Oracle converts it.
        ''' </summary>
        Public Function Add(name As String, value As Object) As Object
            Dim prm As NpgsqlParameter = mcmdPg.Parameters.AddWithValue(name.TrimStart(":"c), If(value, DBNull.Value))
            If TypeOf value Is String Then prm.NpgsqlDbType = NpgsqlDbType.Unknown
            Return prm
        End Function
    End Class

    ''' <summary>
    ''' Oracle data reader over the rows read (an IDataReader, so DataTable.Load reads it). As with
    ''' Oracle, column names come back upper-case and numbers without trailing zeros (100.00 gives 100).
    ''' </summary>
    Public Class OracleDataReader
        Implements IDataReader
        Private mrdrPg As DbDataReader

        Friend Sub New(rdr As DbDataReader)
            mrdrPg = rdr
        End Sub

        ' Oracle's NUMBER keeps no scale: 100.00 is 100. A timestamp with time zone (CURRENT_TIMESTAMP),
        ' which Npgsql gives in UTC, comes back in local time as Oracle gives it.
        Friend Shared Function AsOracle(value As Object) As Object
            If TypeOf value Is Decimal Then Return CDec(value) / 1.0000000000000000000000000000D
            If TypeOf value Is Date AndAlso CDate(value).Kind = DateTimeKind.Utc Then Return CDate(value).ToLocalTime()
            Return value
        End Function

        Public Function Read() As Boolean Implements IDataReader.Read
            Return mrdrPg.Read()
        End Function

        Default Public ReadOnly Property Item(i As Integer) As Object Implements IDataRecord.Item
            Get
                Return AsOracle(mrdrPg.GetValue(i))
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object Implements IDataRecord.Item
            Get
                Return AsOracle(mrdrPg.GetValue(mrdrPg.GetOrdinal(name)))
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return mrdrPg.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount
            Get
                Return mrdrPg.FieldCount
            End Get
        End Property

        Public Function GetName(i As Integer) As String Implements IDataRecord.GetName
            Return mrdrPg.GetName(i).ToUpperInvariant()
        End Function

        Public Sub Close() Implements IDataReader.Close
            mrdrPg.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mrdrPg.Dispose()
        End Sub

        ' The rest of IDataReader, for DataTable.Load.
        Private Function GetValue(i As Integer) As Object Implements IDataRecord.GetValue
            Return Item(i)
        End Function

        Private Function GetValues(values() As Object) As Integer Implements IDataRecord.GetValues
            Dim n As Integer = mrdrPg.GetValues(values)
            For i As Integer = 0 To n - 1
                values(i) = AsOracle(values(i))
            Next
            Return n
        End Function

        ' Upper-case names as GetName. Npgsql marks every column read-only here (Oracle only its
        ' expressions); none is, so rows that DataTable.Load fills can be edited.
        Private Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
            Dim tbl As DataTable = mrdrPg.GetSchemaTable()
            For Each row As DataRow In tbl.Rows
                row("ColumnName") = row("ColumnName").ToString().ToUpperInvariant()
                row("IsReadOnly") = False
            Next
            Return tbl
        End Function

        Private Function GetOrdinal(name As String) As Integer Implements IDataRecord.GetOrdinal
            Return mrdrPg.GetOrdinal(name)
        End Function

        Private Function GetFieldType(i As Integer) As Type Implements IDataRecord.GetFieldType
            Return mrdrPg.GetFieldType(i)
        End Function

        Private Function GetDataTypeName(i As Integer) As String Implements IDataRecord.GetDataTypeName
            Return mrdrPg.GetDataTypeName(i)
        End Function

        Private Function IsDBNull(i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return mrdrPg.IsDBNull(i)
        End Function

        Private Function NextResult() As Boolean Implements IDataReader.NextResult
            Return mrdrPg.NextResult()
        End Function

        Private ReadOnly Property Depth As Integer Implements IDataReader.Depth
            Get
                Return mrdrPg.Depth
            End Get
        End Property

        Private ReadOnly Property IsClosed As Boolean Implements IDataReader.IsClosed
            Get
                Return mrdrPg.IsClosed
            End Get
        End Property

        Private ReadOnly Property RecordsAffected As Integer Implements IDataReader.RecordsAffected
            Get
                Return mrdrPg.RecordsAffected
            End Get
        End Property

        Private Function GetBoolean(i As Integer) As Boolean Implements IDataRecord.GetBoolean
            Return mrdrPg.GetBoolean(i)
        End Function

        Private Function GetByte(i As Integer) As Byte Implements IDataRecord.GetByte
            Return mrdrPg.GetByte(i)
        End Function

        Private Function GetBytes(i As Integer, fieldOffset As Long, buffer() As Byte, bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetBytes
            Return mrdrPg.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        Private Function GetChar(i As Integer) As Char Implements IDataRecord.GetChar
            Return mrdrPg.GetChar(i)
        End Function

        Private Function GetChars(i As Integer, fieldoffset As Long, buffer() As Char, bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetChars
            Return mrdrPg.GetChars(i, fieldoffset, buffer, bufferoffset, length)
        End Function

        Private Function GetData(i As Integer) As IDataReader Implements IDataRecord.GetData
            Return mrdrPg.GetData(i)
        End Function

        Private Function GetDateTime(i As Integer) As Date Implements IDataRecord.GetDateTime
            Return CDate(AsOracle(mrdrPg.GetDateTime(i)))
        End Function

        Private Function GetDecimal(i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Return CDec(AsOracle(mrdrPg.GetDecimal(i)))
        End Function

        Private Function GetDouble(i As Integer) As Double Implements IDataRecord.GetDouble
            Return mrdrPg.GetDouble(i)
        End Function

        Private Function GetFloat(i As Integer) As Single Implements IDataRecord.GetFloat
            Return mrdrPg.GetFloat(i)
        End Function

        Private Function GetGuid(i As Integer) As Guid Implements IDataRecord.GetGuid
            Return mrdrPg.GetGuid(i)
        End Function

        Private Function GetInt16(i As Integer) As Short Implements IDataRecord.GetInt16
            Return mrdrPg.GetInt16(i)
        End Function

        Private Function GetInt32(i As Integer) As Integer Implements IDataRecord.GetInt32
            Return mrdrPg.GetInt32(i)
        End Function

        Private Function GetInt64(i As Integer) As Long Implements IDataRecord.GetInt64
            Return mrdrPg.GetInt64(i)
        End Function

        Private Function GetString(i As Integer) As String Implements IDataRecord.GetString
            Return mrdrPg.GetString(i)
        End Function
    End Class

End Namespace
