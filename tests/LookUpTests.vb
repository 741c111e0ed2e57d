''' <summary>EMR_EmployeeList and FB_GetOptionList: the look-ups.</summary>
Public Class LookUpTests

    <Fact>
    Public Sub EmployeeListKeepsFeedbackGroupMembersAndMarksTheMatch()
        ' Reset seeds E1 "ANNA MARY", who holds feedback group G1, and E2 "HANNAH", who holds no
        ' group right; both names contain "ann".
        Reset()
        Dim sHtml As String = CallPage("Method=EMR_EmployeeList&Word=ann")
        Assert.Contains("InsertDoctor('ANNA MARY','E1');", sHtml)
        ' The word was sent in lower case, yet the red span wraps "ANN", so matching ignores case
        ' and the name keeps its own letters.
        Assert.Contains("<span style='color:red'>ANN</span>A MARY", sHtml)
        Assert.DoesNotContain("HANNAH", sHtml)
    End Sub

    <Fact>
    Public Sub OptionListKeepsOptionsHoldingTheWord()
        Reset()
        Exec("INSERT INTO PFOPTION VALUES (@p0, @p1), (@p2, @p3)", 1, "Clean room", 2, "Noise")
        Dim sHtml As String = CallPage("Method=FB_GetOptionList&Word=room")
        Assert.Contains("SelectOption('Clean room','1');", sHtml)
        Assert.Contains("Clean <span style='color:red'>room</span>", sHtml)
        Assert.DoesNotContain("Noise", sHtml)
    End Sub

    <Fact>
    Public Sub QuoteInTheWordIsSafeAndTheTextEncoded()
        Reset()
        Exec("INSERT INTO PFOPTION VALUES (@p0, @p1)", 1, "Tom & Jerry's <b>room</b>")
        ' EscapeDataString carries the quote through the query string; the expected text shows
        ' "y's" matched regardless of case, and &, ' and the tags encoded.
        Dim sHtml As String = CallPage("Method=FB_GetOptionList&Word=" & Uri.EscapeDataString("Y'S"))
        Assert.Contains("Tom &amp; Jerr<span style='color:red'>y&#39;s</span> &lt;b&gt;room&lt;/b&gt;", sHtml)
    End Sub

End Class
