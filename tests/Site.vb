Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' One request at a time, so that the site's open database connections can be counted.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The site as ./run serves it, asked over HTTP as a browser would.</summary>
Public Module Site

    Private ReadOnly Client As New HttpClient(New HttpClientHandler() With {.AllowAutoRedirect = False}) With {
        .BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Public Function GetPage(ByVal url As String) As String
        Return Text(Client.GetAsync(url).Result)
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

    ''' <summary>
    ''' Connections open to the SQL Server stand-in (port 14330, 37FA in /proc/net/tcp). A request
    ''' holds at most two at once (a product question reads while the questions are read), so more
    ''' mean that a reader was left open.
    ''' </summary>
    Public Function OpenDatabaseConnections() As Integer
        Return IO.File.ReadLines("/proc/net/tcp").Select(Function(line) line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)).
            Count(Function(fields) fields(1).EndsWith(":37FA") AndAlso fields(3) = "01")
    End Function

End Module
