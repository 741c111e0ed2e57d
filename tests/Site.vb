Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The started site, its database and the rows every test starts from: user U1 of hospital H1,
''' linked to employee E1, who holds the room right on bed B1, the OPD-type right on OPD1 (patient
''' type GEN) and the feedback group G1. Doctor DR1 works in department D1, DR2 in D2.
''' </summary>
Public Module Site

    Public ReadOnly SiteUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")
    Public ReadOnly SiteDb As String = If(Environment.GetEnvironmentVariable("SITE_DB"), "Server=127.0.0.1;Port=3307;Database=cas;User ID=cas;Password=cas")

    Public Function Dmy(ByVal Value As Date) As String
        Return Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Runs Sql with Values as @p0, @p1, ...</summary>
    Public Sub Exec(ByVal Sql As String, ByVal ParamArray Values() As Object)
        Using oCon As New MySqlConnection(SiteDb)
            oCon.Open()
            Using oCmd As New MySqlCommand(Sql, oCon)
                For i As Integer = 0 To Values.Length - 1
                    oCmd.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                oCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Empties every table, then puts in the rows that every test starts from.</summary>
    Public Sub Reset(Optional ByVal AppointmentMode As Integer = 0, Optional ByVal OpdRoom As String = "N")
        For Each sTable As String In {"HOSPITALSETTINGS", "HOSPITAL", "USERMENURIGHTS", "PATIENT", "DEPARTMENT", "SPECIALITY", "DOCTOR", "BED", "IPADMISS", "DISREQUESTDETL", "VISITDETL",
                                      "OPDMASTER", "EMPMASTER", "USEREMPLINK", "PFROOMRIGHTS", "PFOPDTYPERIGHTS", "PFGROUPRIGHTS", "PFBFORM", "PFBMAST", "PFBDETL", "PFOPTION"}
            Exec("DELETE FROM " & sTable)
        Next
        Exec("INSERT INTO HOSPITALSETTINGS VALUES (@p0, @p1)", "img", AppointmentMode)
        Exec("INSERT INTO HOSPITAL VALUES (@p0, @p1)", "H1", OpdRoom)
        Exec("INSERT INTO EMPMASTER VALUES (@p0, @p1), (@p2, @p3)", "E1", "ANNA MARY", "E2", "HANNAH")
        Exec("INSERT INTO USEREMPLINK VALUES (@p0, @p1)", "U1", "E1")
        Exec("INSERT INTO PFROOMRIGHTS VALUES (@p0, @p1)", "E1", "B1")
        Exec("INSERT INTO OPDMASTER VALUES (@p0, @p1)", "OPD1", "GEN")
        Exec("INSERT INTO PFOPDTYPERIGHTS VALUES (@p0, @p1)", "E1", "OPD1")
        Exec("INSERT INTO PFGROUPRIGHTS VALUES (@p0, @p1)", "E1", "G1")
        Exec("INSERT INTO DEPARTMENT VALUES (@p0, @p1), (@p2, @p3)", "D1", "Cardiology", "D2", "Surgery")
        Exec("INSERT INTO SPECIALITY VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", "S1", "Cardiac", "D1", "S2", "General", "D2")
        Exec("INSERT INTO DOCTOR VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", "DR1", "HOUSE", "S1", "DR2", "GREY", "S2")
        Exec("INSERT INTO BED VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", "B1", "101A", "Single", "B2", "202B", "Ward")
        Exec("INSERT INTO PFBFORM VALUES (@p0, @p1)", 1, "discharge survey")
    End Sub

    Public Sub Patient(ByVal PtNo As String, ByVal Name As String, Optional ByVal PtCode As String = "GEN")
        Exec("INSERT INTO PATIENT (PT_NO, PTC_ALIAS, PTC_PTNAME, PTC_SEX, PTN_YEARAGE, PTN_MONTHAGE, PTN_DAYAGE, PTC_MOBILE, PT_CODE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
             PtNo, "Mr", Name, "M", 30, 0, 0, "555", PtCode)
    End Sub

    Public Sub Admission(ByVal IpNo As String, ByVal PtNo As String, ByVal Bed As String, ByVal Admitted As Date, Optional ByVal Discharged As Date? = Nothing, Optional ByVal DischargeRequested As String = Nothing)
        Exec("INSERT INTO IPADMISS (IP_NO, PT_NO, BD_CODE, DO_CODE, IPD_DATE, IPD_DISC, IPC_DICREQSTATUS) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
             IpNo, PtNo, Bed, "DR1", Admitted, Discharged, DischargeRequested)
    End Sub

    Public Sub Visit(ByVal VisitNo As String, ByVal PtNo As String, ByVal Doctor As String, ByVal VisitDate As Date, ByVal Status As String)
        Exec("INSERT INTO VISITDETL VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", VisitNo, PtNo, Doctor, VisitDate, "R", 7, Status)
    End Sub

    ''' <summary>A feedback of Type "I" (for admission IpOrVisit) or "O" (for visit IpOrVisit).</summary>
    Public Sub Feedback(ByVal SlNo As Integer, ByVal PtNo As String, ByVal Type As String, ByVal IpOrVisit As String, ByVal Pending As String, ByVal Verified As String, Optional ByVal Cancelled As String = "N", Optional ByVal Closed As String = "N")
        Exec("INSERT INTO PFBMAST VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)", SlNo, 1, PtNo, Type, If(Type = "I", IpOrVisit, Nothing),
             If(Type = "O", IpOrVisit, Nothing), Date.Today, Date.Today, Pending, Verified, Cancelled, Closed)
    End Sub

    ''' <summary>A line of feedback SlNo whose action falls to Group; Done "Y" once taken.</summary>
    Public Sub ActionLine(ByVal SlNo As Integer, ByVal Group As String, ByVal Done As String)
        Exec("INSERT INTO PFBDETL VALUES (@p0, @p1, @p2)", SlNo, Group, Done)
    End Sub

    ''' <summary>Calls the page with Query, signed in as UserCode of H1 through the sign-in stand-in (Nothing: not signed in).</summary>
    Public Function CallPage(ByVal Query As String, Optional ByVal UserCode As String = "U1") As String
        Using oClient As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(SiteUrl)}
            If UserCode IsNot Nothing Then oClient.GetStringAsync("SignIn.axd?UserCode=" & UserCode & "&UserName=Tester&HoCode=H1").Wait()
            Return oClient.GetStringAsync("PFAjaxRequest.aspx?" & Query).Result
        End Using
    End Function

    ''' <summary>The numbers of a summary panel, in order.</summary>
    Public Function SummaryCounts(ByVal Html As String) As Integer()
        Return Regex.Matches(Html, "class='SummaryCount'[^>]*>(\d+)<").Cast(Of Match)().Select(Function(m) CInt(m.Groups(1).Value)).ToArray()
    End Function

End Module
