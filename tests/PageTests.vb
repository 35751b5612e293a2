Imports System.Text.RegularExpressions
Imports Xunit

Public Class PageTests

    <Fact>
    Public Sub DCEventDemo_ButtonMadeInCodeHandlesItsClick()
        Dim page As String = GetPage("DCEventDemo.aspx")
        ' The button is made in code, so its name is taken from the rendered page rather than
        ' fixed in the test.
        Dim button As Match = Regex.Match(page, "<input type=""submit"" name=""([^""]+)"" value=""Click Me""")
        Assert.True(button.Success)
        Assert.DoesNotContain("The button has been clicked!", page)

        ' Posting the button's own name with its value is what makes ASP.NET raise its Click
        ' handler.
        Dim clicked As String = Text(PostBack("DCEventDemo.aspx", page, button.Groups(1).Value, "Click Me"))
        Assert.Contains("The button has been clicked!", clicked)
        ' The button must still be present after the post back, so the page builds it again on
        ' every request.
        Assert.Contains("value=""Click Me""", clicked)
    End Sub

    <Fact>
    Public Sub Default_ListsCustomersWithLinksToTheirPage()
        Dim page As String = GetPage("Default.aspx")
        Assert.Contains("<a href=""EnterData.aspx?ID=1"">Alice Adams</a>", page)
        Assert.Contains("<a href=""EnterData.aspx?ID=2"">Bob Brown</a>", page)
        Assert.Contains("<a href=""EnterData.aspx?ID=3"">Carol Clark</a>", page)
    End Sub

    <Fact>
    Public Sub ClientSideDemo_HoldsEachHelpersScript()
        Dim page As String = GetPage("ClientSideDemo.aspx")
        Assert.Contains("alert('Welcome to the ClientSidePage example!');", page)
        Assert.Contains("CSP_focus('txtName');", page)
        Assert.Contains("window.open(""ClientSideDemo.aspx?popup=1"", null, ""width=400,height=300"");", page)
        Assert.Contains("var isDirty= false;", page)
        Assert.Contains("id=""txtName"" onchange=""isDirty = true;""", page)
        Assert.Contains("onclick=""return CSP_checkForChange(", page)
        ' The post back that AutoPostBack adds runs only when the change is confirmed.
        Assert.Matches("onchange=""if \(!confirm\(&#39;Change the colour\?&#39;\)\) \{ resetDDLIndex\(\); return; \};setTimeout", page)
        ' btnClose is visible only in the popup, and an invisible control renders nothing at all,
        ' not even its id.
        Assert.DoesNotContain("btnClose", page)

        Dim popup As String = GetPage("ClientSideDemo.aspx?popup=1")
        ' The popup is opened with popup=1, so it must not open a popup of its own.
        Assert.DoesNotContain("window.open", popup)
        ' The click runs CloseWindow(True), whose script reloads the opener before closing the
        ' popup.
        Dim closed As String = Text(PostBack("ClientSideDemo.aspx?popup=1", popup, "btnClose", "Close this popup"))
        Assert.Contains("window.opener.location.reload();self.close();", closed)
    End Sub

End Class
