#Region "Imports"

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Text
Imports System.IO
Imports iTextSharp.text.xml
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
#End Region

Partial Class PFAjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds two HTML blocks and writes them to the response in one piece. The first is the table
    ''' of in-patient or out-patient feedbacks that still wait for action. The second is a summary
    ''' panel that shows the pending-action and total counts for the same date range. Type selects
    ''' which columns appear. Group limits the list to one feedback group. When Type is "I",
    ''' chkActionPending "Y" also adds feedbacks whose admission has no discharge date.
    ''' </summary>
    Private Sub FB_GetActionPendingList(ByVal FromDate As String, Optional ByVal ToDate As String = "", Optional ByVal Type As String = "I", Optional ByVal Group As String = "", Optional ByVal chkActionPending As String = "")
        Dim GFun As New GenFunction
        Dim objPf As New PatientFeedBackBLL
        Dim objOPBll As New OutPatientBLL
        Dim objApp As New AppointmentBLL
        Dim dtAppointments As New DataTable
        Dim dtAppointWaiting As New DataTable
        Dim strList As New StringBuilder
        Dim dFrom As Date
        Dim dTo As Date
        Dim iSl As Int32 = 0
        Dim strAgeGender As String
        Dim objHosDto As New HospitalSettingsDto
        Dim objPatDom As New PatientBLL
        Dim objSettingsBLL As New SettingsBLL
        Dim objRefDom As New ReferenceBLL
        Dim objInvestigationBLL As New InvestigationBLL
        Dim objDr As New DoctorBLL
        Dim dtNonDischarged, dtNonDischargedDue As New DataTable
        Dim strIPPTDetails As String = ""
        Try

            ' An empty or unparsable FromDate falls back to today, so the list never runs without
            ' a start date.
            If FromDate = "" Then
                dFrom = Date.Today
            Else
                If GFun.ConvertToDate(FromDate, dFrom, "dd/MM/yyyy") = False Then
                    dFrom = Date.Today
                End If
            End If
            ' An empty or unparsable ToDate takes the start date, so the range shrinks to that
            ' single day; GetFeedBackList then stretches it to the last second of that day.
            If ToDate = "" Then
                dTo = dFrom
            Else
                If GFun.ConvertToDate(ToDate, dTo, "dd/MM/yyyy") = False Then
                    dTo = dFrom
                End If
            End If
            ' The value "..Select.." means no group was chosen. The two branches differ only in
            ' whether the subquery also pins PFGROUPRIGHTS.GR_CODE to Group, with its quotes
            ' doubled.
            If Group <> "..Select.." Then
                ' Status "ActionPending" keeps feedbacks that are neither cancelled nor closed.
                ' The extra condition keeps those with at least one PFBDETL row whose action
                ' status is 'N', in a group where an employee linked to the session user holds
                ' rights.
                dtAppointWaiting = objPf.GetFeedBackList(Session("UserCode"), dFrom, dTo, Type, "ActionPending", "", "", "  (SELECT COUNT(*) FROM PFGROUPRIGHTS,PFBDETL WHERE PFGROUPRIGHTS.GR_CODE =PFBDETL.GR_CODE AND PFBDETL.PFB_ACTION_STATUS='N' AND PFBDETL.PFB_SLNO=A.PFB_SLNO AND  PFGROUPRIGHTS.GR_CODE = '" & Group.Replace("'", "''") & "' AND PFGROUPRIGHTS.EM_CODE IN (SELECT EM_CODE  FROM USEREMPLINK  WHERE US_CODE = '" & Session("UserCode") & "'))> 0 ")
                ' Flag "NoFilter" drops the date range, and DISC_DATE is null keeps undischarged
                ' admissions of any date. For Type "I", FB_DATE is the discharge date, so these
                ' rows never pass the range of the first list.
                dtNonDischarged = objPf.GetFeedBackList(Session("UserCode"), dFrom, dTo, Type, "ActionPending", "", "NoFilter", " (SELECT COUNT(*) FROM PFGROUPRIGHTS,PFBDETL WHERE PFGROUPRIGHTS.GR_CODE =PFBDETL.GR_CODE AND PFBDETL.PFB_ACTION_STATUS='N' AND PFBDETL.PFB_SLNO=A.PFB_SLNO AND  PFGROUPRIGHTS.GR_CODE = '" & Group.Replace("'", "''") & "' AND PFGROUPRIGHTS.EM_CODE IN (SELECT EM_CODE  FROM USEREMPLINK  WHERE US_CODE = '" & Session("UserCode") & "'))> 0 AND A.DISC_DATE is null")
                ' CopyToDataTable throws on an empty row array, so the Select is checked first.
                ' dtNonDischargedDue then stays an empty table, which the second pass reads as no
                ' rows.
                If dtNonDischarged.Select("[COUNTMNO] <= 0 ").Length > 0 Then
                    dtNonDischargedDue = dtNonDischarged.Select("[COUNTMNO] <= 0 ").CopyToDataTable()
                End If
            Else
                dtAppointWaiting = objPf.GetFeedBackList(Session("UserCode"), dFrom, dTo, Type, "ActionPending", "", "", "  (SELECT COUNT(*) FROM PFGROUPRIGHTS,PFBDETL WHERE PFGROUPRIGHTS.GR_CODE =PFBDETL.GR_CODE AND PFBDETL.PFB_ACTION_STATUS='N' AND PFBDETL.PFB_SLNO=A.PFB_SLNO AND   PFGROUPRIGHTS.EM_CODE IN (SELECT EM_CODE  FROM USEREMPLINK  WHERE US_CODE = '" & Session("UserCode") & "'))> 0 ")
                dtNonDischarged = objPf.GetFeedBackList(Session("UserCode"), dFrom, dTo, Type, "ActionPending", "", "NoFilter", " (SELECT COUNT(*) FROM PFGROUPRIGHTS,PFBDETL WHERE PFGROUPRIGHTS.GR_CODE =PFBDETL.GR_CODE AND PFBDETL.PFB_ACTION_STATUS='N' AND PFBDETL.PFB_SLNO=A.PFB_SLNO AND   PFGROUPRIGHTS.EM_CODE IN (SELECT EM_CODE  FROM USEREMPLINK  WHERE US_CODE = '" & Session("UserCode") & "'))> 0 AND A.DISC_DATE is null")
                If dtNonDischarged.Select("[COUNTMNO] <= 0 ").Length > 0 Then
                    dtNonDischargedDue = dtNonDischarged.Select("[COUNTMNO] <= 0 ").CopyToDataTable()
                End If
            End If

            ' Only WebImagePath is read from the settings below, to build the photo URLs.
            objHosDto = objSettingsBLL.GetHospitalSettings()

            strList.AppendLine("<div id='DivDashBoardIP' class='LGShadow' >")
            If Type = "O" Then
                strList.AppendLine("   <h1>Pending <span class='SelList'>Out Patient</span> Feedbacks </h1>")
            ElseIf Type = "I" Then
                strList.AppendLine("   <h1>Pending <span class='SelList'>In Patient</span> Feedbacks ")

                ' The checkbox comes back ticked when the request already asked for non-discharged
                ' feedbacks, so the page shows the state the list was built with.
                strList.AppendLine("<span  style='background: #66A3AD;float: inherit;margin-top: 5px;width: 180px;margin-left: 20%;text-transform: capitalize;' class='SubTitle'> <input type='checkbox' " & IIf(chkActionPending = "Y", "checked", "") & " id='chkDiscActionPending'  style='margin-bottom: 8px;margin-right: 2px;'><label id='spanchkDiscActionPending'> include Non-Discharged </label></span>")
                strList.AppendLine("</h1>")
            End If

            strList.AppendLine("   	<div id='DivInPatListPending' style='width: 100%;'>")
            strList.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")
            strList.AppendLine("    <thead>")
            strList.AppendLine("      <tr>")
            strList.AppendLine("        <th align='center'>Sl#</th>")
            strList.AppendLine("        <th>Patient ID</th>")
            strList.AppendLine("        <th>Patient Name</th>")
            strList.AppendLine("        <th>Age/Gender</th>")
            strList.AppendLine("        <th>Type</th>")
            If Type = "I" Then
                strList.AppendLine("        <th>IP #</th>")
            End If
            strList.AppendLine("        <th></th>")
            strList.AppendLine("        <th>Feedback Date</th>")
            If Type = "O" Then
                strList.AppendLine("        <th>Consulting Date</th>")
            ElseIf Type = "I" Then
                strList.AppendLine("        <th>Admitted Date</th>")
                strList.AppendLine("        <th>Discharge Date</th>")
            End If
            strList.AppendLine("        <th>&nbsp;</th>")
            strList.AppendLine("      </tr>")
            strList.AppendLine("     </thead>")
            strList.AppendLine("     <tbody >")
            iSl = 0
            Dim dtDueStatus As New DataTable
            Dim iloop As Int32 = 0
            ' dtDueStatus points first at the date-ranged list. The jump further down sends the
            ' same row loop once more over dtNonDischargedDue.
            dtDueStatus = dtAppointWaiting
NonDisc:
            If dtDueStatus.Rows.Count > 0 Then

                ' A row is listed only when it is not pending, is marked for action, has at least
                ' one detail row with a group (ActionReq > 0), and has no detail row already
                ' actioned (COUNTMNO <= 0).
                For Each dtrAppointWait As DataRow In dtDueStatus.Select("[fb_PendStatus]='N' AND [fb_ActionStatus]='Y' AND [ActionReq] > 0 AND [COUNTMNO] <= 0")

                    ' iSl is not reset between the two passes, so serial numbers run on across
                    ' both tables. The empty-list test after the loop also covers both.
                    iSl = iSl + 1
                    strList.AppendLine("<tr>")
                    strList.AppendLine("<td>" & iSl & "</td>")
                    strList.AppendLine("<td>" & HtmlText(dtrAppointWait("fb_PtNo")) & "</td>")
                    ''PATIENT PHOTO
                    strList.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='' valign='middle'>")
                    If IsDBNull(dtrAppointWait("PATIENTPHOTO")) Then
                        strList.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                    Else
                        strList.AppendLine("<img src='" & objHosDto.WebImagePath & "/PatientPhoto/" & HtmlText(dtrAppointWait("PATIENTPHOTO")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                    End If
                    strList.AppendLine(HtmlText(dtrAppointWait("fb_AliasName").ToString.Replace(".", "")) & ". " & HtmlText(dtrAppointWait("fb_PtName")) & "</td>")
                    strAgeGender = ""
                    ' Each age part appears only when it is above zero. For example, 2 years, 0
                    ' months and 10 days renders as "2Y 10D".
                    If Not IsDBNull(dtrAppointWait("YearAge")) AndAlso dtrAppointWait("YearAge") > 0 Then
                        strAgeGender = "<span style='color:orangered;'>" & dtrAppointWait("YearAge") & "</span>" & "Y "
                    End If
                    If Not IsDBNull(dtrAppointWait("MonthAge")) AndAlso dtrAppointWait("MonthAge") > 0 Then
                        strAgeGender &= "<span style='color:orangered;'>" & dtrAppointWait("MonthAge") & "</span>" & "M "
                    End If
                    If Not IsDBNull(dtrAppointWait("DayAge")) AndAlso dtrAppointWait("DayAge") > 0 Then
                        strAgeGender &= "<span style='color:orangered;'>" & dtrAppointWait("DayAge") & "</span>" & "D"
                    End If

                    strList.AppendLine("<td>" & strAgeGender & " / " & GetGender(dtrAppointWait("Sex")) & "</td>")
                    strList.AppendLine("<td>" & dtrAppointWait("fb_Type") & "</td>")
                    If Type = "I" Then
                        strList.AppendLine("<td>" & HtmlText(dtrAppointWait("fb_IpNo")) & "</td>")
                    End If
                    ' strIPPTDetails collects data attributes for the hidden cancel image. These
                    ' are the IP number (empty for out-patients), patient number, form and
                    ' feedback serials, and consult or discharge date.
                    If Not IsDBNull(dtrAppointWait("fb_IpNo")) Then
                        strIPPTDetails &= "data-ipno='" & HtmlText(dtrAppointWait("fb_IpNo")) & "' "
                    Else
                        strIPPTDetails &= "data-ipno='' "
                    End If
                    strIPPTDetails &= "data-ptno='" & HtmlText(dtrAppointWait("fb_PtNo")) & "' "
                    strIPPTDetails &= "data-formno='" & dtrAppointWait("fb_formSlNo") & "' "
                    strIPPTDetails &= "data-fbslno='" & dtrAppointWait("fb_pfbSlNo") & "' "
                    strIPPTDetails &= "data-fbDate='" & dtrAppointWait("consultOrDischDate") & "' "
                    strList.AppendLine("<td  >" & "<img src='../Img/Clear.png' style='display:none' class='PLink' " & strIPPTDetails & " title='Cancel Patient Feedback'></td>")
                    strList.AppendLine("<td>" & dtrAppointWait("fb_editDate") & "</td>")
                    If Type = "O" Then
                        strList.AppendLine("<td>" & dtrAppointWait("consultOrDischDate") & "</td>")
                    ElseIf Type = "I" Then
                        strList.AppendLine("<td>" & dtrAppointWait("fb_AdmnDate") & "</td>")
                        strList.AppendLine("<td>" & dtrAppointWait("fb_DiscDate") & "</td>")
                    End If
                    ' The attribute string is cleared after each row, or the next row's image
                    ' would carry this row's attributes as well.
                    strIPPTDetails = ""
                    strList.AppendLine("<td>" & "   <input type ='hidden' id='hdnPfbSlNo' value=" & dtrAppointWait("fb_pfbSlNo") & " /></td>")
                    strIPPTDetails = ""
                    strList.AppendLine("</tr>")
                Next
            End If
            ' iloop allows one extra pass at most, and only for in-patients with the
            ' non-discharged box ticked. Any other request renders just the date-ranged rows.
            If iloop = 0 And chkActionPending = "Y" And Type = "I" Then
                dtDueStatus = dtNonDischargedDue
                iloop = 1
                GoTo NonDisc
            End If
            ' When neither pass added a row, a single "No Feedbacks !" row spans the table.
            If iSl = 0 Then

                strList.AppendLine("<tr id='trNoData'>")
                If Type = "O" Then
                    strList.AppendLine("<td colspan='12' style='text-align:center'>No Feedbacks !</td>")
                ElseIf Type = "I" Then
                    strList.AppendLine("<td colspan='14' style='text-align:center'>No Feedbacks !</td>")

                End If
                strList.AppendLine("</tr>")
            End If
            strList.AppendLine("        </tbody></table>")
            strList.AppendLine("    </div>")
            strList.AppendLine(" </div>")

            Dim iTotalDue As Int32 = 0
            Dim iTotal As Int32 = 0
            Dim dtAppointWaitingAll As New DataTable
            ' The summary uses Status "", so no status condition applies. It also drops the Group
            ' and rights filter. Its counts therefore cover every feedback of the type in the date
            ' range.
            dtAppointWaitingAll = objPf.GetFeedBackList(Session("UserCode"), dFrom, dTo, Type, "", "", "", "")
            ' "PAll" starts with "P", so GetFeedBackList keeps only rows whose fb_PendStatus is
            ' 'Y'.
            dtAppointWaiting = objPf.GetFeedBackList(Session("UserCode"), dFrom, dTo, Type, "PAll", "", "", "")

            strList.AppendLine("         <div id='DivRightSummary' class='LGShadow' style='top; 101px;' >                  ")
            strList.AppendLine("       <div id='DivSummaryCap' style=''>  ")
            strList.AppendLine("             <img id='imgSummExpand' src='../img/Hide.png' alt='' style='top: 225px; position: absolute; left: -3px;'>  ")
            strList.AppendLine("         </div>  ")
            strList.AppendLine(" 	<h1 style='margin-top: 0px;'>Summary Informations</h1>             ")
            strList.AppendLine("      <!-- Summary Values and Notes -->                               ")
            strList.AppendLine("     <div class='SummaryMain'>                                        ")
            If dtAppointWaitingAll.Rows.Count > 0 Then

                ' The pending figure repeats the list's first three conditions but not COUNTMNO <=
                ' 0. Feedbacks that already have an actioned detail row still count, so it can
                ' exceed the listed rows.
                iTotalDue = dtAppointWaitingAll.Select("[fb_PendStatus]='N' AND [fb_ActionStatus]='Y' AND [ActionReq] > 0").Count()
                iTotal = dtAppointWaitingAll.Rows.Count
            End If
            strList.AppendLine("     	<div class='SummaryCount'>" & iTotalDue & "</div>")
            strList.AppendLine("         <div class='SummaryNote'>Pending Feedbacks</div>          ")
            strList.AppendLine("     </div>")

            strList.AppendLine("     <div class='SummaryMain'>                                        ")
            strList.AppendLine("     	<div class='SummaryCount'>" & iTotal & "</div>")
            strList.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Feedbacks</b></div>  ")
            strList.AppendLine("     </div>")
            strList.AppendLine(" </div> ")

            ' The response gets the markup only once it is complete. On an exception nothing is
            ' written, and only the log entry remains.
            Response.Write(strList.ToString())

        Catch ex As Exception
            Dim GF As New GenFunction
            GF.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes an autocomplete list of employees who hold a feedback group right and whose name
    ''' contains sWord. Each item calls the page's InsertDoctor script with the name and code. No
    ''' rows writes an empty response without the list tags.
    ''' </summary>
    Private Sub EMR_EmployeeList(ByVal sWord As String)
        Dim objHouseKeep As Cylaza.Mediware.CAS.Domain.HouseKeepingBLL = New Cylaza.Mediware.CAS.Domain.HouseKeepingBLL
        Dim dt As New DataTable
        Dim sb As New System.Text.StringBuilder
        Try
            ' The word is upper-cased and its quotes doubled, then wrapped in % for a
            ' contains-match. For example, "ra" becomes LIKE '%RA%'. The leading AND is needed
            ' because GetEmployee appends Filter after its own conditions.
            Dim sFilter As String = "  AND EMPMASTER.EMC_NAME like '%" & sWord.ToUpper.Replace("'", "''") & "%'"
            dt = objHouseKeep.GetEmployee("PF", "", sFilter)
            If dt.Rows.Count > 0 Then sb.AppendLine("<Ul>")

            For Each dr As System.Data.DataRow In dt.Rows
                ' Values are JavaScript-string-encoded first and then attribute-encoded. The
                ' browser decodes the attribute before running the script, so the JS string
                ' arrives intact. The visible name goes through HighlightMatch with the original
                ' sWord.
                sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDoctor('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("EMPNAME").ToString())) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("EMPCODE").ToString())) & "');" & """>" & HighlightMatch(dr("EMPNAME").ToString(), sWord) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then sb.AppendLine("</Ul>")
            Response.Write(sb.ToString())
        Catch ex As Exception
            Dim GF As New GenFunction
            GF.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes an autocomplete list of feedback options whose text contains sWord. Each item calls
    ''' SelectOption with the option text and its PFOP_SLNO.
    ''' </summary>
    Private Sub FB_GetOptionList(ByVal sWord As String)
        Dim objPF As Cylaza.Mediware.CAS.Domain.PatientFeedBackBLL = New Cylaza.Mediware.CAS.Domain.PatientFeedBackBLL
        Dim dt As New DataTable
        Dim sb As New System.Text.StringBuilder
        Try
            ' GetOptions puts Filter directly after WHERE, so unlike the employee filter this
            ' condition has no leading AND.
            Dim sFilter As String = " PFC_OPTION like '%" & sWord.ToUpper.Replace("'", "''") & "%'"
            dt = objPF.GetOptions(sFilter)

            If dt.Rows.Count > 0 And Not IsNothing(dt) Then sb.AppendLine("<Ul>")

            For Each dr As System.Data.DataRow In dt.Rows
                sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:SelectOption('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("PFC_OPTION").ToString())) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("PFOP_SLNO").ToString())) & "');" & """>" & HighlightMatch(dr("PFC_OPTION").ToString(), sWord) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then sb.AppendLine("</Ul>")
            Response.Write(sb.ToString())
        Catch ex As Exception
            Dim GF As New GenFunction
            GF.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' HTML-encodes sText and wraps every case-insensitive occurrence of sWord in a red span.
    ''' Regex.Escape makes characters such as "." or "(" match literally. For example, "RAMAN" with
    ''' "ra" gives a red "RA" followed by "MAN".
    ''' </summary>
    Private Function HighlightMatch(ByVal sText As String, ByVal sWord As String) As String
        Dim sb As New StringBuilder
        Dim iPos As Int32 = 0
        For Each m As Match In Regex.Matches(sText, Regex.Escape(sWord), RegexOptions.IgnoreCase)
            ' iPos marks the end of the previous match, so the text between matches is copied once
            ' and encoded.
            sb.Append(HttpUtility.HtmlEncode(sText.Substring(iPos, m.Index - iPos)))
            sb.Append("<span style='color:red'>" & HttpUtility.HtmlEncode(m.Value) & "</span>")
            iPos = m.Index + m.Length
        Next
        ' The text after the last match is appended. With no match at all, the whole text comes
        ' back encoded and unhighlighted.
        sb.Append(HttpUtility.HtmlEncode(sText.Substring(iPos)))
        Return sb.ToString()
    End Function

End Class
