' Builds an HTML dashboard fragment for patient feedback and writes it to the response in one
' piece. It holds three blocks: a table of pending feedbacks, a table of feedbacks awaiting
' verification, and a side panel of counts per status. The single method resolves a date range,
' calls PatientFeedBackBLL.GetFeedBackList several times with different status and filter
' arguments, and renders rows from the returned DataTables. For in-patients, the chkPending and
' chkCompleted flags add a second pass over non-discharged rows. That pass appends rows to the
' same table and feeds a separate non-discharged total in the summary. Any exception is logged
' instead of written.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.HttpContext
Imports System.Web.Security
Imports System.IO
Imports System.Reflection
Imports System.Web.UI
Imports System.Web
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Partial Public Class PFAjaxRequest
    Inherits System.Web.UI.Page

#Region "Patient FeedBack"

    ''' <summary>
    ''' Return Patient FeedBack
    ''' </summary>
    Private Sub FB_GetFeedBacks(ByVal FromDate As String, Optional ByVal ToDate As String = "", Optional ByVal Type As String = "I", Optional ByVal Status As String = "All", Optional ByVal chkPending As String = "", Optional ByVal chkCompleted As String = "")
        ' Only ConvertToDate is used from this instance, to parse the day-first date strings. The
        ' catch block logs through a separate instance.
        Dim oGen As New GenFunction
        Dim oPFBbl As New PatientFeedBackBLL
        Dim oOPBL As New OutPatientBLL
        Dim oApBL As New AppointmentBLL
        Dim sb As New StringBuilder
        Dim pDate As DateTime
        Dim FBTitle As String
        Dim count As Integer = 0
        ' The settings object is read once after the queries. Its WebImagePath is the base folder
        ' for every patient photo URL in both tables.
        Dim oSetBL As New SettingsBLL
        Dim HospitalSettings As New HospitalSettingsDto
        Dim oRefBL As New ReferenceBLL
        Dim oinvBL As New InvestigationBLL
        Dim oDocBL As New DoctorBLL
        Try
            ' dtFeed and OldFeed feed the pending table: the normal list and the non-discharged
            ' list. dtAdmitted is the table the loop actually walks, switched between the two.
            Dim dtFeed As DataTable
            Dim OldFeed As DataTable
            Dim dtAdmitted As DataTable
            Dim OldAdmit As DataTable
            dtFeed = New DataTable
            OldFeed = New DataTable
            dtAdmitted = New DataTable
            OldAdmit = New DataTable
            Dim ActionDAte As Date
            ' An empty or unparsable FromDate falls back to today, so the page always has a start
            ' date. For example, a month-first string whose first part is above 12 fails the
            ' dd/MM/yyyy parse and becomes today.
            If FromDate = "" Then
                ActionDAte = DateTime.Today
            Else
                If oGen.ConvertToDate(FromDate, ActionDAte, "dd/MM/yyyy") = False Then

                    ActionDAte = DateTime.Today
                End If
            End If
            ' ToDate falls back to the already resolved start date, not to today. An empty or bad
            ' ToDate therefore gives a one-day range on whatever start date was chosen.
            If ToDate = "" Then
                pDate = ActionDAte
            Else
                If oGen.ConvertToDate(ToDate, pDate, "dd/MM/yyyy") = False Then
                    pDate = ActionDAte
                End If
            End If
            ' The pending section passes the status with a "P" prefix. The default "All" becomes
            ' "PAll", the same value the summary block later uses for its pending counts. The
            ' three trailing arguments are left empty here.
            dtFeed = oPFBbl.GetFeedBackList(Session("UserCode"), ActionDAte, pDate, Type, "P" & Status, "", "", "")
            ' The same query with "NoFilter" and a raw condition that keeps only rows whose
            ' discharge date is null. The result is read only when chkPending is "Y" and Type is
            ' "I".
            OldFeed = oPFBbl.GetFeedBackList(Session("UserCode"), ActionDAte, pDate, Type, "P" & Status, "", "NoFilter", " A.DISC_DATE is null")
            HospitalSettings = oSetBL.GetHospitalSettings
            ' This outer div wraps both tables and is closed after the second one. The summary
            ' panel is written as a sibling after it.
            sb.AppendLine("<div id='DivDashBoardOP' class='LGShadow' >")
            ' The heading depends on Type. A Type other than "O" or "I" gets no heading and none
            ' of the Type-specific columns, but the table is still built.
            If Type = "O" Then
                sb.AppendLine("   <h1>Pending <span class='SelList'>Out Patient</span> Feedbacks ")
                sb.AppendLine("</h1>")
            ElseIf Type = "I" Then
                sb.AppendLine("   <h1>Pending <span class='SelList'>In Patient</span> Feedbacks ")
                ' The checkbox is rendered checked when chkPending is "Y", so the page reflects
                ' the flag it was built with.
                sb.AppendLine("<span  style='background: #267397;float: inherit;margin-top: 5px;width: 180px;margin-left: 28%;text-transform: capitalize;' class='SubTitle'> <input type='checkbox' " & IIf(chkPending = "Y", "checked", "") & " id='chkDiscPending'  style='margin-bottom: 8px;margin-right: 2px;'><label id='spanchkDiscPending'> include Non-Discharged </label></span>")
                sb.AppendLine("</h1>")
            End If
            sb.AppendLine("   " & vbTab & "<div id='DivOutPatListPending'  >")
            sb.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable' id='tblOpWaiting'>")
            sb.AppendLine("    <thead>")
            sb.AppendLine("      <tr>")
            sb.AppendLine("        <th align='center'>Sl#</th>")
            sb.AppendLine("        <th>Patient ID</th>")
            sb.AppendLine("        <th style='white-space:initial;'>Patient Name</th>")
            sb.AppendLine("        <th  style='white-space:initial;'>Age/Gender</th>")
            sb.AppendLine("        <th>Type </th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            ' Every Type-dependent header here has a matching Type-dependent cell in the row loop
            ' below. Adding or removing a column in one place needs the same change in the other,
            ' or the columns shift.
            If Type = "I" Then
                sb.AppendLine("        <th  style='white-space:initial;'>IP #</th>")
            End If
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            If Type = "I" Then
                sb.AppendLine("        <th  style='white-space:initial;'>Admitted Date</th>")
            ElseIf Type = "O" Then
                sb.AppendLine("        <th  style='white-space:initial;'>Consult Date</th>")
            End If
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            If Type = "I" Then
                sb.AppendLine("        <th  style='white-space:initial;'>Discharge Date</th>")
            Else
                sb.AppendLine("        <th  style='white-space:initial;'>Mobile No</th>")
            End If
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th  style='white-space:initial;'>Form Name</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>&nbsp;&nbsp;</th>")
            sb.AppendLine("        <th>Status</th>")
            sb.AppendLine("        <th>&nbsp;</th>")
            sb.AppendLine("        <th  style='white-space:initial;'>Attach</th>")
            sb.AppendLine("        <th>&nbsp;</th>")
            sb.AppendLine("      </tr>")
            sb.AppendLine("     </thead>")
            sb.AppendLine("     <tbody >")
            ' The row number keeps counting across both passes. Non-discharged rows added by the
            ' second pass continue the sequence instead of restarting at 1.
            count = 0
            Dim NonDischarge As Integer
            Dim Age As String
            Dim Temptitle As String
            Dim DataAttributes As String

            dtAdmitted = New DataTable
            NonDischarge = 0

            ' The first pass walks the normal pending list. NonDischarge at 0 marks that the
            ' non-discharged pass has not run yet.
            dtAdmitted = dtFeed
            NonDischarge = 0
' Jump target for the second pass over non-discharged pending rows.
NonDisc:
            ' Only rows whose rights column holds the text 'true' are listed. Because of this, the
            ' rights checks on the action buttons further down never hide anything in this table.
            For Each drFeed As DataRow In dtAdmitted.Select("[rights]='true'")
                count = count + 1

                sb.AppendLine("<tr>")

                sb.AppendLine("<td>" & count & "</td>")
                sb.AppendLine("<td style='white-space:initial;'>" & HtmlText(drFeed("fb_PtNo")) & "</td>")
                DataAttributes = ""

                sb.AppendLine("<td style='font-weight:bold;vertical-align:middle;white-space:initial;' class='PInfoTd' valign='middle'>")
                ' A null photo column shows a placeholder image. Otherwise the file name is
                ' appended to the hospital image path under PatientPhoto.
                If IsDBNull(drFeed("PATIENTPHOTO")) Then
                    sb.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                Else
                    sb.AppendLine("<img src='" & HospitalSettings.WebImagePath & "/PatientPhoto/" & HtmlText(drFeed("PATIENTPHOTO")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                End If
                ' Periods are stripped from the alias and ". " is added back. An alias stored as
                ' "Mr." or "Mr" both print as "Mr. " before the name.
                sb.AppendLine(HtmlText(drFeed("fb_AliasName").ToString().Replace(".", "")) & ". " & HtmlText(drFeed("fb_PtName")) & "")
                If Type = "I" Then
                    ' A discharge date on the row adds a small "D" badge beside an in-patient's
                    ' name.
                    If Not IsDBNull(drFeed("fb_DiscDate")) Then
                        sb.AppendLine("<span class='UserName span1' >D</span>")
                    End If
                End If
                sb.AppendLine("</td>")
                ' Age is built only from parts that are present and above zero. For example,
                ' YearAge 2, MonthAge 0 and DayAge 5 yields the 2 and 5 in coloured spans with "Y
                ' " and "D". If all three parts are null or zero, the cell shows only " / " and
                ' the gender.
                Age = ""
                If Not IsDBNull(drFeed("YearAge")) Then
                    If drFeed("YearAge") > 0 Then

                        Age = "<span style='color:orangered;'>" & drFeed("YearAge") & "</span>" & "Y "
                    End If
                End If
                If Not IsDBNull(drFeed("MonthAge")) Then
                    If drFeed("MonthAge") > 0 Then
                        Age = Age & "<span style='color:orangered;'>" & drFeed("MonthAge") & "</span>" & "M "
                    End If

                End If

                If Not IsDBNull(drFeed("DayAge")) Then
                    If drFeed("DayAge") > 0 Then
                        Age = Age & "<span style='color:orangered;'>" & drFeed("DayAge") & "</span>" & "D"
                    End If

                End If
                sb.AppendLine("<td style='white-space:initial;'>" & Age & " / " & GetGender(drFeed("Sex")) & "</td>")
                sb.AppendLine("<td>" & HtmlText(drFeed("fb_Type")) & "</td>")
                sb.AppendLine("<td style='width:5px'></td>")
                If Type = "I" Then
                    sb.AppendLine("<td>" & HtmlText(drFeed("fb_IpNo")) & "</td>")
                End If
                sb.AppendLine("<td style='width:5px;white-space:initial;'></td>")
                ' This one column holds consultOrDischDate under either the Admitted Date or the
                ' Consult Date header, depending on Type.
                sb.AppendLine("<td style='white-space:initial;'>" & HtmlText(drFeed("consultOrDischDate")) & "</td>")
                sb.AppendLine("<td>&nbsp;&nbsp;</td>")
                DataAttributes = ""
                If Type = "I" Then

                    sb.AppendLine("<td  style='white-space:initial;'>" & HtmlText(drFeed("fb_DiscDate")) & "</td>")
                Else
                    sb.AppendLine("<td  style='white-space:initial;'>" & HtmlText(drFeed("fb_PtMob")) & "</td>")

                End If
                sb.AppendLine("<td>&nbsp;&nbsp;</td>")

                ' The form name is proper-cased and capped for display. A 25-character name shows
                ' its first 19 characters plus "...", while the title tooltip keeps the full name.
                ' Names of 20 characters or fewer show unchanged.
                If Len(StrConv(drFeed("FBC_FORMNAME"), vbProperCase)) > 20 Then
                    FBTitle = StrConv(drFeed("FBC_FORMNAME"), vbProperCase)
                    Temptitle = Microsoft.VisualBasic.Left(StrConv(drFeed("FBC_FORMNAME"), vbProperCase), 19) & "..."
                Else
                    FBTitle = StrConv(drFeed("FBC_FORMNAME"), vbProperCase)
                    Temptitle = StrConv(drFeed("FBC_FORMNAME"), vbProperCase)
                End If
                sb.AppendLine("<td title='" & HtmlText(FBTitle) & "'>" & HtmlText(Temptitle) & "</td>")
                sb.AppendLine("<td style='width:5px; white-space:initial;'></td>")
                sb.AppendLine("<td style='width:5px; white-space:initial;'></td>")
                sb.AppendLine("<td style='width:5px; white-space:initial;'></td>")
                ' Status precedence: a closed flag wins over a cancelled flag. Any row that is
                ' neither closed nor cancelled is labelled Pending.
                If drFeed("fb_ClosedStatus") = "Y" Then
                    sb.AppendLine("<td style='white-space:initial;'><div class='Pre-Consult RowLegend'>Closed</div></td>")
                ElseIf drFeed("fb_CancStatus") = "Y" Then
                    sb.AppendLine("<td style='white-space:initial;'><div class='Consulted RowLegend'>Cancelled</div></td>")
                Else
                    sb.AppendLine("<td style='white-space:initial;'><div class='Completed RowLegend'>Pending</div></td>")
                End If
                ' The hidden PLink image carries the row's identifiers as data- attributes. The
                ' values are HTML-encoded because they sit inside single-quoted attribute values.
                DataAttributes = ""
                DataAttributes = DataAttributes & "data-ipno='" & HtmlText(drFeed("fb_IpNo")) & "' "
                DataAttributes = DataAttributes & "data-ptno='" & HtmlText(drFeed("fb_PtNo")) & "' "
                DataAttributes = DataAttributes & "data-formno='" & HtmlText(drFeed("fb_formSlNo")) & "' "
                DataAttributes = DataAttributes & "data-fbslno='" & HtmlText(drFeed("fb_pfbSlNo")) & "' "
                DataAttributes = DataAttributes & "data-fbDate='" & HtmlText(drFeed("consultOrDischDate")) & "' "
                DataAttributes = DataAttributes & "data-editDate='" & HtmlText(drFeed("fb_editDate")) & "' "
                sb.AppendLine("<td style='white-space:initial;'><img src='../Img/Clear.png' style='display:none' class='PLink' " & DataAttributes & " title='Cancel Patient Feedback'></td>")
                ' The attach button appears only for feedback that is neither closed nor cancelled
                ' and that the user has rights to. Its hidden input carries the feedback serial
                ' number.
                If drFeed("fb_ClosedStatus") = "Y" Or drFeed("fb_CancStatus") = "Y" Or drFeed("rights") = "false" Then
                    sb.AppendLine("<td></td>")
                Else
                    sb.AppendLine("<td><img src='../Img/Clip.png' id='FBAttach' class='NewButton' title='Attach Patient Feedback'><input type ='hidden' id='hdnPfbSlNo' value='" & HtmlText(drFeed("fb_pfbSlNo")) & "' /></td>")
                End If
                ' The last cell holds one of three outcomes. Closed or no-rights rows get nothing.
                ' Rows whose cancel flag is "N" get a cancel button. Every other row, such as one
                ' already cancelled, gets a revert button.
                If drFeed("fb_ClosedStatus") = "Y" Or drFeed("rights") = "false" Then
                    sb.AppendLine("<td></td>")
                ElseIf drFeed("fb_CancStatus") = "N" Then
                    sb.AppendLine("<td><img src='../Img/Clear.png' id='close'  class='NewButton'  title='Cancel Patient Feedback'><input type ='hidden' id='hdnPfbSlNo' value='" & HtmlText(drFeed("fb_pfbSlNo")) & "' /></td>")
                Else
                    sb.AppendLine("<td><img src='../Img/Approved.png' id='Revert'  class='NewButton'  title='Revert Patient Feedback'><input type ='hidden' id='hdnPfbSlNo' value='" & HtmlText(drFeed("fb_pfbSlNo")) & "' /></td>")
                End If
                DataAttributes = ""
                sb.AppendLine("</tr>")
            Next
            ' After the first pass, in-patient requests with chkPending "Y" jump back to the loop
            ' over the non-discharged list. NonDischarge is set to 1 before the jump, so the loop
            ' repeats exactly once and its rows land in the same tbody.
            If NonDischarge = 0 And chkPending = "Y" And Type = "I" Then
                dtAdmitted = OldFeed
                NonDischarge = 1
                GoTo NonDisc
            End If

            ' The empty-table message is shown only when neither pass produced a row. Colspan 20
            ' makes it span the whole table.
            If count = 0 Then

                sb.AppendLine("<tr>")
                sb.AppendLine("<td colspan='20' style='text-align:center'>No Feedbacks !</td>")
                sb.AppendLine("</tr>")
            End If

            sb.AppendLine("        </tbody></table>")
            sb.AppendLine("    </div>")

            Dim dtFeeds As DataTable
            Dim OldFeeds As DataTable
            Dim dtDischarged As DataTable
            ' The verification section passes the status unprefixed, unlike the pending section.
            ' Its non-discharged counterpart is built the same way on the next line.
            dtFeeds = oPFBbl.GetFeedBackList(Session("UserCode"), ActionDAte, pDate, Type, Status, "", "", "")
            OldFeeds = oPFBbl.GetFeedBackList(Session("UserCode"), ActionDAte, pDate, Type, Status, "", "NoFilter", " A.DISC_DATE is null")

            If Type = "O" Then
                sb.AppendLine("   <h1>Pending  <span class='SelList'>Out Patient</span> Feedbacks Verification")
                sb.AppendLine("</h1>")
            ElseIf Type = "I" Then
                sb.AppendLine("   <h1>Pending <span class='SelList'>In Patient</span> Feedbacks Verification ")
                sb.AppendLine("<span  style='background: #267397;float: inherit;margin-top: 5px;width: 180px;margin-left: 20%;text-transform: capitalize;' class='SubTitle'> <input type='checkbox' " & IIf(chkCompleted = "Y", "checked", "") & " id='chkDiscCmpltd'  style='margin-bottom: 8px;margin-right: 2px;'><label id='spanchkDiscCmpltd'> include Non-Discharged </label></span>")

                sb.AppendLine("</h1>")
            End If
            ' The second table uses explicit spacer header cells, and each one is matched by a
            ' spacer cell in the row loop. The IP # header and its spacer appear only for
            ' in-patients.
            sb.AppendLine("   " & vbTab & "<div id='DivOutPatListCompleted'  >")
            sb.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable' id='tblFBCompleted'>")
            sb.AppendLine("    <thead>")
            sb.AppendLine("      <tr>")
            sb.AppendLine("        <th align='left' style=''>Sl#</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style=''>Patient ID</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style=' width:10%;'>Patient Name</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style=''>Age/Gender</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style=''>Type</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            If Type = "I" Then
                sb.AppendLine("        <th style=''>IP #</th>")
                sb.AppendLine("        <th style=''>&nbsp</th>")
            End If
            If Type = "I" Then
                sb.AppendLine("        <th style=''>Admitted Date</th>")
            ElseIf Type = "O" Then
                sb.AppendLine("        <th style=''>Consult Date</th>")
            End If
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style=''>FeedBack Date</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            If Type = "I" Then
                sb.AppendLine("        <th style=''>Discharge Date</th>")
            Else
                sb.AppendLine("        <th style=''>Mobile No</th>")
            End If
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style=''>Form Name</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style=''>Status</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style='width: 2%;'></th>")
            sb.AppendLine("        <th style=''>Attach</th>")
            sb.AppendLine("        <th style=''>&nbsp</th>")
            sb.AppendLine("        <th style=''></th>")
            sb.AppendLine("      </tr>")
            sb.AppendLine("     </thead>")
            sb.AppendLine("     <tbody >")
            ' The counter is reset, so the verification table numbers its rows from 1
            ' independently of the pending table.
            count = 0

            ' Same two-pass pattern as the pending table: dtDischarged starts on the normal list
            ' and may later be switched to the non-discharged list.
            dtDischarged = dtFeeds
            NonDischarge = 0
NonDischarged:

            ' All rows are walked, and only those with fb_PendStatus "N" are rendered. Rows
            ' without rights are not filtered out here, so they appear but without action buttons.
            For Each drFeeds As DataRow In dtDischarged.Rows
                DataAttributes = ""

                If drFeeds("fb_PendStatus") = "N" Then
                    count = count + 1
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style=''>" & count & "</td>")
                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    sb.AppendLine("<td style=''>" & HtmlText(drFeeds("fb_PtNo")) & "</td>")
                    sb.AppendLine("        <td style=''>&nbsp</td>")

                    sb.AppendLine("<td style='font-weight:bold;vertical-align:middle;width:10%; white-space: normal;' class='PInfoTd' valign='middle'>")

                    If IsDBNull(drFeeds("PATIENTPHOTO")) Then
                        sb.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                    Else
                        sb.AppendLine("<img src='" & HospitalSettings.WebImagePath & "/PatientPhoto/" & HtmlText(drFeeds("PATIENTPHOTO")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                    End If
                    sb.AppendLine(HtmlText(drFeeds("fb_AliasName").ToString().Replace(".", "")) & ". " & HtmlText(drFeeds("fb_PtName")))

                    If Type = "I" Then
                        If Not IsDBNull(drFeeds("fb_DiscDate")) Then
                            sb.AppendLine("<span class='UserName span1' >D</span>")
                        End If
                    End If
                    sb.AppendLine("</td>")
                    Age = ""
                    If Not IsDBNull(drFeeds("YearAge")) Then
                        If drFeeds("YearAge") > 0 Then

                            Age = "<span style='color:orangered;'>" & drFeeds("YearAge") & "</span>" & "Y "
                        End If
                    End If
                    If Not IsDBNull(drFeeds("MonthAge")) Then
                        If drFeeds("MonthAge") > 0 Then
                            Age = Age & "<span style='color:orangered;'>" & drFeeds("MonthAge") & "</span>" & "M "
                        End If

                    End If

                    If Not IsDBNull(drFeeds("DayAge")) Then
                        If drFeeds("DayAge") > 0 Then
                            Age = Age & "<span style='color:orangered;'>" & drFeeds("DayAge") & "</span>" & "D"
                        End If

                    End If
                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    sb.AppendLine("<td style=''>" & Age & " / " & GetGender(drFeeds("Sex")) & "</td>")
                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    sb.AppendLine("<td style=''>" & HtmlText(drFeeds("fb_Type")) & "</td>")
                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    If Type = "I" Then
                        sb.AppendLine("<td style=''>" & HtmlText(drFeeds("fb_IpNo")) & "</td>")
                        sb.AppendLine("        <td style=''>&nbsp</td>")
                    End If
                    sb.AppendLine("<td style=''>" & HtmlText(drFeeds("consultOrDischDate")) & "</td>")
                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    ' The feedback date column exists only in this table and has a header of its
                    ' own above.
                    sb.AppendLine("<td style= ''> " & HtmlText(drFeeds("feedbackDAte")) & "</td>")
                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    DataAttributes = ""
                    If Type = "I" Then
                        sb.AppendLine("<td style=''>" & HtmlText(drFeeds("fb_DiscDate")) & "</td>")
                    Else
                        sb.AppendLine("<td style=''>" & HtmlText(drFeeds("fb_PtMob")) & "</td>")

                    End If

                    If Len(StrConv(drFeeds("FBC_FORMNAME"), vbProperCase)) > 20 Then
                        FBTitle = StrConv(drFeeds("FBC_FORMNAME"), vbProperCase)
                        Temptitle = Microsoft.VisualBasic.Left(StrConv(drFeeds("FBC_FORMNAME"), vbProperCase), 19) & "..."
                    Else
                        FBTitle = StrConv(drFeeds("FBC_FORMNAME"), vbProperCase)
                        Temptitle = StrConv(drFeeds("FBC_FORMNAME"), vbProperCase)
                    End If
                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    sb.AppendLine("<td style='' title='" & HtmlText(FBTitle) & "'>" & HtmlText(Temptitle) & "</td>")
                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    ' Status precedence is Closed, then Cancelled, then the action flag: "N" shows
                    ' Unverified and "Y" shows Verified. If the action flag holds any other value,
                    ' no status cell is written for that row.
                    If drFeeds("fb_ClosedStatus") = "Y" Then

                        sb.AppendLine("<td style=''><div class='Pre-Consult RowLegend'>Closed</div></td>")
                    ElseIf drFeeds("fb_CancStatus") = "Y" Then
                        sb.AppendLine("<td style=''><div class='Consulted RowLegend'>Cancelled</div></td>")
                    ElseIf drFeeds("fb_ActionStatus") = "N" Then

                        sb.AppendLine("<td style=''><div class='Reserved RowLegend'>Unverified</div></td>")
                    ElseIf drFeeds("fb_ActionStatus") = "Y" Then

                        sb.AppendLine("<td style=''><div class='Arrived RowLegend'>Verified</div></td>")
                    End If
                    sb.AppendLine("        <td style=''>&nbsp</td>")

                    ' These data attributes mirror the pending table's, except that no edit date
                    ' is included.
                    DataAttributes = ""
                    DataAttributes = DataAttributes & "data-ipno='" & HtmlText(drFeeds("fb_IpNo")) & "' "
                    DataAttributes = DataAttributes & "data-ptno='" & HtmlText(drFeeds("fb_PtNo")) & "' "
                    DataAttributes = DataAttributes & "data-formno='" & HtmlText(drFeeds("fb_formSlNo")) & "' "
                    DataAttributes = DataAttributes & "data-fbslno='" & HtmlText(drFeeds("fb_pfbSlNo")) & "' "
                    DataAttributes = DataAttributes & "data-fbDate='" & HtmlText(drFeeds("consultOrDischDate")) & "' "
                    sb.AppendLine("<td style='white-space:initial;width:2%;'><img src='../Img/Clear.png' style='display:none' class='PLink' " & DataAttributes & " title='Cancel Patient Feedback'></td>")
                    ' Same button rules as the pending table. Here the rights check matters,
                    ' because this loop does not pre-filter on rights.
                    If drFeeds("fb_ClosedStatus") = "Y" Or drFeeds("fb_CancStatus") = "Y" Or drFeeds("rights") = "false" Then
                        sb.AppendLine("<td style='width:5%;'></td>")
                    Else
                        sb.AppendLine("<td style='width:5%;'><img src='../Img/Clip.png' id='FBAttach'  class='NewButton'   title='Attach Patient Feedback'><input type ='hidden' id='hdnPfbSlNo' value='" & HtmlText(drFeeds("fb_pfbSlNo")) & "' /></td>")
                    End If

                    sb.AppendLine("        <td style=''>&nbsp</td>")
                    If drFeeds("fb_ClosedStatus") = "Y" Or drFeeds("rights") = "false" Then
                        sb.AppendLine("<td style='width:5%;'></td>")
                    ElseIf drFeeds("fb_CancStatus") = "N" Then
                        sb.AppendLine("<td style='white-space:initial;width:5%;'><img src='../Img/Clear.png' id='close'   class='NewButton'  title='Cancel Patient Feedback'><input type ='hidden' id='hdnPfbSlNo' value='" & HtmlText(drFeeds("fb_pfbSlNo")) & "' /></td>")
                    Else
                        sb.AppendLine("<td style=''><img src='../Img/Approved.png' id='Revert'  class='NewButton'  title='Revert Patient Feedback'><input type ='hidden' id='hdnPfbSlNo' value='" & HtmlText(drFeeds("fb_pfbSlNo")) & "' /></td>")
                    End If
                    DataAttributes = ""
                    sb.AppendLine("</tr>")
                End If

            Next
            ' Runs the verification loop once more over non-discharged rows for in-patients with
            ' chkCompleted "Y". The counter carries on and NonDischarge stops a further repeat.
            If NonDischarge = 0 And chkCompleted = "Y" And Type = "I" Then
                dtDischarged = OldFeeds
                NonDischarge = 1
                GoTo NonDischarged
            End If

            If count = 0 Then

                sb.AppendLine("<tr>")
                sb.AppendLine("<td colspan='20' style='text-align:center;white-space:initial; width:5%;'>No Feedbacks !</td>")
                sb.AppendLine("</tr>")
            End If

            sb.AppendLine("        </tbody></table>")
            sb.AppendLine("    </div>")
            ' Closes the outer dashboard div opened before the first heading.
            sb.AppendLine(" </div>")
            '' Summary Block
            Dim MainTotal As Integer = 0
            ' In the summary, totalNODisc holds the main count for the current category and
            ' MainTotal sums those counts. NDisc holds that category's non-discharged count and
            ' tempNONDisc sums those counts.
            Dim totalNODisc As Integer = 0
            Dim NDisc As Integer = 0
            Dim tempNONDisc As Integer = 0
            Dim dtSummary As DataTable
            Dim dtNonDischarged As DataTable
            Dim OldNonDisc As DataTable
            dtSummary = New DataTable

            ' Four lists drive the counts. dtSummary uses an empty status, and the dtDischarged
            ' variable is reused for the "PAll" pending list. The last two are their
            ' non-discharged counterparts.
            dtSummary = oPFBbl.GetFeedBackList(Session("UserCode"), ActionDAte, pDate, Type, "", "", "", "")
            dtDischarged = oPFBbl.GetFeedBackList(Session("UserCode"), ActionDAte, pDate, Type, "PAll", "", "", "")
            dtNonDischarged = oPFBbl.GetFeedBackList(Session("UserCode"), ActionDAte, pDate, Type, "", "", "NoFilter", " A.DISC_DATE is null")
            OldNonDisc = oPFBbl.GetFeedBackList(Session("UserCode"), ActionDAte, pDate, Type, "PAll", "", "NoFilter", " A.DISC_DATE is null")

            sb.AppendLine("         <div id='DivRightSummary' class='LGShadow' style='top; 101px;' >                  ")
            sb.AppendLine("    <div id='DivSummaryCap' style=''>  ")
            sb.AppendLine("           <img id='imgSummExpand' src='../img/Hide.png' alt='' style='top: 225px; position: absolute; left: -3px;'>  ")
            sb.AppendLine("      </div>  ")
            sb.AppendLine(" " & vbTab & "<h1 style='margin-top: 0px;'>Summary Informations</h1>             ")
            sb.AppendLine("      <!-- Summary Values and Notes -->                               ")

            'Pending Feedbacks'
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            ' A pending feedback is one that is neither cancelled nor closed and that the user has
            ' rights to. The non-discharged part is counted only when chkPending applies to
            ' in-patients; otherwise NDisc stays 0.
            If chkPending = "Y" And Type = "I" Then
                NDisc = OldNonDisc.Select("[fb_CancStatus]='N' AND [fb_ClosedStatus]='N'  AND [rights]='true'").Count()
                totalNODisc = dtDischarged.Select("[fb_CancStatus]='N' AND [fb_ClosedStatus]='N' AND [rights]='true'").Count()
            Else
                totalNODisc = dtDischarged.Select("[fb_CancStatus]='N' AND [fb_ClosedStatus]='N'  AND [rights]='true'").Count()
            End If
            MainTotal = MainTotal + totalNODisc
            ' The + is evaluated before &, so the box shows the numeric sum. Counts of 4 and 2
            ' display as 6, not 42.
            sb.AppendLine("     " & vbTab & "<div  class='SummaryCount'>" & totalNODisc + NDisc & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Pending Feedbacks</div>")
            sb.AppendLine("     </div>")
            ' NDisc is added to the non-discharged running total and then cleared. A category
            ' whose checkbox condition is false therefore contributes 0 instead of the previous
            ' category's value.
            tempNONDisc = tempNONDisc + NDisc
            NDisc = 0

            If chkCompleted = "Y" And Type = "I" Then
                ' Verified feedbacks have the action flag "Y" and are neither cancelled nor
                ' closed. They are counted from the unfiltered-status list and, when chkCompleted
                ' applies, from its non-discharged counterpart.
                NDisc = dtNonDischarged.Select("[fb_ActionStatus]='Y' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count()
                totalNODisc = dtSummary.Select("[fb_ActionStatus]='Y' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count()
            Else
                totalNODisc = dtSummary.Select("[fb_ActionStatus]='Y' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count()
            End If
            MainTotal = MainTotal + totalNODisc

            'completed Feedbacks'

            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     " & vbTab & "<div  class='SummaryCount'>" & totalNODisc + NDisc & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Verified Feedbacks</div> ")
            sb.AppendLine("     </div>")
            tempNONDisc = tempNONDisc + NDisc
            NDisc = 0
            'Unverified FeedBacks'
            If chkCompleted = "Y" And Type = "I" Then
                ' Unverified feedbacks also require fb_PendStatus "N", matching the rows the
                ' verification table renders.
                NDisc = dtNonDischarged.Select("[fb_ActionStatus]='N' AND [fb_PendStatus]='N' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count()
                totalNODisc = dtSummary.Select("[fb_ActionStatus]='N' AND [fb_PendStatus]='N' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count()
            Else
                totalNODisc = dtSummary.Select("[fb_ActionStatus]='N' AND [fb_PendStatus]='N' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count()
            End If
            MainTotal = MainTotal + totalNODisc

            sb.AppendLine("      <div class='SummaryMain'>                                       ")
            sb.AppendLine("     " & vbTab & "<div   class='SummaryCount'>" & totalNODisc + NDisc & "</div> ")
            sb.AppendLine("         <div class='SummaryNote'>Unverified Feedbacks</div>")
            sb.AppendLine("     </div>  ")
            tempNONDisc = tempNONDisc + NDisc
            NDisc = 0
            'Cancelled FeedBacks'
            If chkCompleted = "Y" And chkPending = "Y" And Type = "I" Then
                ' Cancelled non-discharged counts are drawn from whichever sources the checkboxes
                ' enable. Both flags add the non-pending list and the rights-filtered pending
                ' list. Only one flag uses just its own source.
                NDisc = dtNonDischarged.Select("[fb_CancStatus]='Y' AND [fb_PendStatus]='N' AND [fb_ClosedStatus]='N'").Count() + OldNonDisc.Select("[fb_CancStatus]='Y'  AND [fb_ClosedStatus]='N'  AND [rights]='true'").Count()
            ElseIf chkPending = "Y" And Type = "I" Then
                NDisc = OldNonDisc.Select("[fb_CancStatus]='Y'  AND [fb_ClosedStatus]='N'  AND [rights]='true'").Count()
            ElseIf chkCompleted = "Y" And Type = "I" Then
                NDisc = dtNonDischarged.Select("[fb_CancStatus]='Y' AND [fb_PendStatus]='N' AND [fb_ClosedStatus]='N'").Count()
            End If
            ' The main cancelled count adds the non-pending cancelled rows to the pending-list
            ' cancelled rows the user has rights to. Closed rows are excluded from both.
            totalNODisc = dtSummary.Select("[fb_CancStatus]='Y' AND [fb_PendStatus]='N' AND [fb_ClosedStatus]='N'").Count() + dtDischarged.Select("[fb_CancStatus]='Y' AND [fb_ClosedStatus]='N'  AND [rights]='true'").Count()
            MainTotal = MainTotal + totalNODisc

            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     " & vbTab & "<div  class='SummaryCount'>" & totalNODisc + NDisc & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Cancelled Feedbacks </div> ")
            sb.AppendLine("     </div> ")

            tempNONDisc = tempNONDisc + NDisc
            NDisc = 0

            'ClosedFeedBacks'
            If chkCompleted = "Y" And chkPending = "Y" And Type = "I" Then
                ' Closed counts follow the same source choice as cancelled. On the pending side
                ' they require rights; on the non-pending side they require fb_PendStatus "N".
                NDisc = dtNonDischarged.Select("[fb_ClosedStatus]='Y' AND [fb_PendStatus]='N'").Count() + OldNonDisc.Select("[fb_ClosedStatus]='Y'  AND [rights]='true'").Count()

            ElseIf chkPending = "Y" And Type = "I" Then
                NDisc = OldNonDisc.Select("[fb_ClosedStatus]='Y'  AND [rights]='true'").Count()
            ElseIf chkCompleted = "Y" And Type = "I" Then
                NDisc = dtNonDischarged.Select("[fb_ClosedStatus]='Y' AND [fb_PendStatus]='N'").Count()
            End If

            totalNODisc = dtSummary.Select("[fb_ClosedStatus]='Y' AND [fb_PendStatus]='N'").Count() + dtDischarged.Select("[fb_ClosedStatus]='Y'  AND [rights]='true'").Count()

            MainTotal = MainTotal + totalNODisc

            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     " & vbTab & "<div  class='SummaryCount'>" & totalNODisc + NDisc & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Closed Feedbacks</div>  ")
            sb.AppendLine("     </div> ")
            tempNONDisc = tempNONDisc + NDisc

            'NonDischargedFdb'
            If Type = "I" Then
                ' Only in-patient views get the box showing the sum of the non-discharged counts
                ' gathered across all five categories.
                sb.AppendLine("     <div class='SummaryMain'>                                        ")
                sb.AppendLine("     " & vbTab & "<div  class='SummaryCount' style='background-color:#267397'>" & tempNONDisc & "</div>")
                sb.AppendLine("         <div class='SummaryNote'>Non-discharged Feedbacks</div>  ")
                sb.AppendLine("     </div> ")
            End If


            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            ' The grand total is the sum of the main counts plus the non-discharged sum. For
            ' example, main counts adding to 10 with 3 non-discharged rows show 13.
            sb.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & MainTotal + tempNONDisc & "</div>")
            sb.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Feedbacks</b></div> ")
            sb.AppendLine("     </div>")
            sb.AppendLine(" </div> ")
            ' The whole fragment is sent in a single write after every block is built. An
            ' exception earlier leaves the response without any of this markup.
            Response.Write(sb.ToString())
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. The exception itself is passed along for the log.
            Dim oGenLog As New GenFunction
            oGenLog.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

End Class
