Imports System.Globalization

''' <summary>EMR_LoadPatientInfo and EMR_GetDateTime.</summary>
Public Class PatientInfoTests

    <Fact>
    Public Sub LoadsThePatientHeaderWithEveryTool()
        Reset()
        ' The helper stores sex "M", age 30 years with zero months and days, and the name in
        ' capitals, which the header shows title-cased.
        Patient("PI1", "IVY STONE")
        ' With no CallFrom the header shows every tool, and VisitSlno comes back in the hidden
        ' visit field.
        Dim sHtml As String = CallPage("Method=EMR_LoadPatientInfo&PatientNo=PI1&VisitSlno=V9")
        Assert.Contains("Ivy Stone", sHtml)
        Assert.Contains("Male, 30 Years", sHtml)
        Assert.Contains("btnToolInfo", sHtml)
        Assert.Contains("btnPatientmsg", sHtml)
        Assert.Contains("id='hdnVisitNo' value='V9'", sHtml)
    End Sub

    <Fact>
    Public Sub OutPatientCallShowsOnlyTheUsersTools()
        Reset()
        Patient("PI1", "IVY STONE")
        ' Grants U1 of H1, under OP, only the lab result tool.
        Exec("INSERT INTO USERMENURIGHTS VALUES (@p0, @p1, @p2, @p3)", "H1", "U1", "OP", "LAB_RESULT_VIEW_TOOL")
        Dim sHtml As String = CallPage("Method=EMR_LoadPatientInfo&PatientNo=PI1&CallFrom=OP")
        Assert.Contains("btnToolLab", sHtml)
        Assert.DoesNotContain("btnToolInfo", sHtml)
    End Sub

    <Fact>
    Public Sub UnknownPatientWritesNothing()
        Reset()
        ' An unknown patient number yields an empty body, not an error page.
        Assert.Equal("", CallPage("Method=EMR_LoadPatientInfo&PatientNo=NOBODY"))
    End Sub

    <Fact>
    Public Sub WritesTheServersDate()
        ' The expected date is computed on the test machine, so this relies on the test and the
        ' site sharing the same date.
        Assert.Contains(Date.Today.ToString("dd dddd, MMM yyyy", CultureInfo.InvariantCulture), CallPage("Method=EMR_GetDateTime"))
    End Sub

End Class
