' Stand-in for the OBRIVIA platform's data access (the maker's framework, not to be had): runs SQL
' and procedures on PostgreSQL through Npgsql. The connection string is the setting OBRIVIA_DB.
Imports System.Globalization
Imports Npgsql
Imports NpgsqlTypes
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA
    Public Enum DataBaseConnection
        DefaultConnection
    End Enum
End Namespace

Namespace OBRIVIA.Data
    Public Class DataManager
        Private _connection As NpgsqlConnection
        Private _transaction As NpgsqlTransaction

        ''' <summary>The last failure seen by this instance.</summary>
        Public Property LastException As Exception
        ''' <summary>Command timeout in seconds.</summary>
        Public Property Timeout As Integer = 30

        ''' <summary>
        ''' This stand-in has one database, so the connection, the flag and the token are not used.
        ''' </summary>
        Public Sub New(Optional ByVal Connection As DataBaseConnection = DataBaseConnection.DefaultConnection, Optional ByVal KeepOpen As Boolean = False, Optional ByVal Token As Object = Nothing)
        End Sub

        Public Sub New(ByVal ConnectionName As String)
        End Sub

        Public ReadOnly Property InTrans As Boolean
            Get
                Return _transaction IsNot Nothing
            End Get
        End Property

        Private Function Connection() As NpgsqlConnection
            If _connection Is Nothing Then
                _connection = New NpgsqlConnection(Environment.GetEnvironmentVariable("OBRIVIA_DB"))
                _connection.Open()
            End If
            Return _connection
        End Function

        Private Function Command(ByVal Sql As String, ByVal Params As IEnumerable(Of KeyValuePair(Of String, Object))) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(Sql, Connection(), _transaction) With {.CommandTimeout = Timeout}
            If Params IsNot Nothing Then
                For Each p In Params
                    cmd.Parameters.Add(ToParameter(p.Key, p.Value))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' Values travel as text of unknown type, so PostgreSQL reads each with the type of the column
        ''' or procedure argument it meets; a DataTable travels as a JSON array of its rows.
        ''' </summary>
        Private Shared Function ToParameter(ByVal Name As String, ByVal Value As Object) As NpgsqlParameter
            Dim text As Object = DBNull.Value
            If TypeOf Value Is DataTable Then
                Dim rows = CType(Value, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r.Table.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName.ToLowerInvariant(), Function(c) r(c)))
                text = Newtonsoft.Json.JsonConvert.SerializeObject(rows)
            ElseIf TypeOf Value Is Date Then
                text = CDate(Value).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture)
            ElseIf TypeOf Value Is IFormattable Then
                text = CType(Value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            ElseIf Value IsNot Nothing AndAlso Not IsDBNull(Value) Then
                text = Value.ToString()
            End If
            Dim p As New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = text}
            If Name IsNot Nothing Then p.ParameterName = Name
            Return p
        End Function

        Private Function Run(Of T)(ByVal Work As Func(Of T)) As T
            Try
                Return Work()
            Catch ex As Exception
                LastException = ex
                Throw
            End Try
        End Function

        Public Function DataTable(ByVal Sql As String, Optional ByVal Params As BaseCollection = Nothing) As DataTable
            Return Run(Function()
                           Dim dt As New DataTable
                           Using reader = Command(Sql, Params).ExecuteReader()
                               dt.Load(reader)
                           End Using
                           Return dt
                       End Function)
        End Function

        ''' <summary>The first column of the first row; Nothing when there is no row or the value is null.</summary>
        Public Function GetValue(ByVal Sql As String, Optional ByVal Params As BaseCollection = Nothing) As Object
            Dim value = Run(Function() Command(Sql, Params).ExecuteScalar())
            Return If(IsDBNull(value), Nothing, value)
        End Function

        Public Function ExecuteSql(ByVal Sql As String, Optional ByVal Params As BaseCollection = Nothing) As Integer
            Return Run(Function() Command(Sql, Params).ExecuteNonQuery())
        End Function

        Private Shared Function Arguments(ByVal Params As BaseCollection) As String
            Return String.Join(", ", Params.Keys.Select(Function(k, i) k & " => $" & (i + 1)))
        End Function

        Private Shared Function Positional(ByVal Params As BaseCollection) As IEnumerable(Of KeyValuePair(Of String, Object))
            Return Params.Select(Function(p) New KeyValuePair(Of String, Object)(Nothing, p.Value))
        End Function

        ''' <summary>CALL Name(key => value, …); False with LastException set when it fails.</summary>
        Public Function ExecuteStored(ByVal Name As String, ByVal Params As BaseCollection) As Boolean
            Try
                Command("CALL " & Name & "(" & Arguments(Params) & ")", Positional(Params)).ExecuteNonQuery()
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            End Try
        End Function

        ''' <summary>SELECT * FROM Name(key => value, …) into Result; False with LastException set when it fails.</summary>
        Public Function ExecuteStoredResult(ByVal Name As String, ByVal Params As BaseCollection, ByVal Result As DataTable) As Boolean
            Try
                Using reader = Command("SELECT * FROM " & Name & "(" & Arguments(Params) & ")", Positional(Params)).ExecuteReader()
                    Result.Load(reader)
                End Using
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            End Try
        End Function

        Public Sub BeginTrans()
            _transaction = Connection().BeginTransaction()
        End Sub

        Public Sub CommitTrans()
            _transaction.Commit()
            _transaction = Nothing
        End Sub

        Public Sub RollbackTrans()
            _transaction.Rollback()
            _transaction = Nothing
        End Sub

        Public Sub Close()
            If _transaction IsNot Nothing Then RollbackTrans()
            If _connection IsNot Nothing Then _connection.Dispose()
            _connection = Nothing
        End Sub
    End Class
End Namespace
