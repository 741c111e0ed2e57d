''' <summary>FB_GetPatientsForFbGeneration: the front desk's lists with their feedback counts.</summary>
Public Class FbGenerationTests

    ''' <summary>
    ''' Captured once per class, so every fixture date and FDate below use the same day.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today

    Private Shared Function Desk(ByVal Type As String) As String
        ' Only FDate is sent. These lists take no TDate.
        Return CallPage("Method=FB_GetPatientsForFbGeneration&Type=" & Type & "&FDate=" & Dmy(Today))
    End Function

    <Fact>
    Public Sub AdmittedListKeepsThoseAdmittedByTheDateAndNotDischarged()
        Reset()
        Patient("G1", "NINA ADMITTED")
        Patient("G2", "OTTO TOMORROW")
        Patient("G3", "PAUL DISCHARGED")
        ' Admitted at 23:00 today, so the filter must take in the whole of the FDate day.
        Admission("IG1", "G1", "B1", Today.AddHours(23))
        ' Admitted tomorrow, after FDate, so expected to be left out.
        Admission("IG2", "G2", "B1", Today.AddDays(1))
        ' Has a second date, yesterday, and is expected to be absent from the admitted list.
        Admission("IG3", "G3", "B1", Today.AddDays(-5), Today.AddDays(-1))
        Feedback(1, "G1", "I", "IG1", "Y", "N")
        Dim sHtml As String = Desk("I")
        ' [\s\S]* spans line breaks, so this only checks that a cell reading 1 comes somewhere
        ' after IG1's number.
        Assert.Matches("<td id='ip_No'>IG1</td>[\s\S]*<td style='text-align: center;'>1</td>", sHtml)
        Assert.DoesNotContain("OTTO TOMORROW", sHtml)
        Assert.DoesNotContain("PAUL DISCHARGED", sHtml)
    End Sub

    <Fact>
    Public Sub DischargeListKeepsRequestsOfThatDay()
        Reset()
        Patient("G4", "QUINN TODAY")
        Patient("G5", "ROSA YESTERDAY")
        Admission("IG4", "G4", "B1", Today.AddDays(-5), DischargeRequested:="Y")
        Admission("IG5", "G5", "B1", Today.AddDays(-5), DischargeRequested:="Y")
        ' Two raw rows: IG4 at 15:00 today and IG5 a day earlier. Only IG4's falls on the desk
        ' date.
        Exec("INSERT INTO DISREQUESTDETL VALUES (@p0, @p1), (@p2, @p3)", "IG4", Today.AddHours(15), "IG5", Today.AddDays(-1))
        Dim sHtml As String = Desk("D")
        Assert.Contains("QUINN TODAY", sHtml)
        Assert.DoesNotContain("ROSA YESTERDAY", sHtml)
    End Sub

    <Fact>
    Public Sub VisitListKeepsTodaysVisitsInOpenStatuses()
        Reset()
        Patient("G6", "SAM CONSULTED")
        Patient("G7", "TINA CANCELLED")
        Patient("G8", "UMA YESTERDAY")
        Visit("VG6", "G6", "DR1", Today.AddHours(9), "C")
        ' Status X, unlike C, is expected to be left out. VG8 drops out by its date, not its
        ' status.
        Visit("VG7", "G7", "DR1", Today.AddHours(9), "X")
        Visit("VG8", "G8", "DR1", Today.AddDays(-1), "V")
        Dim sHtml As String = Desk("O")
        Assert.Contains("SAM CONSULTED", sHtml)
        Assert.Contains("Consulted", sHtml)
        Assert.DoesNotContain("TINA CANCELLED", sHtml)
        Assert.DoesNotContain("UMA YESTERDAY", sHtml)
    End Sub

End Class
