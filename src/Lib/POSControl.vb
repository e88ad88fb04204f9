Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Data
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        'An open connection to the database that web.config names, or to the server and database given
        Public Function EstablishConnection(Optional ByVal server As String = Nothing, Optional ByVal database As String = Nothing) As MySqlConnection
            Dim settings As NameValueCollection = ConfigurationManager.AppSettings
            Dim builder As New MySqlConnectionStringBuilder
            ' If swaps in the setting only when the argument is Nothing, so an empty string is
            ' used as given.
            builder.Server = If(server, settings("DBServer"))
            builder.Database = If(database, settings("DBName"))
            ' Without a numeric DBPort setting, the builder keeps its own default port.
            If IsNumeric(settings("DBPort")) Then builder.Port = CUInt(settings("DBPort"))
            builder.UserID = settings("DBUser")
            builder.Password = settings("DBPassword")
            builder.CharacterSet = "utf8mb4"
            builder.SslMode = MySqlSslMode.Disabled
            Dim objCnn As New MySqlConnection(builder.ConnectionString)
            ' The returned connection is already open, and the caller must close it.
            objCnn.Open()
            Return objCnn
        End Function

        Friend Function GetValue(ByVal objCnn As MySqlConnection, ByVal sql As String, ParamArray values() As Object) As Object
            Using cmd As MySqlCommand = NewCommand(objCnn, sql, values)
                ' ExecuteScalar gives the first column of the first row: Nothing when there is no
                ' row, and DBNull when that column is null. Callers test for both.
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Friend Function Execute(ByVal objCnn As MySqlConnection, ByVal sql As String, ParamArray values() As Object) As Integer
            Using cmd As MySqlCommand = NewCommand(objCnn, sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function List(ByVal objCnn As MySqlConnection, ByVal sql As String, ParamArray values() As Object) As DataTable
            Dim table As New DataTable
            Using adapter As New MySqlDataAdapter(NewCommand(objCnn, sql, values))
                ' Fill on an already open connection leaves it open. The table is empty when no
                ' row matches.
                adapter.Fill(table)
            End Using
            Return table
        End Function

        'The program's setting of that name; Nothing where there is none
        Friend Function ProgramProperty(ByVal objCnn As MySqlConnection, ByVal name As String) As Object
            ' A setting stored as null comes back as DBNull, not Nothing.
            Return GetValue(objCnn, "SELECT PropertyValue FROM programproperty WHERE PropertyName = @p0", name)
        End Function

        'Values go in as @p0, @p1, ... in the order they are given
        Private Function NewCommand(ByVal objCnn As MySqlConnection, ByVal sql As String, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, objCnn)
            ' The i-th value is bound as @p plus i, so the SQL must use that same numbering. For
            ' example, values 5 and 2 bind to @p0 and @p1.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

    End Class

    Public Class FormatClass
        ''' <summary>
        ''' Keeps this default unless FormatParam finds a MaterialQtyFormat setting.
        ''' </summary>
        Public MaterialQtyFormat As String = "#,##0.00"
    End Class

    Public Class UtilityFunction

        'Fills the number formats from the program's settings
        Public Sub FormatParam(ByRef formatObject As FormatClass, ByVal langID As Integer, ByVal objCnn As MySqlConnection)
            ' A new CDBUtil is enough here because the class keeps no state of its own.
            Dim value As Object = New CDBUtil().ProgramProperty(objCnn, "MaterialQtyFormat")
            ' Only a missing setting row keeps the default format.
            If Not value Is Nothing Then formatObject.MaterialQtyFormat = CStr(value)
        End Sub

    End Class

End Namespace
