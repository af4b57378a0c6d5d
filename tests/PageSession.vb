''' <summary>
''' One browser on the running page: it keeps the session cookie, and posts back the form's
''' hidden fields and the preview's chosen page as a browser does.
''' </summary>
Public Class PageSession
    Public Const PageUrl As String = "http://127.0.0.1:8080/ImportMaterialProductCostTableData.aspx"

    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
    Public Query As String
    Public Html As String
    Public Location As String

    Public Sub New(query As String)
        Me.Query = query
        Send(client.GetAsync(PageUrl & query).Result)
    End Sub

    ''' <summary>
    ''' Posts the form with fields (name, value, name, value...) and, where fileName is given, a
    ''' file of that name holding fileText.
    ''' </summary>
    Public Sub Post(fileName As String, fileText As String, ParamArray fields() As String)
        Dim form As New MultipartFormDataContent
        Dim values As New Dictionary(Of String, String)
        For Each hidden As Match In Regex.Matches(Html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            values(hidden.Groups(1).Value) = Net.WebUtility.HtmlDecode(hidden.Groups(2).Value)
        Next
        Dim page As Match = Regex.Match(Html, "<option value=""(\d+)"" selected")
        If page.Success Then
            values("ddlDisplay") = page.Groups(1).Value
        End If
        For intField As Integer = 0 To fields.Length - 1 Step 2
            values(fields(intField)) = fields(intField + 1)
        Next
        For Each field As KeyValuePair(Of String, String) In values
            form.Add(New StringContent(field.Value), field.Key)
        Next
        If fileName IsNot Nothing Then
            form.Add(New ByteArrayContent(Text.Encoding.UTF8.GetBytes(fileText)), "FileUpload1", fileName)
        End If
        Send(client.PostAsync(PageUrl & Query, form).Result)
    End Sub

    Private Sub Send(response As HttpResponseMessage)
        Html = Text.Encoding.UTF8.GetString(response.Content.ReadAsByteArrayAsync.Result)
        Location = If(response.Headers.Location Is Nothing, Nothing, response.Headers.Location.OriginalString)
    End Sub

    ''' <summary>The text of the alert that the page opens with, or Nothing.</summary>
    Public Function Alert() As String
        Dim found As Match = Regex.Match(Html, "alert\('([^']*)'\)")
        Return If(found.Success, found.Groups(1).Value, Nothing)
    End Function

    ''' <summary>The preview's rows, each as the texts of its cells.</summary>
    Public Function Rows() As List(Of String())
        Return (From row As Match In Regex.Matches(Html, "<tr bgColor=[^>]*>(.*?)</tr>")
                Select (From cell As Match In Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>")
                        Select cell.Groups(1).Value).ToArray).ToList
    End Function

    Public Function ImportEnabled() As Boolean
        Return Regex.IsMatch(Html, "<input type=""submit"" name=""cmdImportfile""(?![^>]*disabled)")
    End Function
End Class
