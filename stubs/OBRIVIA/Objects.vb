' Stand-in for the OBRIVIA platform's entity objects (the maker's framework, not to be had): one
' table row, loaded, inserted, updated and deleted with parameters; rights come from sRights.
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Objects.Settings
    Public Class ObjectProperty
        Public Property Name As String
        Public Property DataType As Type
    End Class

    Public Class ObjectSettings
        Public Enum eUpdateType
            Standard
        End Enum
    End Class
End Namespace

Namespace OBRIVIA.Objects
    Public Interface IEntity
    End Interface

    Public Class EntityCollection
        Inherits List(Of EntityObject)
    End Class

    Public Class EntityObject
        Implements IEntity

        Private ReadOnly _properties As New Dictionary(Of String, Settings.ObjectProperty)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _values As New BaseCollection
        Private ReadOnly _changed As New List(Of String)
        Private _keyField As String

        Public ReadOnly Property TableName As String
        Public Property ConfToken As ConfToken
        Public Property IsNew As Boolean = True
        Public Property LastException As Exception

        ''' <summary>A new, empty row of the table.</summary>
        Public Sub New(ByVal TableName As String, ByVal ConfToken As ConfToken)
            Me.New(TableName, "false", ConfToken)
        End Sub

        ''' <summary>The first row that Filter (an SQL condition) finds; a new row when none does.</summary>
        Public Sub New(ByVal TableName As String, ByVal Filter As String, ByVal ConfToken As ConfToken)
            Me.TableName = TableName
            Me.ConfToken = ConfToken
            Dim dm As New DataManager()
            Try
                Load(dm.DataTable("SELECT * FROM " & TableName & " WHERE " & Filter & " LIMIT 1"))
                _keyField = dm.GetValue("SELECT a.attname FROM pg_index i JOIN pg_attribute a ON a.attrelid = i.indrelid AND a.attnum = ANY(i.indkey) WHERE i.indrelid = to_regclass(@t) AND i.indisprimary", Params("t", TableName))
            Catch ex As Exception
                LastException = ex
            Finally
                dm.Close()
            End Try
        End Sub

        Private Sub Load(ByVal dt As DataTable)
            For Each col As DataColumn In dt.Columns
                _properties(col.ColumnName) = New Settings.ObjectProperty With {.Name = col.ColumnName, .DataType = col.DataType}
                _values(col.ColumnName) = If(dt.Rows.Count > 0, dt.Rows(0)(col), DBNull.Value)
            Next
            IsNew = dt.Rows.Count = 0
            _changed.Clear()
        End Sub

        Private Shared Function Params(ByVal Name As String, ByVal Value As Object) As BaseCollection
            Return New BaseCollection From {{Name, Value}}
        End Function

        ''' <summary>A field of the row; null fields read as DBNull.</summary>
        Default Public Property Item(ByVal FieldName As String) As Object
            Get
                Return _values(FieldName)
            End Get
            Set(value As Object)
                If Not _properties.ContainsKey(FieldName) Then Throw New ArgumentException(TableName & " has no field " & FieldName)
                _values(FieldName) = value
                If Not _changed.Contains(FieldName, StringComparer.OrdinalIgnoreCase) Then _changed.Add(FieldName)
            End Set
        End Property

        Public Function Properties() As Dictionary(Of String, Settings.ObjectProperty)
            Return _properties
        End Function

        Private Function Execute(ByVal Sql As String, ByVal Values As BaseCollection) As Boolean
            Dim dm As New DataManager()
            Try
                Load(dm.DataTable(Sql, Values))
                Return Not IsNew
            Catch ex As Exception
                LastException = ex
                Return False
            Finally
                dm.Close()
            End Try
        End Function

        Private Function ChangedValues() As BaseCollection
            Dim values As New BaseCollection
            For i = 0 To _changed.Count - 1
                values.Add("p" & i, _values(_changed(i)))
            Next
            Return values
        End Function

        ''' <summary>Inserts the fields set; the row is read back, with its generated key.</summary>
        Public Function Insert(Optional ByVal Validate As Boolean = True, Optional ByVal Transaction As Object = Nothing, Optional ByVal Extra As Object = Nothing) As Boolean
            Return Execute("INSERT INTO " & TableName & " (" & String.Join(", ", _changed) & ") VALUES (" &
                           String.Join(", ", _changed.Select(Function(f, i) "@p" & i)) & ") RETURNING *", ChangedValues())
        End Function

        ''' <summary>Writes the fields set to the stored row; False for a row that isn't stored.</summary>
        Public Function Update(Optional ByVal Validate As Boolean = True, Optional ByVal Transaction As Object = Nothing, Optional ByVal Extra As Object = Nothing) As Boolean
            If IsNew Then
                LastException = New InvalidOperationException(TableName & ": the row is not stored")
                Return False
            End If
            If _changed.Count = 0 Then Return True
            Dim values = ChangedValues()
            values.Add("key", _values(_keyField))
            Return Execute("UPDATE " & TableName & " SET " & String.Join(", ", _changed.Select(Function(f, i) f & " = @p" & i)) &
                           " WHERE " & _keyField & " = @key RETURNING *", values)
        End Function

        Public Function Delete() As Boolean
            If IsNew Then
                LastException = New InvalidOperationException(TableName & ": the row is not stored")
                Return False
            End If
            Dim dm As New DataManager()
            Try
                dm.ExecuteSql("DELETE FROM " & TableName & " WHERE " & _keyField & " = @key", Params("key", _values(_keyField)))
                IsNew = True
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            Finally
                dm.Close()
            End Try
        End Function

        Public Function InsertProcess(ByVal TableName As String, ByVal UpdateType As Settings.ObjectSettings.eUpdateType, ByVal Options As String) As Boolean
            Return Insert()
        End Function

        Public Function UpdateProcess(ByVal UpdateType As Settings.ObjectSettings.eUpdateType, ByVal Options As String) As Boolean
            Return Update()
        End Function

        Public Function DeleteProcess(ByVal TableName As String, ByVal UpdateType As Settings.ObjectSettings.eUpdateType, ByVal Options As String) As Boolean
            Return Delete()
        End Function

        Private Function HasRight(ByVal Right As String) As Boolean
            If ConfToken Is Nothing OrElse ConfToken.UserSecurity Is Nothing Then Return False
            Dim dm As New DataManager()
            Try
                Dim p = Params("u", ConfToken.UserSecurity.UserId)
                p.Add("t", TableName)
                Return True.Equals(dm.GetValue("SELECT " & Right & " FROM sRights WHERE UserId = @u AND lower(TableName) = lower(@t)", p))
            Finally
                dm.Close()
            End Try
        End Function

        Public ReadOnly Property CanInsert As Boolean
            Get
                Return HasRight("CanInsert")
            End Get
        End Property

        Public ReadOnly Property CanUpdate As Boolean
            Get
                Return HasRight("CanUpdate")
            End Get
        End Property

        Public ReadOnly Property CanDelete As Boolean
            Get
                Return HasRight("CanDelete")
            End Get
        End Property
    End Class
End Namespace
