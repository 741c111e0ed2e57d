Imports System.IO

''' <summary>FB_GetPatientsList: the feedback-entry patient lists and their summary.</summary>
Public Class PatientsListTests

    ''' <summary>
    ''' A shared read-only field is set once for the class, so every test here, and every seeded
    ''' row, uses the same date.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today

    ''' <summary>
    ''' "..Select.." stands for no OPD or department chosen, and FDate defaults to today as
    ''' dd/MM/yyyy. A UserCode of Nothing skips sign-in. The parts are joined unescaped.
    ''' </summary>
    Private Shared Function List(ByVal Type As String, Optional ByVal OPD As String = "..Select..", Optional ByVal Dept As String = "..Select..", Optional ByVal FDate As String = Nothing, Optional ByVal UserCode As String = "U1") As String
        Return CallPage("Method=FB_GetPatientsList&Type=" & Type & "&OPD=" & OPD & "&Dept=" & Dept & "&FDate=" & If(FDate, Dmy(Today)), UserCode)
    End Function

    <Fact>
    Public Sub InPatientListKeepsOnlyBedsInTheUsersRoomRights()
        Reset()
        Patient("PL1", "ALICE & ROOM")
        Patient("PL2", "BOB WARD")
        ' Both admissions are open, but only B1 lies in E1's room rights, so IP2 on B2 is left
        ' out.
        Admission("IP1", "PL1", "B1", Today.AddDays(-2))
        Admission("IP2", "PL2", "B2", Today.AddDays(-2))
        Dim sHtml As String = List("I")
        Assert.Contains("ALICE &amp; ROOM", sHtml)
        Assert.Contains("<td id='ip_No' style=' white-space:initial;'>IP1</td>", sHtml)
        Assert.DoesNotContain("BOB WARD", sHtml)
    End Sub

    ''' <summary>
    ''' Room sets the hospital's OPD-room flag. E1's OPD-type right covers OPD1 (type GEN), so OB,
    ''' of type VIP, shows only when Room is "Y". Choosing D1 hides OC, whose doctor DR2 works in
    ''' D2.
    ''' </summary>
    <Theory>
    <InlineData("N", "..Select..", "..Select..", True, False, True)>
    <InlineData("Y", "..Select..", "..Select..", True, True, True)>
    <InlineData("N", "OPD1", "..Select..", True, False, True)>
    <InlineData("N", "..Select..", "D1", True, False, False)>
    <InlineData("Y", "OPD1", "D1", True, True, False)>
    Public Sub OutPatientListFollowsOpdDeptAndRoomSetting(ByVal Room As String, ByVal OPD As String, ByVal Dept As String, ByVal RightsD1 As Boolean, ByVal NoRightsD1 As Boolean, ByVal RightsD2 As Boolean)
        Reset(OpdRoom:=Room)
        Patient("OA", "RIGHTS DONE", "GEN")
        Patient("OB", "NORIGHTS DONE", "VIP")
        Patient("OC", "RIGHTS SURGERY", "GEN")
        ' Status "X" must be absent in every row of the theory, whatever the filters.
        Patient("OD", "CANCELLED VISIT", "GEN")
        Visit("VA", "OA", "DR1", Today.AddHours(9), "C")
        Visit("VB", "OB", "DR1", Today.AddHours(9), "V")
        Visit("VC", "OC", "DR2", Today.AddHours(9), "O")
        Visit("VD", "OD", "DR1", Today.AddHours(9), "X")
        Dim sHtml As String = List("O", OPD, Dept)
        Assert.Equal(RightsD1, sHtml.Contains("RIGHTS DONE"))
        Assert.Equal(NoRightsD1, sHtml.Contains("NORIGHTS DONE"))
        Assert.Equal(RightsD2, sHtml.Contains("RIGHTS SURGERY"))
        Assert.DoesNotContain("CANCELLED VISIT", sHtml)
    End Sub

    ''' <summary>
    ''' AppointmentMode lands in HOSPITALSETTINGS. Visit stores token 7, so both the header and the
    ''' 7 appear only in mode 1.
    ''' </summary>
    <Theory>
    <InlineData(1, True)>
    <InlineData(0, False)>
    Public Sub TokenColumnsOnlyInTokenMode(ByVal AppointmentMode As Integer, ByVal Shown As Boolean)
        Reset(AppointmentMode)
        Patient("OT", "TOKEN HOLDER")
        Visit("VT", "OT", "DR1", Today.AddHours(9), "V")
        Dim sHtml As String = List("O")
        Assert.Contains("TOKEN HOLDER", sHtml)
        Assert.Equal(Shown, sHtml.Contains("<th>Token</th>"))
        Assert.Equal(Shown, sHtml.Contains("<td style='white-space:initial;'>7</td>"))
    End Sub

    <Fact>
    Public Sub SummaryCountsEachFeedbackOnceAndAddsThemUp()
        Reset()
        Patient("PS", "SUMMED UP")
        ' Admitted four days ago and discharged today at 08:00.
        Admission("IPS", "PS", "B1", Today.AddDays(-4), Today.AddHours(8))
        Feedback(1, "PS", "I", "IPS", "Y", "N")
        Feedback(2, "PS", "I", "IPS", "N", "Y")
        Feedback(3, "PS", "I", "IPS", "N", "N")
        Feedback(4, "PS", "I", "IPS", "N", "N", Cancelled:="Y")
        Feedback(5, "PS", "I", "IPS", "N", "Y", Closed:="Y")
        Feedback(6, "PS", "I", "IPS", "Y", "N", Cancelled:="Y")
        ' The six split into one pending (1), one verified (2), one with no flag (3), one closed
        ' (5) and two cancelled (4, 6). Those counts add up to the last number, 6. So 6 counts
        ' only as cancelled despite Pending "Y", and 5 counts only as closed.
        Assert.Equal({1, 1, 1, 2, 1, 6}, SummaryCounts(List("I")))
    End Sub

    <Fact>
    Public Sub UnparsableDateFallsBackToToday()
        Reset()
        Patient("PD", "GONE HOME")
        Admission("IPD", "PD", "B1", Today.AddDays(-4), Today.AddHours(8))
        ' "31/02/xx" cannot be parsed, yet today's discharge still appears in the "DP" list, so
        ' the page used today's date.
        Assert.Contains("GONE HOME", List("DP", FDate:="31/02/xx"))
    End Sub

    <Fact>
    Public Sub WithoutSignInWritesNothingAndLogs()
        Reset()
        ' The path climbs from the test output folder into src/App_Data, so the log the site
        ' writes must be reachable there.
        Dim sLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src", "App_Data", "error.log")
        ' The file length is taken before the call, and a missing file counts as 0, so only text
        ' logged by this request is searched.
        Dim iBefore As Long = If(File.Exists(sLog), New FileInfo(sLog).Length, 0)
        Assert.Equal("", List("O", UserCode:=Nothing))
        Assert.Contains("FB_GetPatientsList", File.ReadAllText(sLog).Substring(CInt(iBefore)))
    End Sub

End Class
