''' <summary>FB_GetFeedBacks: the pending table, the verification table and the summary.</summary>
Public Class FeedBacksTests

    ''' <summary>
    ''' Captured once per class, so fixture dates and the FDate/TDate range agree.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today

    Private Shared Function Feedbacks(ByVal Type As String, Optional ByVal ChkPending As String = "", Optional ByVal ChkCompleted As String = "") As String
        ' Status is fixed to All. Empty ChkPending or ChkCompleted send those flags with no value.
        Return CallPage("Method=FB_GetFeedBacks&Type=" & Type & "&Status=All&chkPending=" & ChkPending & "&chkCompleted=" & ChkCompleted & "&FDate=" & Dmy(Today) & "&TDate=" & Dmy(Today))
    End Function

    <Fact>
    Public Sub PendingTableKeepsRowsTheUserHasRightsOn()
        Reset()
        Patient("FO1", "FRANK PENDING", "GEN")
        ' Only the third argument differs from FO1 (VIP against GEN), and only the GEN patient is
        ' expected in the output.
        Patient("FO2", "GINA NORIGHTS", "VIP")
        Visit("VF1", "FO1", "DR1", Today.AddHours(10), "C")
        Visit("VF2", "FO2", "DR1", Today.AddHours(10), "C")
        Feedback(1, "FO1", "O", "VF1", "Y", "N")
        Feedback(2, "FO2", "O", "VF2", "Y", "N")
        Dim sHtml As String = Feedbacks("O")
        Assert.Contains("FRANK PENDING", sHtml)
        Assert.Contains("Discharge Survey", sHtml)
        Assert.DoesNotContain("GINA NORIGHTS", sHtml)
    End Sub

    <Fact>
    Public Sub VerificationTableKeepsEnteredFeedbacks()
        Reset()
        Patient("FO1", "FRANK PENDING")
        Patient("FO3", "HUGO ENTERED")
        Visit("VF1", "FO1", "DR1", Today.AddHours(10), "C")
        Visit("VF3", "FO3", "DR1", Today.AddHours(10), "C")
        Feedback(1, "FO1", "O", "VF1", "Y", "N")
        ' Fifth argument N, unlike Y for feedback 1, moves this row out of the pending table and
        ' into the verification table.
        Feedback(3, "FO3", "O", "VF3", "N", "N")
        ' Splits on the heading text. Part 0 is everything before it and part 1 everything after,
        ' so the asserts check which side of the heading each name falls on.
        Dim sParts() As String = Feedbacks("O").Split({"Feedbacks Verification"}, StringSplitOptions.None)
        Assert.DoesNotContain("HUGO ENTERED", sParts(0))
        Assert.Contains("HUGO ENTERED", sParts(1))
        Assert.Contains("Unverified", sParts(1))
        Assert.DoesNotContain("FRANK PENDING", sParts(1))
    End Sub

    <Fact>
    Public Sub NonDischargedRowsJoinTheNumberingAndTheirOwnBox()
        Reset()
        Patient("FI1", "IRIS DISCHARGED")
        Patient("FI2", "JACK ADMITTED")
        Admission("IF1", "FI1", "B1", Today.AddDays(-3), Today.AddHours(8))
        ' IF2 gets no second date, unlike IF1.
        Admission("IF2", "FI2", "B1", Today.AddDays(-3))
        Feedback(1, "FI1", "I", "IF1", "Y", "N")
        Feedback(2, "FI2", "I", "IF2", "Y", "N")
        ' The cancelled feedback on the same admission as feedback 2.
        Feedback(3, "FI2", "I", "IF2", "N", "N", Cancelled:="Y")
        Dim sWithout As String = Feedbacks("I")
        Assert.DoesNotContain("JACK ADMITTED", sWithout)
        ' Seven counts. With no flags, JACK's rows are left out and the first and last counts are
        ' 1.
        Assert.Equal({1, 0, 0, 0, 0, 0, 1}, SummaryCounts(sWithout))
        Dim sWith As String = Feedbacks("I", "Y")
        ' With chkPending=Y, JACK's row is numbered 2 after IRIS's, so both rows share one
        ' sequence.
        Assert.Matches("<td>2</td>\s*<td style='white-space:initial;'>FI2</td>", sWith)
        ' The sixth count becomes 1, and the first and last rise to 2.
        Assert.Equal({2, 0, 0, 0, 0, 1, 2}, SummaryCounts(sWith))
        ' Adding chkCompleted=Y raises the fourth count to 1, the sixth to 2 and the last to 3.
        ' The only row not yet counted is the cancelled feedback 3.
        Assert.Equal({2, 0, 0, 1, 0, 2, 3}, SummaryCounts(Feedbacks("I", "Y", "Y")))
    End Sub

End Class
