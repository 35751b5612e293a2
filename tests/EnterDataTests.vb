Imports Xunit

''' <summary>
''' Drives EnterData.aspx over HTTP through Site's GetPage and PostBack, so each test sees the
''' database state that the site reads and writes, including what an earlier save left.
''' </summary>
Public Class EnterDataTests

    <Fact>
    Public Sub ShowsNameQuestionsAndSavedAnswers()
        Dim page As String = GetPage("EnterData.aspx?ID=2")
        Assert.Contains("<h1>Bob Brown</h1>", page)
        Assert.Contains("<span id=""dq2_dqQuestion"">Who is your buyer?</span>", page)
        Assert.Contains("value=""Dana Diaz"" name=""dq2$dqAnswer""", page)
        Assert.Contains("<span id=""dq3_dqQuestion"">Which product do you order most?</span>", page)
        ' The saved product (Editor) shows with its own line (Software) picked.
        Assert.Contains("<option selected=""selected"" value=""2"">Software</option>", page)
        Assert.Contains("<option selected=""selected"" value=""4"">Editor</option>", page)
    End Sub

    <Fact>
    Public Sub SaveStoresTheAnswersAndSavingAgainReplacesThem()
        ' Carol Clark's product question shows the Hardware line: Keyboard (1) and Monitor (2).
        For Each answer As String() In {New String() {"Eve Ellis", "2"}, New String() {"Fay Ford", "1"}}
            Dim page As String = GetPage("EnterData.aspx?ID=3")
            ' Fields go in as name and value pairs, and the btnSaveValues pair stands for the
            ' click. The line stays at 1, so the posted product value is one that line offers.
            Dim saved = PostBack("EnterData.aspx?ID=3", page, "dq2$dqAnswer", answer(0), "dq3$productLine", "1",
                                 "dq3$product", answer(1), "btnSaveValues", "Save")
            ' Site does not follow redirects, so the save is proved by the Location header of the
            ' redirect itself.
            Assert.Equal("/Default.aspx", saved.Headers.Location.OriginalString)

            page = GetPage("EnterData.aspx?ID=3")
            Assert.Contains("value=""" & answer(0) & """ name=""dq2$dqAnswer""", page)
            Assert.Contains("<option selected=""selected"" value=""" & answer(1) & """>", page)
        Next
        ' After three page loads and two saves per pass, a reader left open would push the count
        ' of open connections above two.
        Assert.InRange(OpenDatabaseConnections(), 0, 2)
    End Sub

    <Fact>
    Public Sub CancelKeepsTheSavedAnswers()
        Dim page As String = GetPage("EnterData.aspx?ID=1")
        Dim cancelled = PostBack("EnterData.aspx?ID=1", page, "dq1$dqAnswer", "Not kept", "btnCancel", "Cancel")
        Assert.Equal("/Default.aspx", cancelled.Headers.Location.OriginalString)
        Assert.Contains("value=""From a friend"" name=""dq1$dqAnswer""", GetPage("EnterData.aspx?ID=1"))
    End Sub

    <Fact>
    Public Sub PickingAnotherProductLineRefillsTheProducts()
        Dim page As String = GetPage("EnterData.aspx?ID=3")
        Dim refilled As String = Text(PostBack("EnterData.aspx?ID=3", page, "__EVENTTARGET", "dq3$productLine",
                                               "dq3$productLine", "2", "dq3$product", "1"))
        Assert.Contains(">Compiler</option>", refilled)
        Assert.Contains(">Editor</option>", refilled)
        Assert.DoesNotContain(">Keyboard</option>", refilled)
    End Sub

    <Fact>
    Public Sub UnknownMissingOrMalformedIdEndsInTheCodesException()
        ' A customer's page, which needs two connections at once, before and after the failed
        ' lookups: the second time it finds the pooled ones free.
        GetPage("EnterData.aspx?ID=2")
        Assert.Contains("No customer with CustomerID 99 was found in the database!", GetPage("EnterData.aspx?ID=99"))
        Assert.Contains("No customer with CustomerID 0 was found in the database!", GetPage("EnterData.aspx"))
        ' A missing ID is looked up as 0 and gives the not-found message, but a non-numeric one
        ' fails before any lookup and shows the exception's type on the error page.
        Assert.Contains("System.FormatException", GetPage("EnterData.aspx?ID=abc"))
        GetPage("EnterData.aspx?ID=2")
        Assert.InRange(OpenDatabaseConnections(), 0, 2)
    End Sub

End Class
