Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>The site as ./run serves it, asked over HTTP as a browser would.</summary>
Public Module Site

    Private ReadOnly Client As New HttpClient(New HttpClientHandler() With {.AllowAutoRedirect = False}) With {
        .BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Public Function GetPage(ByVal url As String) As String
        Return Client.GetAsync(url).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the page's form back with its hidden fields (view state) and the given fields.</summary>
    Public Function PostBack(ByVal url As String, ByVal page As String, ByVal ParamArray fields() As String) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        For Each hidden As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]+"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = Net.WebUtility.HtmlDecode(hidden.Groups(2).Value)
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Client.PostAsync(url, New FormUrlEncodedContent(form)).Result
    End Function

    Public Function Text(ByVal response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

End Module
