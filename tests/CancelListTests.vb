''' <summary>FB_GetPendingFeedBacksForCancel: open feedbacks, each with a Close tick box.</summary>
Public Class CancelListTests

    ''' <summary>
    ''' Read once per class, so fixture dates and filter dates agree even across midnight.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today

    Private Shared Function Open(ByVal Type As String, Optional ByVal PatientId As String = "") As String
        ' Only PatientId is escaped, so the spaces in " pc1 " reach the page intact. Type goes in
        ' as it is.
        Return CallPage("Method=FB_GetPendingFeedBacksForCancel&Type=" & Type & "&PatientId=" & Uri.EscapeDataString(PatientId) & "&FDate=" & Dmy(Today) & "&TDate=" & Dmy(Today))
    End Function

    <Fact>
    Public Sub ListsThePatientsOpenFeedbacksWhateverTheCaseOfTheNumber()
        Reset()
        Patient("PC1", "KATE CLOSING")
        Patient("PC2", "LEO OTHER")
        Admission("IC1", "PC1", "B1", Today.AddDays(-3), Today.AddHours(8))
        Admission("IC2", "PC2", "B1", Today.AddDays(-3), Today.AddHours(8))
        Feedback(1, "PC1", "I", "IC1", "N", "Y")
        Feedback(2, "PC1", "I", "IC1", "N", "Y", Closed:="Y")
        Feedback(3, "PC2", "I", "IC2", "N", "Y")
        ' A lowercase number padded with spaces, which the test still expects to match PC1.
        Dim sHtml As String = Open("I", " pc1 ")
        Assert.Contains("KATE CLOSING", sHtml)
        Assert.Contains("Verified", sHtml)
        Assert.Contains("<input type ='hidden' id='hdnPfbSlNo' value='1' />", sHtml)
        ' Feedback 2 was added with Closed:="Y" and must not appear as a hidden row value.
        Assert.DoesNotContain("value='2'", sHtml)
        Assert.DoesNotContain("LEO OTHER", sHtml)
    End Sub

    <Fact>
    Public Sub PendingStatusComesBeforeVerification()
        Reset()
        Patient("PC3", "MIA WAITING")
        Visit("VC3", "PC3", "DR1", Today.AddHours(10), "C")
        Feedback(1, "PC3", "O", "VC3", "Y", "Y")
        Dim sHtml As String = Open("O")
        Assert.Contains("MIA WAITING", sHtml)
        ' The angle brackets pin the match to a whole cell text, so words such as "Unverified"
        ' cannot satisfy it.
        Assert.Contains(">Pending<", sHtml)
        Assert.DoesNotContain(">Verified<", sHtml)
    End Sub

End Class
