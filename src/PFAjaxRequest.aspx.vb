' Serves AJAX requests from the feedback screens. Page_Load reads the request value Method and
' hands the other request values to the matching handler. FB_GetPatientsList asks
' PatientFeedBackBLL for one of four patient lists: current in-patients, out-patient visits in a
' date range, in-patients discharged in a range, or in-patients with a discharge request on one
' day. Each list is narrowed by SQL conditions built from the session user and the chosen OPD and
' department. The list is rendered as an HTML table, a panel of feedback counts is added, and the
' whole fragment goes to the response in one write; an exception is logged and leaves the fragment
' unwritten.
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System
Imports System.Data
Imports System.Web.UI.Page
Imports System.Linq
Imports System.Web.UI
Imports System.Reflection


Partial Public Class PFAjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Answers the AJAX call named by the request value Method; an unknown Method writes nothing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The match is exact and case-sensitive, so a Method value differing only in letter case
        ' falls through to no handler.
        Select Case Request("Method")
            Case "FB_GetPatientsList"
                ' HideAction is not passed and keeps its default of False. The dates are read
                ' again inside the handler from the request values FDate and TDate.
                FB_GetPatientsList(Request("FDate"), Request("Type"), Request("OPD"), Request("Dept"))
            Case "FB_GetActionPendingList"
                FB_GetActionPendingList(Request("FDate"), Request("TDate"), Request("Type"), Request("Group"), Request("chkActionPending"))
            Case "EMR_EmployeeList"
                EMR_EmployeeList(Request("Word"))
            Case "FB_GetOptionList"
                FB_GetOptionList(Request("Word"))
            Case "FB_GetFeedBacks"
                FB_GetFeedBacks(Request("FDate"), Request("TDate"), Request("Type"), Request("Status"), Request("chkPending"), Request("chkCompleted"))
            Case "FB_GetPendingFeedBacksForCancel"
                FB_GetPendingFeedBacksForCancel(Request("FDate"), Request("TDate"), Request("Type"), Request("PatientId"), Request("Flag"), Request("Mode"))
            Case "FB_GetPatientsForFbGeneration"
                FB_GetPatientsForFbGeneration(Request("FDate"), Request("Type"))
            Case "EMR_LoadPatientInfo"
                EMR_LoadPatientInfo(Request("PatientNo"), Request("CallFrom"))
            Case "EMR_GetDateTime"
                EMR_GetDateTime()
        End Select
    End Sub

    ''' <summary>
    ''' Builds one HTML fragment in a StringBuilder: a patient table chosen by Type ("I", "O", "DP"
    ''' or "D"), then a summary panel of feedback counts. The fragment is written with a single
    ''' Response.Write at the end of the Try, so a failure part way through writes none of it. For a
    ''' Type outside the four cases, no table is built and only the summary panel is produced. The
    ''' summary uses dDate and DTo whatever Type was.
    ''' </summary>
    Private Sub FB_GetPatientsList(ByVal FromDate As String, ByVal Type As String, ByVal OPD As String, ByVal Dept As String, Optional ByVal HideAction As Boolean = False)
        Dim GenFun As New GenFunction()
        Dim oPFeedBackBLL As New PatientFeedBackBLL
        Dim oOutPatientBLL As New OutPatientBLL
        Dim oAppointmentBLL As New AppointmentBLL
        Dim oInPatientBLL As New InPatientBLL
        ' The three tables start empty, so a case that never fills one still has a usable
        ' DataTable.
        Dim oOutPList, oInPListDis, oInPList As New DataTable
        Dim strBuild As New System.Text.StringBuilder
        ' dDate is the start and DTo the end of the range. Both default to today when the request
        ' value is blank or does not parse as dd/MM/yyyy.
        Dim dDate, DTo As DateTime
        Dim iRcount As Integer
        ' Holds the data-* attribute text for the hidden cancel image of one row. It is reset
        ' before and after each row so that no row inherits another row's values.
        Dim strDataAttributes As String = ""
        iRcount = 0
        Dim oSettingsBLL As New SettingsBLL
        Dim oHospitalSettingsDto As New HospitalSettingsDto
        Dim oReferenceBll As New ReferenceBLL
        Dim oInvestigationBLL As New InvestigationBLL
        Dim oDoctorBLL As New DoctorBLL

        ' Index used when splitting an out-patient visit date into its parts.
        Dim iPart As Integer

        Try
            ' A blank FDate and an FDate that fails to parse are treated alike: both give today.
            If (Request("FDate") = "") Then
                dDate = DateTime.Today
            ElseIf (GenFun.ConvertToDate(Request("FDate"), dDate, "dd/MM/yyyy") = False) Then
                dDate = DateTime.Today
            End If
            ' TDate follows the same rule as FDate. Nothing here checks that DTo is on or after
            ' dDate, so a reversed pair passes through to the queries unchanged.
            If (Request("TDate") = "") Then
                DTo = DateTime.Today
            ElseIf (GenFun.ConvertToDate(Request("TDate"), DTo, "dd/MM/yyyy") = False) Then
                DTo = DateTime.Today
            End If
            ' The hospital settings supply WebImagePath for patient photos and AppointmentMode,
            ' which decides whether the out-patient table has a Token column.
            oHospitalSettingsDto = oSettingsBLL.GetHospitalSettings()
            ' Each case fills the StringBuilder with its own table markup. Only the summary panel
            ' after the Select is shared by all cases.
            Select Case Type
                Case "I"
                    ' In-patients still admitted (no discharge date) whose bed appears in
                    ' PFROOMRIGHTS for an employee linked to the session user in USEREMPLINK. The
                    ' date is passed to the BLL, but this condition adds no date range.
                    oInPList = oPFeedBackBLL.GetInPatientListFrontDesk(dDate, " AND  IPADMISS.IPD_DISC is   null AND  BED.BD_CODE in(SELECT BD_CODE FROM PFROOMRIGHTS WHERE EM_CODE in (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Session("UserCode") & "' ) )")

                    ' The in-patient and discharged tables both use the ids DivDashBoardIP and
                    ' tblIpList, so any one response carries just one of them.
                    strBuild.AppendLine("<div id='DivDashBoardIP' class='LGShadow' >")
                    If Type = "O" Then
                        strBuild.AppendLine("   <h1> <span class='SelList'>Out Patient</span>  </h1>")
                    ElseIf Type = "I" Then
                        strBuild.AppendLine("   <h1> <span class='SelList'>In Patient</span>  </h1>")
                    End If
                    strBuild.AppendLine("   " & vbTab & "<div id='DivInPatListPending' style='width: 100%; '>")
                    strBuild.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='0' class='CommonTable' id='tblIpList' >")
                    strBuild.AppendLine("    <thead>")
                    strBuild.AppendLine("      <tr>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th align='left'>Sl#</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th>Patient ID</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Patient Name </th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Age/Gender</th>")
                    strBuild.AppendLine("        <th style='min-width: 100px;'>Doctor</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th>IP #</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style=''>Bed #</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style=''>Room Type</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style=' white-space:initial;'>Admitted Date</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style=''>Enter Feedback</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("      </tr>")
                    strBuild.AppendLine("     </thead>")
                    ' Row numbers restart at 1 for this table. The same counter later decides
                    ' whether the "No In Patients" row is written.
                    iRcount = 0

                    ' Select() with no filter returns every row of the list in its stored order.
                    For Each Drow As DataRow In oInPList.Select()

                        iRcount = iRcount + 1
                        strBuild.AppendLine("<tr>")
                        ' Every row's checkbox has the same id chkTick. The classes chk and
                        ' chkList are what separate rows from each other.
                        strBuild.AppendLine("<td>  <input id='chkTick' class='chk chkList'  !important;' type='checkbox' /></td>")
                        strBuild.AppendLine("<td>" & iRcount & "</td>")
                        strBuild.AppendLine("<td></td>")
                        ' The id pt_No is repeated on each row, like chkTick.
                        strBuild.AppendLine("<td id='pt_No' style=' white-space:initial;'>" & Drow("pt_no") & "</td>")
                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td></td>")
                        ' With no photo file name, a fixed placeholder image is shown. Otherwise
                        ' the image URL is WebImagePath + "/PatientPhoto/" + the stored name.
                        If (IsDBNull(Drow("PatientPhoto"))) Then
                            strBuild.AppendLine("<td style=''><img src='../img/nophoto.png' class='PInfoTd' style='width:20px;' id='imgPatient'/>")
                        Else
                            strBuild.AppendLine("<td style=' max-width: 100px; text-overflow:ellipsis;white-space: no-wrap;'><img src='" & oHospitalSettingsDto.WebImagePath & "/PatientPhoto/" & Drow("PatientPhoto") & "' class='PInfoTd' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        ' The count column is compared as the string "0". Any other value shows
                        ' the name followed by a badge with that count; a count of "3" gives the
                        ' name and a superscript badge reading 3.
                        If Drow("count") = "0" Then
                            strBuild.AppendLine(HtmlText(Drow("PatientName")) & "</td>")
                        Else
                            strBuild.AppendLine(HtmlText(Drow("PatientName")) & "&nbsp;<span class='UserName' style='border-radius:10px 10px 10px 10px;vertical-align: super;padding-right: 10px;margin-left:10px'>" & Drow("count") & "</span></td>")
                        End If

                        ' The age text combines years, months and days, and each part appears only
                        ' when its column is non-null and greater than zero. Year 4, month 0, day
                        ' 12 gives "4Y 12D", with the numbers in orange spans. All three at zero
                        ' or null leave the text empty, so the cell shows only " / " and the
                        ' gender.
                        Dim Pt_Age As String = ""
                        ' The null check must come first because comparing DBNull with 0 would
                        ' raise and end the whole request in the Catch.
                        If Not IsDBNull(Drow("PTN_YEARAGE")) Then
                            If Drow("PTN_YEARAGE") > 0 Then
                                Pt_Age = "<span style='color:orangered;white-space:initial;'>" & Drow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If

                        ' Month and day parts are appended with &=, so they follow the year part
                        ' in order Y, M, D.
                        If Not IsDBNull(Drow("PTN_MONTHAGE")) Then
                            If Drow("PTN_MONTHAGE") > 0 Then
                                Pt_Age &= "<span style='color:orangered;white-space:initial;'>" & Drow("PTN_MONTHAGE") & "</span>" & "M "
                            End If

                        End If
                        If Not IsDBNull(Drow("PTN_DAYAGE")) Then
                            If Drow("PTN_DAYAGE") > 0 Then
                                Pt_Age &= "<span style='color:orangered;white-space:initial;'>" & Drow("PTN_DAYAGE") & "</span>" & "D"
                            End If
                        End If

                        strBuild.AppendLine("<td></td>")
                        ' GetGender turns the stored sex code into display text.
                        strBuild.AppendLine("<td style=''>" + Pt_Age + " / " + GetGender(Drow("PTC_SEX")) + "</td>")

                        ' The "Dr. " prefix is added only when a doctor name exists; otherwise the
                        ' cell is left empty so the column count stays the same.
                        If Not IsDBNull(Drow("DoctorName")) Then
                            strBuild.AppendLine("<td style='max-width: 100px; text-overflow:ellipsis;' >Dr. " & Drow("DoctorName") & "</td>")
                        Else
                            strBuild.AppendLine("<td ></td>")
                        End If
                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td id='ip_No' style=' white-space:initial;'>" & Drow("IP_NO") & "</td>")

                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td style=''>" & Drow("BedNo") & "</td>")
                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td style=''>" & Drow("RoomType") & "</td>")
                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td id='admit_Date' style=' '>" & Drow("AdmitDate") & "</td>")
                        strBuild.AppendLine("<td></td>")
                        ' The attributes are carried on a hidden image of class PLink. For an
                        ' in-patient, data-vscSlNo is written empty while data-ipno and
                        ' data-doCode come from the row.
                        strDataAttributes = ""

                        strDataAttributes = strDataAttributes & "data-ptno='" & Drow("pt_no") & "' "
                        strDataAttributes = strDataAttributes & "data-ipno='" & Drow("IP_NO") & "' "
                        strDataAttributes = strDataAttributes & "data-adDate='" & Drow("AdmitDate") & "' "
                        strDataAttributes = strDataAttributes & "data-vscSlNo='' "
                        strDataAttributes = strDataAttributes & "data-doCode='" & Drow("DO_CODE") & "' "
                        ' Every row gets a button with the same id Attach. The row's identity
                        ' travels only through the cells and the data attributes of the image
                        ' beside it.
                        strBuild.AppendLine("<td ><input type='button' style='font-weight: normal;left: 0px; '  class='Attach NewButton'   id='Attach' value='Feedback Entry' /></td>")
                        strBuild.AppendLine("<td  ><img src='../Img/Clear.png' style='display:none' class='PLink' " & strDataAttributes & " title='Cancel Patient Feedback'></td>")
                        strDataAttributes = ""

                        strBuild.AppendLine("</tr>")
                    Next
                    ' With no rows, a single full-width row spanning 19 columns carries the empty
                    ' message instead.
                    If (iRcount = 0) Then
                        strBuild.AppendLine("<tr>")
                        strBuild.AppendLine("<td colspan='19' style='text-align:center;white-space:initial;'>No In Patients !</td>")
                        strBuild.AppendLine("</tr>")
                    End If
                    ' No <tbody> is opened in this case, so this closing tag has no matching
                    ' opening tag.
                    strBuild.AppendLine("     </tbody >")

                    strBuild.AppendLine("      </table>")
                    strBuild.AppendLine("    </div>")
                    strBuild.AppendLine(" </div>")
                ' Out-patient visits. The rows are chosen by a date range plus optional OPD and
                ' department filters, and by whether OPD rights apply.
                Case "O"

                    ' "N" means the OPD-rights condition is added to the query; any other value
                    ' returned by GetPFOPDRoomSettings leaves it out. A missing HoCode session
                    ' value raises on ToString and sends the request to the Catch.
                    Dim strPFOPDroomSettings As String = "N"

                    strPFOPDroomSettings = oPFeedBackBLL.GetPFOPDRoomSettings(Session("HoCode").ToString())


                    ' This parse gives the same dDate and DTo as the one at the top of the Try.
                    If (Request("FDate") = "") Then
                        dDate = DateTime.Today
                    ElseIf (GenFun.ConvertToDate(Request("FDate"), dDate, "dd/MM/yyyy") = False) Then
                        dDate = DateTime.Today
                    End If
                    If (Request("TDate") = "") Then
                        DTo = DateTime.Today
                    ElseIf (GenFun.ConvertToDate(Request("TDate"), DTo, "dd/MM/yyyy") = False) Then
                        DTo = DateTime.Today
                    End If

                    ' Single quotes are doubled because OPD and Dept are placed inside SQL string
                    ' literals, so a value such as O'B becomes O''B and the literal stays closed.
                    OPD = Replace(OPD, "'", "''")
                    Dept = Replace(Dept, "'", "''")

                    ' "..Select.." is the value meaning nothing was chosen. With OPD, Dept or both
                    ' chosen, or neither, one of four query shapes is used, each with a version
                    ' for the OPD-rights setting.
                    If (OPD <> "..Select..") And (Dept <> "..Select..") Then
                        ' All four shapes share the same date condition: vsd_date from dDate
                        ' 00:00:00 to DTo 23:59:59, with both days formatted dd/MM/yyyy under the
                        ' invariant culture. FDate and TDate on the same day therefore cover that
                        ' whole day.
                        If (strPFOPDroomSettings = "N") Then
                            ' Both filters, with rights: the patient must belong to the chosen
                            ' OPD, that OPD must be in PFOPDTYPERIGHTS for an employee linked to
                            ' the session user, and the doctor's speciality must belong to the
                            ' chosen department.
                            oOutPList = oPFeedBackBLL.GetOutPatientList(dDate, " AND  visitdetl.vsd_date between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  AND PATIENT.PT_CODE in (SELECT PTC_CODE FROM OPDMASTER WHERE OPDC_CODE='" & OPD & "' AND OPDC_CODE IN (SELECT OPDC_CODE FROM PFOPDTYPERIGHTS WHERE EM_CODE IN (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Session("UserCode") & "'    )))   AND DOCTOR.SP_CODE in (SELECT SP_CODE from speciality where SPECIALITY.DP_CODE ='" & Dept & "')")
                        Else
                            ' With OPD rights off, only the department condition is added to the
                            ' date range, and the chosen OPD is not part of this query.
                            oOutPList = oPFeedBackBLL.GetOutPatientList(dDate, " AND  visitdetl.vsd_date between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  AND DOCTOR.SP_CODE in (SELECT SP_CODE from speciality where SPECIALITY.DP_CODE ='" & Dept & "')")


                        End If


                    ElseIf OPD <> "..Select.." Then

                        ' OPD only, with rights: the patient's OPD must equal the chosen one and
                        ' be among the user's permitted OPD types.
                        If (strPFOPDroomSettings = "N") Then
                            oOutPList = oPFeedBackBLL.GetOutPatientList(dDate, " AND  visitdetl.vsd_date between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') AND PATIENT.PT_CODE in (SELECT PTC_CODE FROM OPDMASTER WHERE OPDC_CODE='" & OPD & "' AND OPDC_CODE IN (SELECT OPDC_CODE FROM PFOPDTYPERIGHTS WHERE EM_CODE IN (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Session("UserCode") & "'    )))   ")
                        Else
                            ' OPD only, without rights: the query has just the date range.
                            oOutPList = oPFeedBackBLL.GetOutPatientList(dDate, " AND  visitdetl.vsd_date between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')")


                        End If


                    ElseIf Dept <> "..Select.." Then

                        ' Department only, with rights: the patient may be in any OPD the user is
                        ' permitted, and the doctor's speciality must be in the chosen department.
                        If (strPFOPDroomSettings = "N") Then
                            oOutPList = oPFeedBackBLL.GetOutPatientList(dDate, " AND  visitdetl.vsd_date between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') AND PATIENT.PT_CODE in (SELECT PTC_CODE FROM OPDMASTER WHERE  OPDC_CODE IN (SELECT OPDC_CODE FROM PFOPDTYPERIGHTS WHERE EM_CODE IN (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Session("UserCode") & "'    )))   AND DOCTOR.SP_CODE in (SELECT SP_CODE from speciality where SPECIALITY.DP_CODE ='" & Dept & "')")
                        Else
                            ' Department only, without rights: the department condition is added
                            ' to the date range.
                            oOutPList = oPFeedBackBLL.GetOutPatientList(dDate, " AND  visitdetl.vsd_date between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') AND DOCTOR.SP_CODE in (SELECT SP_CODE from speciality where SPECIALITY.DP_CODE ='" & Dept & "')")

                        End If

                    Else
                        ' No OPD and no department: rights mode limits to the user's permitted OPD
                        ' types, and the other mode takes every visit in the range.
                        If (strPFOPDroomSettings = "N") Then
                            oOutPList = oPFeedBackBLL.GetOutPatientList(dDate, " AND  visitdetl.vsd_date between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') AND PATIENT.PT_CODE in (SELECT PTC_CODE FROM OPDMASTER WHERE OPDC_CODE IN (SELECT OPDC_CODE FROM PFOPDTYPERIGHTS WHERE EM_CODE IN (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Session("UserCode") & "'    )))")
                        Else
                            oOutPList = oPFeedBackBLL.GetOutPatientList(dDate, " AND  visitdetl.vsd_date between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') ")

                        End If

                    End If


                    ' The out-patient table reuses the ids DivDashBoardIP and tblIpList, so the
                    ' page can place any list in the same slot.
                    strBuild.AppendLine("<div id='DivDashBoardIP' class='LGShadow' >")
                    If Type = "O" Then
                        strBuild.AppendLine("   <h1> <span class='SelList'>Out Patient</span>  </h1>")
                    ElseIf Type = "I" Then
                        strBuild.AppendLine("   <h1> <span class='SelList'>In Patient</span>  </h1>")
                    End If
                    strBuild.AppendLine("   " & vbTab & "<div id='DivInPatListPending' style='width: 100%;'>")
                    strBuild.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")
                    strBuild.AppendLine("    <thead>")
                    strBuild.AppendLine("      <tr>")
                    strBuild.AppendLine("        <th align='center'></th>  ")
                    strBuild.AppendLine("        <th align='left'>Sl#</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Patient ID</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Patient Name</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Age/Gender</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Doctor</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Department</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    strBuild.AppendLine("        <th>Type</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    ' The Token header pair is written under the same AppointmentMode test as the
                    ' Token cell pair in each row, which keeps header and body column counts
                    ' equal.
                    If (oHospitalSettingsDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.Token) Then
                        strBuild.AppendLine("        <th>Token</th>")
                        strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    End If

                    strBuild.AppendLine("        <th style='white-space:initial;'>Consulting Date</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    strBuild.AppendLine("        <th>Status</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>    ")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Enter Feedback</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("      </tr>")
                    strBuild.AppendLine("     </thead>")
                    strBuild.AppendLine("     <tbody>")

                    iRcount = 0

                    ' Only rows with visit status V, A, P, C or O are rendered and counted. A
                    ' visit with any other status is dropped here even though the query returned
                    ' it.
                    For Each dRow As DataRow In oOutPList.Select("VSC_STATUS in ('V','A','P','C','O')")

                        iRcount = iRcount + 1
                        strBuild.AppendLine("<tr>")
                        strBuild.AppendLine("<td style='white-space:initial;'>  <input id='chkTick' class='chk chkList'  type='checkbox' /></td>")
                        strBuild.AppendLine("<td style='white-space:initial;'>" & iRcount & "</td>")
                        strBuild.AppendLine("<td>&nbsp;</td>")
                        ' The out-patient list uses upper-case column names such as PT_NO and
                        ' PATIENTPHOTO, while the in-patient branches use pt_no and PatientPhoto.
                        strBuild.AppendLine("<td style='white-space:initial;' >" & dRow("PT_NO") & "</td>")
                        strBuild.AppendLine("<td>&nbsp;</td>")
                        strBuild.AppendLine("<td style='font-weight:bold;vertical-align:middle;max-width: 150px;text-overflow:ellipsis;'  valign='middle'>")
                        If (IsDBNull(dRow("PATIENTPHOTO"))) Then
                            strBuild.AppendLine("<img src='../img/nophoto.png' style='width:20px;' class='PInfoTd' id='imgPatient'/>")
                        Else
                            strBuild.AppendLine("<img class='PInfoTd' src='" & oHospitalSettingsDto.WebImagePath & "/PatientPhoto/" & dRow("PATIENTPHOTO") & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        ' Same count badge rule as the in-patient table: any value other than "0"
                        ' is shown as a badge after the name.
                        If dRow("count") = "0" Then
                            strBuild.AppendLine(HtmlText(dRow("PatientName")) & "</td>")
                        Else
                            strBuild.AppendLine(HtmlText(dRow("PatientName")) & "&nbsp;<span class='UserName' style='border-radius:10px 10px 10px 10px;vertical-align: super;padding-right: 10px;margin-left:10px'>" & dRow("count") & "</span></td>")
                        End If

                        ' Year age comes from PTN_YEARAGE, but month and day come from the columns
                        ' MONTHAGE and DAYAGE in this list, not the PTN_ names used for
                        ' in-patients.
                        Dim Pt_Age As String = ""

                        If Not IsDBNull(dRow("PTN_YEARAGE")) Then
                            If dRow("PTN_YEARAGE") > 0 Then
                                Pt_Age = "<span style='color:orangered;'>" & dRow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If


                        If Not IsDBNull(dRow("MONTHAGE")) Then
                            If dRow("MONTHAGE") > 0 Then
                                Pt_Age = Pt_Age & "<span style='color:orangered;'>" & dRow("MONTHAGE") & "</span>" & "M "
                            End If

                        End If
                        If Not IsDBNull(dRow("DAYAGE")) Then
                            If dRow("DAYAGE") > 0 Then
                                Pt_Age = Pt_Age & "<span style='color:orangered;'>" & dRow("DAYAGE") & "</span>" & "D"
                            End If
                        End If

                        strBuild.AppendLine("<td>&nbsp;</td>")

                        strBuild.AppendLine("<td style='white-space:initial;' >" + Pt_Age + " / " + GetGender(dRow("PTC_SEX")) + "</td>")
                        strBuild.AppendLine("<td>&nbsp;</td>")
                        If Not IsDBNull(dRow("DoctorName")) Then
                            strBuild.AppendLine("<td style='white-space:initial;' >Dr. " & dRow("DoctorName") & "</td>")
                        Else
                            strBuild.AppendLine("<td ></td>")
                        End If
                        strBuild.AppendLine("<td>&nbsp;</td>")
                        If Not IsDBNull(dRow("Department")) Then
                            strBuild.AppendLine("<td style='white-space:initial;'>" & dRow("Department") & "</td>")
                        Else
                            strBuild.AppendLine("<td></td>")
                        End If
                        strBuild.AppendLine("<td>&nbsp;</td>")
                        If Not IsDBNull(dRow("VSC_FIRST")) Then
                            ' VSC_FIRST "R" is shown as Old. Every other non-null value, including
                            ' an empty string, is shown as New.
                            strBuild.AppendLine("<td style='white-space:initial;'>" & IIf(dRow("VSC_FIRST") = "R", "Old", "New") & "</td>")
                        Else
                            strBuild.AppendLine("<td></td>")
                        End If

                        strBuild.AppendLine("<td>&nbsp;</td>")
                        If (oHospitalSettingsDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.Token) Then
                            strBuild.AppendLine("<td style='white-space:initial;'>" & dRow("vsn_token") & "</td>")
                            strBuild.AppendLine("<td>&nbsp;</td>")

                        End If


                        ' The consulting date cell has the id Cons and shows VSD_DATE as returned
                        ' by the query.
                        If Not IsDBNull(dRow("VSD_DATE")) Then
                            strBuild.AppendLine("<td id='Cons' style='white-space:initial;'>" & dRow("VSD_DATE") & "</td>")
                        Else
                            strBuild.AppendLine("<td></td>")
                        End If

                        strBuild.AppendLine("<td>&nbsp;</td>")

                        ' Status becomes a legend div: V and P both show Arrived, A shows
                        ' Pre-Consult, C shows Consulted and O shows Completed. The CSS class of
                        ' each div matches its label.
                        Select Case dRow("VSC_STATUS")
                            Case "V", "P"
                                strBuild.AppendLine("<td style='white-space:initial;'><div class='Arrived RowLegend'>Arrived</div></td>")
                            Case "A"
                                strBuild.AppendLine("<td style='white-space:initial;'><div class='Pre-Consult RowLegend'>Pre-Consult</div></td>")
                            Case "C"
                                strBuild.AppendLine("<td style='white-space:initial;'><div class='Consulted RowLegend'>Consulted</div></td>")
                            Case "O"
                                strBuild.AppendLine("<td style='white-space:initial;'><div class='Completed RowLegend'>Completed</div></td>")
                            Case Else
                                strBuild.AppendLine("<td style='white-space:initial;'></td>")
                        End Select

                        strBuild.AppendLine("<td>&nbsp;</td>")

                        ' The visit date is split on "-" and joined with ",", with every part
                        ' after the first trimmed. A value "a - b - c" becomes "a,b,c", while a
                        ' leading space on the first part stays.
                        Dim strVisitDate As String = ""
                        Dim VisitDateParts() As String
                        VisitDateParts = dRow("VSD_DATE").Split("-")
                        If (VisitDateParts.Length > 0) Then
                            For iPart = 0 To VisitDateParts.Length - 1
                                If strVisitDate = "" Then
                                    strVisitDate = VisitDateParts(iPart)
                                Else
                                    strVisitDate = strVisitDate & "," & VisitDateParts(iPart).Trim()

                                End If
                            Next
                        End If

                        strDataAttributes = dRow("PT_NO") & ",00," & strVisitDate
                        strBuild.AppendLine("<td style='text-align:left'><input type='button' style='font-weight: normal;left: 0px; '  class='Attach NewButton'   id='Attach' value='Feedback Entry' /></td>")
                        strDataAttributes = ""

                        ' For an out-patient, data-ipno is empty and the visit serial number fills
                        ' data-vscSlNo, the reverse of the in-patient rows.
                        strDataAttributes = strDataAttributes & "data-ipno='' "
                        strDataAttributes = strDataAttributes & "data-ptno='" & dRow("PT_NO") & "' "
                        strDataAttributes = strDataAttributes & "data-adDate='" & dRow("VSD_DATE") & "' "
                        strDataAttributes = strDataAttributes & "data-vscSlNo='" & dRow("vsc_slno") & "' "
                        strDataAttributes = strDataAttributes & "data-doCode='" & dRow("do_Code") & "' "
                        strBuild.AppendLine("<td style='white-space:initial;' ><img src='../Img/Clear.png' style='display:none' class='PLink' " & strDataAttributes & " title='Cancel Patient Feedback'></td>")
                        strBuild.AppendLine("</tr>")
                    Next
                    ' The empty-visits row spans 22 columns, enough to cover the table with or
                    ' without the Token pair.
                    If (iRcount = 0) Then
                        strBuild.AppendLine("<tr>")
                        strBuild.AppendLine("<td colspan='22' style='text-align:center;white-space:initial; '>No Patient Waiting for Visit !</td>")
                        strBuild.AppendLine("</tr>")
                    End If
                    strBuild.AppendLine("        </tbody></table>")
                    strBuild.AppendLine("    </div>")
                    strBuild.AppendLine(" </div>")
                ' Discharged in-patients: the discharge date must fall between dDate 00:00:00 and
                ' DTo 23:59:59, and the bed must be in the user's PFROOMRIGHTS.
                Case "DP"
                    If (Request("FDate") = "") Then
                        dDate = DateTime.Today
                    ElseIf (GenFun.ConvertToDate(Request("FDate"), dDate, "dd/MM/yyyy") = False) Then
                        dDate = DateTime.Today
                    End If
                    If (Request("TDate") = "") Then
                        DTo = DateTime.Today
                    ElseIf (GenFun.ConvertToDate(Request("TDate"), DTo, "dd/MM/yyyy") = False) Then
                        DTo = DateTime.Today
                    End If
                    ' The upper bound string has two spaces before 23:59:59, unlike the other
                    ' range conditions, and that text goes to to_date with the mask 'dd/MM/yyyy
                    ' hh24:mi:ss'.
                    oInPList = oPFeedBackBLL.GetInPatientListFrontDesk(dDate, " AND  IPADMISS.IPD_DISC between to_date('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & DTo.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss') AND  BED.BD_CODE in(SELECT BD_CODE FROM PFROOMRIGHTS WHERE EM_CODE in (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Session("UserCode") & "' ) )")
                    strBuild.AppendLine("<div id='DivDashBoardIP' class='LGShadow' >")
                    strBuild.AppendLine("   <h1> <span class='SelList'>Discharged</span> Patients </h1>")
                    strBuild.AppendLine("   " & vbTab & "<div id='DivInPatListPending' style='width: 100%;'>")
                    strBuild.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")
                    strBuild.AppendLine("    <thead>")
                    strBuild.AppendLine("      <tr>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th align='center'>Sl#</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th>Patient ID</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Patient Name</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Age/Gender</th>")
                    strBuild.AppendLine("        <th>Doctor</th>")
                    strBuild.AppendLine("        <th>IP #</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th>Bed #</th>")
                    strBuild.AppendLine("        <th>Room Type</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Admitted Date</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Discharge Date</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Enter Feedback</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("      </tr>")
                    strBuild.AppendLine("     </thead>")
                    strBuild.AppendLine("     <tbody >")
                    iRcount = 0
                    ' The row layout follows the in-patient table with fewer spacer cells and one
                    ' more cell for the discharge date.
                    For Each Drow As DataRow In oInPList.Select()

                        iRcount = iRcount + 1
                        strBuild.AppendLine("<tr>")
                        strBuild.AppendLine("<td style='white-space:initial;'>  <input id='chkTick' class='chk chkList'  !important;' type='checkbox' /></td>")
                        strBuild.AppendLine("<td>" & iRcount & "</td>")
                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td id='pt_No'>" & Drow("pt_no") & "</td>")
                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td></td>")

                        If (IsDBNull(Drow("PatientPhoto"))) Then
                            strBuild.AppendLine("<td style='white-space:initial;'><img src='../img/nophoto.png' class='PInfoTd' style='width:20px;' id='imgPatient'/>")
                        Else
                            strBuild.AppendLine("<td style='white-space:initial;'><img src='" & oHospitalSettingsDto.WebImagePath & "/PatientPhoto/" & Drow("PatientPhoto") & "' class='PInfoTd' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        If Drow("count") = "0" Then
                            strBuild.AppendLine(HtmlText(Drow("PatientName")) & "</td>")

                        Else
                            strBuild.AppendLine(HtmlText(Drow("PatientName")) & "&nbsp;<span class='UserName' style='border-radius:10px 10px 10px 10px;white-space:initial;vertical-align: super;padding-right: 10px;margin-left:10px'>" & Drow("count") & "</span></td>")

                        End If


                        Dim Pt_Age As String = ""


                        If Not IsDBNull(Drow("PTN_YEARAGE")) Then
                            If (Drow("PTN_YEARAGE") > 0) Then
                                Pt_Age = "<span style='color:orangered;'>" & Drow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If

                        If Not IsDBNull(Drow("PTN_MONTHAGE")) Then
                            If Drow("PTN_MONTHAGE") > 0 Then
                                Pt_Age = Pt_Age & "<span style='color:orangered;'>" & Drow("PTN_MONTHAGE") & "</span>" & "M "
                            End If
                        End If
                        If Not IsDBNull(Drow("PTN_DAYAGE")) Then
                            If Drow("PTN_DAYAGE") > 0 Then
                                Pt_Age = Pt_Age & "<span style='color:orangered;'>" & Drow("PTN_DAYAGE") & "</span>" & "D"
                            End If
                        End If

                        ' No spacer cell comes before the age cell here, matching this table's
                        ' header, where Age/Gender directly follows Patient Name.
                        strBuild.AppendLine("<td style='white-space:initial;'>" + Pt_Age + " / " + GetGender(Drow("PTC_SEX")) + "</td>")
                        If Not IsDBNull(Drow("DoctorName")) Then
                            strBuild.AppendLine("<td style='white-space:initial;'>Dr. " & Drow("DoctorName") & "</td>")
                        Else
                            strBuild.AppendLine("<td ></td>")
                        End If

                        strBuild.AppendLine("<td id='ip_No' style='white-space:initial;'>" & Drow("IP_NO") & "</td>")
                        strBuild.AppendLine("<td style='white-space:initial;'></td>")
                        strBuild.AppendLine("<td style='white-space:initial;'>" & Drow("BedNo") & "</td>")
                        strBuild.AppendLine("<td style='white-space:initial;'>" & Drow("RoomType") & "</td>")
                        strBuild.AppendLine("<td id='admit_Date' style='white-space:initial;'>" & Drow("AdmitDate") & "</td>")
                        ' The discharge date is shown in its own cell and is also carried as
                        ' data-DiscDate on the cancel image.
                        strBuild.AppendLine("<td title='Discharged Date' style='white-space:initial;'>" & Drow("DiscDate") & "</td>")
                        strDataAttributes = ""
                        strDataAttributes = strDataAttributes & "data-ptno='" & Drow("pt_no") & "' "
                        strDataAttributes = strDataAttributes & "data-ipno='" & Drow("IP_NO") & "' "
                        strDataAttributes = strDataAttributes & "data-adDate='" & Drow("AdmitDate") & "' "
                        strDataAttributes = strDataAttributes & "data-vscSlNo='' "
                        ' For discharged patients data-doCode is written empty, although the
                        ' in-patient rows fill it from DO_CODE.
                        strDataAttributes = strDataAttributes & "data-doCode='' "
                        strDataAttributes = strDataAttributes & "data-DiscDate='" & Drow("DiscDate") & "' "
                        strBuild.AppendLine("<td style='white-space:initial;' ><input type='button' style='font-weight: normal;left: 0px; '  class='Attach NewButton'   id='Attach' value='Feedback Entry' /></td>")
                        strBuild.AppendLine("<td style='white-space:initial;' ><img src='../Img/Clear.png' style='display:none' class='PLink' " & strDataAttributes & " title='Cancel Patient Feedback'></td>")
                        strDataAttributes = ""
                        strBuild.AppendLine("</tr>")
                    Next
                    ' The discharged-empty message spans 19 columns, the same as the in-patient
                    ' table.
                    If (iRcount = 0) Then
                        strBuild.AppendLine("<tr>")
                        strBuild.AppendLine("<td colspan='19' style='text-align:center;white-space:initial;''>No Discharged Patients in this Period !</td>")
                        strBuild.AppendLine("</tr>")
                    End If
                    strBuild.AppendLine("        </tbody></table>")
                    strBuild.AppendLine("    </div>")
                    strBuild.AppendLine(" </div>")
                ' In-patients with a discharge request. Unlike the other cases, only dDate is
                ' used, so the request date must fall on that one day and TDate does not affect
                ' this list.
                Case "D"


                    ' The in-patient row must have IPC_DICREQSTATUS 'Y' and an IP_NO in
                    ' DISREQUESTDETL with REQ_DATE between 00:00:00 and 23:59:59 of dDate. No
                    ' room-rights condition is added here.
                    oInPList = oPFeedBackBLL.GetInPatientListFrontDesk(dDate, "AND  IPADMISS.IPC_DICREQSTATUS ='Y' AND IPADMISS.IP_NO in " & _
      "(SELECT IP_NO FROM DISREQUESTDETL WHERE DISREQUESTDETL.REQ_DATE between TO_DATE ('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') and  TO_DATE ('" & dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')) ")

                    ' This list uses its own ids, DivDashBoardOP and tblPatientList, and fixed
                    ' heights, so it does not share the in-patient slot's styling.
                    strBuild.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='height: 408px;width:100%;'>")
                    strBuild.AppendLine("   <h1>Discharge Requested In Patients List</h1>")
                    strBuild.AppendLine("   " & vbTab & "<div id='DivOutPatListPending' style='height:362px'>")
                    strBuild.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblPatientList' >")
                    strBuild.AppendLine("    <thead>")
                    strBuild.AppendLine("      <tr>")
                    strBuild.AppendLine("        <th>$</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th align='center'>Sl#</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th>Patient ID</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Patient Name</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Age/Gender</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>IP No</th>")
                    strBuild.AppendLine("        <th>&nbsp;</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Bed No</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Room Type</th>")
                    strBuild.AppendLine("        <th style='white-space:initial;'>Admitted Date</th>")
                    strBuild.AppendLine("        <th width='5%'>&nbsp;</th>")
                    strBuild.AppendLine("      </tr>")
                    strBuild.AppendLine("     </thead>")
                    strBuild.AppendLine("     <tbody >")
                    iRcount = 0
                    ' No empty-list message is written for this case, so an empty result leaves
                    ' only the header row.
                    For Each Drow As DataRow In oInPList.Select()

                        iRcount = iRcount + 1

                        strBuild.AppendLine("<tr>")
                        ' The checkbox here carries only the class chk, without chkList.
                        strBuild.AppendLine("<td style='white-space:initial;'>  <input id='chkTick' class='chk' type='checkbox' /></td>")
                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td>" & iRcount & "</td>")
                        strBuild.AppendLine("<td></td>")
                        strBuild.AppendLine("<td>" & Drow("pt_no") & "</td>")
                        strBuild.AppendLine("<td></td>")
                        ' This cell is opened, and the branch below opens another <td> inside it
                        ' for the photo and name.
                        strBuild.AppendLine("<td style='font-weight:bold;vertical-align:middle;white-space:initial;' class='PInfoTd' valign='middle' width:10%>")
                        If (IsDBNull(Drow("PatientPhoto"))) Then
                            strBuild.AppendLine("<td style='white-space:initial;'><img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                        Else
                            strBuild.AppendLine("<td style='white-space:initial;'><img src='" & oHospitalSettingsDto.WebImagePath & "/PatientPhoto/" & Drow("PatientPhoto") & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        ' No count badge is shown for discharge-requested patients; the name is
                        ' written on its own.
                        strBuild.AppendLine(HtmlText(Drow("PatientName")) & "</td>")
                        Dim Pt_Age As String = ""
                        If Not IsDBNull(Drow("PTN_YEARAGE")) Then
                            If (Drow("PTN_YEARAGE") > 0) Then
                                Pt_Age = "<span style='color:orangered;'>" & Drow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If
                        If Not IsDBNull(Drow("PTN_MONTHAGE")) Then
                            If Drow("PTN_MONTHAGE") > 0 Then
                                Pt_Age = Pt_Age & "<span style='color:orangered;'>" & Drow("PTN_MONTHAGE") & "</span>" & "M "
                            End If
                        End If
                        If Not IsDBNull(Drow("PTN_DAYAGE")) Then
                            If Drow("PTN_DAYAGE") > 0 Then
                                Pt_Age = Pt_Age & "<span style='color:orangered;'>" & Drow("PTN_DAYAGE") & "</span>" & "D"
                            End If
                        End If

                        strBuild.AppendLine("<td style='white-space:initial;'>" + Pt_Age + " / " + GetGender(Drow("PTC_SEX")) + "</td>")

                        strBuild.AppendLine("<td style='white-space:initial;'>" & Drow("IP_NO") & "</td>")
                        strBuild.AppendLine("<td style='white-space:initial;'></td>")
                        strBuild.AppendLine("<td style='white-space:initial;'>" & Drow("BedNo") & "</td>")
                        strBuild.AppendLine("<td style='white-space:initial;'>" & Drow("RoomType") & "</td>")
                        strBuild.AppendLine("<td style='white-space:initial;'>" & Drow("AdmitDate") & "</td>")

                        strDataAttributes = ""

                        strBuild.AppendLine("<td></td>")

                        strDataAttributes = strDataAttributes & "data-ptno='" & Drow("PT_NO") & "' "
                        strDataAttributes = ""

                        strBuild.AppendLine("</tr>")
                    Next
                    ' The table closes without any Feedback Entry button or cancel image on its
                    ' rows.
                    strBuild.AppendLine("        </tbody></table>")
                    strBuild.AppendLine("    </div>")
                    strBuild.AppendLine(" </div>")

            End Select


            ' Count holds each category in turn, and Final adds them up for the Total line.
            Dim Count As Integer
            Dim Final As Integer = 0

            Dim Fb_dt As New DataTable()
            Dim Appro_Dt As New DataTable()

            ' Fb_dt is the feedback list for the session user, the date range and the list Type,
            ' with the status filter left blank.
            Fb_dt = oPFeedBackBLL.GetFeedBackList(Session("UserCode"), dDate, DTo, Type, "", "", "", "")
            ' Appro_Dt is the same query with the filter "PAll". Its rows feed the Pending count
            ' and part of the Cancelled and Closed counts.
            Appro_Dt = oPFeedBackBLL.GetFeedBackList(Session("UserCode"), dDate, DTo, Type, "PAll", "", "", "")

            ' The summary panel is appended after the table in the same StringBuilder, so it is
            ' sent in the same Response.Write.
            strBuild.AppendLine("         <div id='DivRightSummary' class='LGShadow' style='top; 101px;' >                  ")  '<!-- Right side List header with Date filter -->
            strBuild.AppendLine("       <div id='DivSummaryCap' style=''>  ") '<!-- Tab control to Expand / Collapse -->
            strBuild.AppendLine("             <img id='imgSummExpand' src='../img/Hide.png' alt='' style='top: 225px; position: absolute; left: -3px;'>  ")
            strBuild.AppendLine("         </div>  ")
            strBuild.AppendLine(" " & vbTab & "<h1 style='margin-top: 0px;'>Summary Informations</h1>             ") '<!-- Summary header -->
            strBuild.AppendLine("      <!-- Summary Values and Notes -->                               ")
            strBuild.AppendLine("     <div class='SummaryMain'>                                        ")
            ' Pending counts the Appro_Dt rows that are neither cancelled nor closed.
            Count = Appro_Dt.Select("[fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count
            Final = Final + Count
            strBuild.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & Count & "</div>")
            strBuild.AppendLine("         <div class='SummaryNote'>Pending Feedbacks</div>          ")
            strBuild.AppendLine("     </div>")

            ' Verified counts the Fb_dt rows whose action status is Y and that are neither
            ' cancelled nor closed. The pending flag is not tested here.
            Count = Fb_dt.Select("[fb_ActionStatus]='Y' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count
            Final = Final + Count
            strBuild.AppendLine("     <div class='SummaryMain'>                                        ")
            strBuild.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & Count & "</div>")
            strBuild.AppendLine("         <div class='SummaryNote'>Verified Feedbacks</div>        ")
            strBuild.AppendLine("     </div>")

            ' Unverified counts the Fb_dt rows with action N, pending N, not cancelled and not
            ' closed. Action N versus Y keeps it separate from Verified.
            Count = Fb_dt.Select("[fb_ActionStatus]='N' AND [fb_PendStatus]='N' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count
            Final = Final + Count
            strBuild.AppendLine("      <div class='SummaryMain'>                                       ")
            strBuild.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & Count & "</div> ")
            strBuild.AppendLine("         <div class='SummaryNote'>Unverified Feedbacks</div>        ")
            strBuild.AppendLine("     </div>  ")

            ' Cancelled adds two counts: Fb_dt rows cancelled, not pending and not closed, plus
            ' Appro_Dt rows cancelled and not closed. In each table the closed test keeps a row
            ' out of Closed as well.
            Count = Fb_dt.Select("[fb_CancStatus]='Y' AND [fb_PendStatus]='N' AND [fb_ClosedStatus]='N'").Count + Appro_Dt.Select("[fb_CancStatus]='Y' AND [fb_ClosedStatus]='N'").Count
            Final = Final + Count
            strBuild.AppendLine("     <div class='SummaryMain'>                                        ")
            strBuild.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & Count & "</div>")
            strBuild.AppendLine("         <div class='SummaryNote'>Cancelled Feedbacks</div>           ")
            strBuild.AppendLine("     </div> ")

            ' Closed adds Fb_dt rows closed and not pending to all closed Appro_Dt rows. Within
            ' each table the five filters pick disjoint rows, so Final counts no row of one table
            ' twice.
            Count = Fb_dt.Select("[fb_ClosedStatus]='Y' AND [fb_PendStatus]='N'").Count + Appro_Dt.Select("[fb_ClosedStatus]='Y'").Count
            Final = Final + Count
            strBuild.AppendLine("     <div class='SummaryMain'>                                        ")
            strBuild.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & Count & "</div>")
            strBuild.AppendLine("         <div class='SummaryNote'>Closed Feedbacks</div>           ")
            strBuild.AppendLine("     </div> ")

            ' Total is the sum of the five lines above: Pending 3, Verified 2, Unverified 1,
            ' Cancelled 1 and Closed 4 give 11.
            Count = Final
            strBuild.AppendLine("     <div class='SummaryMain'>                                        ")
            strBuild.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & Count & "</div>")
            strBuild.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Feedbacks</b></div>  ")
            strBuild.AppendLine("     </div>")
            strBuild.AppendLine(" </div> ")
            ' RunScript is called with ShowSummary() before the fragment is written. Because the
            ' script is registered through the page, it is not part of the written markup.
            RunScript("ShowSummary();", False)
            ' The only write of the fragment. Everything built above reaches the client here or,
            ' if anything above raised, not at all.
            Response.Write(strBuild.ToString())

        Catch ex As Exception

            ' The log entry records the method name, the exception message and the request's raw
            ' URL. The exception is not rethrown, so the client gets no error text from this
            ' method.
            Dim oFun As New GenFunction
            oFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
