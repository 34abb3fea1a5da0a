' Stand-in for the OBRIVIA platform's utilities (the maker's framework, not to be had).
Imports System.Runtime.CompilerServices

Namespace OBRIVIA.Utilities.General
    Public Class Util
        ''' <summary>Nothing, DBNull, or a string of blanks.</summary>
        Public Shared Function IsBlank(ByVal Value As Object) As Boolean
            Return Value Is Nothing OrElse IsDBNull(Value) OrElse (TypeOf Value Is String AndAlso String.IsNullOrWhiteSpace(CStr(Value)))
        End Function
    End Class

    ''' <summary>Named values (field or parameter name to value); names ignore case.</summary>
    Public Class BaseCollection
        Inherits Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    Public Module StringExtensions
        <Extension()>
        Public Function HasItems(ByVal Text As String, ByVal Separator As String) As Boolean
            Return Text IsNot Nothing AndAlso Text.Contains(Separator)
        End Function

        <Extension()>
        Public Function GetItems(ByVal Text As String, ByVal Separator As String) As String()
            Return Text.Split({Separator}, StringSplitOptions.None)
        End Function
    End Module
End Namespace

Namespace OBRIVIA.Utilities
    ''' <summary>A link through which the browser downloads a file of the server.</summary>
    Public Class Download
        Public Property Path As String
        Public Property DeleteAfterDownload As Boolean

        Public Function GetLink() As String
            If Not IO.File.Exists(Path) Then Throw New IO.FileNotFoundException("No file to download", Path)
            Return "~/Download.aspx?file=" & Uri.EscapeDataString(Path) & If(DeleteAfterDownload, "&delete=1", "")
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Utilities.SQL
    Public Class SQLUtilities
        ''' <summary>A table with a column per public property of T and a row per item.</summary>
        Public Shared Function ArrayToDatatable(Of T)(ByVal Items As IEnumerable(Of T)) As DataTable
            Dim dt As New DataTable(GetType(T).Name)
            Dim props = GetType(T).GetProperties()
            For Each p In props
                dt.Columns.Add(p.Name, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType))
            Next
            For Each item In Items
                dt.Rows.Add(props.Select(Function(p) If(p.GetValue(item), DBNull.Value)).ToArray())
            Next
            Return dt
        End Function
    End Class
End Namespace
