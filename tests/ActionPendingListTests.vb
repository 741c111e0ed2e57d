''' <summary>FB_GetActionPendingList: verified feedbacks whose actions wait on the user's groups.</summary>
Public Class ActionPendingListTests

    ''' <summary>
    ''' Read once when the class is first used, so every fixture date and every FDate/TDate filter
    ''' in this class comes from the same day, even if a run crosses midnight.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today

    Private Shared Function List(ByVal Group As String, Optional ByVal ActionPending As String = "") As String
        ' FDate and TDate are both today, so the range is one day. Group and ActionPending go into
        ' the query string unescaped, so they must not hold & or =. The empty default sends
        ' chkActionPending with no value.
        Return CallPage("Method=FB_GetActionPendingList&Type=I&Group=" & Group & "&chkActionPending=" & ActionPending & "&FDate=" & Dmy(Today) & "&TDate=" & Dmy(Today))
    End Function

    ''' <summary>A discharged patient with a verified feedback whose one line waits on G1.</summary>
    Private Shared Sub WaitingOnG1()
        Reset()
        Patient("AP1", "CAROL WAITING")
        Admission("IA1", "AP1", "B1", Today.AddDays(-3), Today.AddHours(8))
        Feedback(1, "AP1", "I", "IA1", "N", "Y")
        ActionLine(1, "G1", "N")
    End Sub

    <Fact>
    Public Sub ListsFeedbacksWaitingOnTheUsersGroupsAndCountsThem()
        ' AP2's only action line is on G2, and feedback 3 gets N as its last argument and no
        ' action line, so neither should bring DAVE into a list expected to hold only G1's rows.
        WaitingOnG1()
        Patient("AP2", "DAVE ELSEWHERE")
        Admission("IA2", "AP2", "B1", Today.AddDays(-3), Today.AddHours(8))
        Feedback(2, "AP2", "I", "IA2", "N", "Y")
        ActionLine(2, "G2", "N")
        Feedback(3, "AP2", "I", "IA2", "N", "N")
        Patient("AP4", "FAY & SON")
        Admission("IA4", "AP4", "B1", Today.AddDays(-3), Today.AddHours(8))
        Feedback(4, "AP4", "I", "IA4", "N", "Y")
        ActionLine(4, "G1", "N")
        Dim sHtml As String = List("..Select..")
        Assert.Contains("CAROL WAITING", sHtml)
        ' The page writes the name HTML-encoded, so the check looks for &amp; and not the raw
        ' ampersand.
        Assert.Contains("FAY &amp; SON", sHtml)
        Assert.DoesNotContain("DAVE ELSEWHERE", sHtml)
        Assert.Equal({3, 4}, SummaryCounts(sHtml))
    End Sub

    <Fact>
    Public Sub ChosenGroupMustBeOneOfTheUsers()
        WaitingOnG1()
        Assert.Contains("CAROL WAITING", List("G1"))
        ' The same fixture queried with G2 must drop CAROL, whose only action line is on G1.
        Assert.DoesNotContain("CAROL WAITING", List("G2"))
    End Sub

    <Fact>
    Public Sub NonDischargedRowsWithActionsTakenDoNotLoseTheList()
        WaitingOnG1()
        Patient("AP3", "EVE STAYING")
        Admission("IA3", "AP3", "B1", Today.AddDays(-3))
        Feedback(3, "AP3", "I", "IA3", "N", "Y")
        ActionLine(3, "G1", "N")
        ' A second line on the same feedback with Y as its last argument. With chkActionPending=Y
        ' and no group chosen, EVE must still be absent while CAROL stays.
        ActionLine(3, "G1", "Y")
        Dim sHtml As String = List("..Select..", "Y")
        Assert.Contains("CAROL WAITING", sHtml)
        Assert.DoesNotContain("EVE STAYING", sHtml)
        ' Choosing G1 together with the pending flag must still keep CAROL.
        Assert.Contains("CAROL WAITING", List("G1", "Y"))
    End Sub

End Class
