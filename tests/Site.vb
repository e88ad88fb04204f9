Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'A browser on the running site: signs in through the stand-in, opens pages and posts them back
Public Class Site
    Public Shared ReadOnly Base As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")
    Private ReadOnly client As HttpClient

    Public Sub New()
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False})
        client.BaseAddress = New Uri(Base)
    End Sub

    'Signs the staff member in and returns the address of the request page the stand-in sends them to
    Public Function SignIn(staffID As Integer, invenID As Integer, Optional langID As Integer = 1) As String
        Dim form As New Dictionary(Of String, String) From {{"StaffID", staffID}, {"InvenID", invenID}, {"LangID", langID}}
        Return Location(client.PostAsync("stubs/SignIn.aspx", New FormUrlEncodedContent(form)).Result)
    End Function

    Public Function Open(url As String) As String
        Dim response As HttpResponseMessage = Send(url)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return Text(response)
    End Function

    Public Function Send(url As String) As HttpResponseMessage
        Return client.GetAsync(url.TrimStart("/"c)).Result
    End Function

    'Posts the page back as a browser does when the control named target raises the post
    Public Function PostBack(url As String, page As String, target As String, ParamArray values() As String) As HttpResponseMessage
        Dim form As Dictionary(Of String, String) = Fields(page)
        form("__EVENTTARGET") = target
        form("__EVENTARGUMENT") = ""
        For i As Integer = 0 To values.Length - 1 Step 2
            form(values(i)) = values(i + 1)
        Next
        Return client.PostAsync(url.TrimStart("/"c), New FormUrlEncodedContent(form)).Result
    End Function

    'The fields a browser sends: enabled inputs but check boxes, and the selected option of each enabled list
    Public Shared Function Fields(page As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(page, "<input([^>]*)>")
            Dim name As Match = Regex.Match(m.Groups(1).Value, "name=""([^""]*)""")
            If Not name.Success OrElse m.Value.Contains("checkbox") OrElse m.Value.Contains("disabled=") Then Continue For
            result(name.Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(m.Groups(1).Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        For Each m As Match In Regex.Matches(page, "<select name=""([^""]*)""([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            If m.Groups(2).Value.Contains("disabled=") Then Continue For
            Dim selected As Match = Regex.Match(m.Groups(3).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not selected.Success Then selected = Regex.Match(m.Groups(3).Value, "<option value=""([^""]*)""")
            If selected.Success Then result(m.Groups(1).Value) = selected.Groups(1).Value
        Next
        Return result
    End Function

    Public Shared Function Location(response As HttpResponseMessage) As String
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Return response.Headers.Location.OriginalString
    End Function

    Public Shared Function Text(response As HttpResponseMessage) As String
        Return Encoding.UTF8.GetString(response.Content.ReadAsByteArrayAsync().Result)
    End Function

    'The text of the element with this id
    Public Shared Function Inner(page As String, id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(page, "id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    'The opening tag of the element with this id
    Public Shared Function Tag(page As String, id As String) As String
        Return Regex.Match(page, "<[^<>]*id=""" & id & """[^>]*>").Value
    End Function

    Public Shared Function Options(page As String, name As String) As String()
        Dim list As String = Regex.Match(page, "<select name=""" & name & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(list, "value=""([^""]*)"">([^<]*)<").Select(Function(m) m.Groups(1).Value & "=" & m.Groups(2).Value).ToArray()
    End Function

    'The ids of the material lines shown
    Public Shared Function LineIDs(page As String) As String()
        Return Regex.Matches(page, "name=""chk"" value=""(\d+)""").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Public Shared Function Query(page As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(page, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
    End Function
End Class

'The site's database, to set a case up and to read a result back
Public Module Db
    Private ReadOnly connectionString As String = "Server=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("DB_PORT"), "3307") & ";Database=inventory;User ID=inventory;Password=inventory;SslMode=None;CharSet=utf8mb4"

    Public Function Value(sql As String, ParamArray values() As Object) As Object
        Using cnn As New MySqlConnection(connectionString)
            cnn.Open()
            Dim cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    'No documents, and the sample settings
    Public Sub Reset()
        Value("DELETE FROM docdetail; DELETE FROM document; UPDATE programproperty SET PropertyValue = '1' WHERE PropertyName = 'PrintDefaultCystalOrPrintOtherCystal'; UPDATE ipconnection SET IPConnection = '127.0.0.1', DatabaseName = 'inventory'; DELETE FROM materials WHERE MaterialID > 3; DELETE FROM materialunit WHERE MaterialID > 3")
    End Sub
End Module
