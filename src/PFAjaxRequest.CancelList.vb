' Builds an HTML table of pending patient feedbacks for a date range and writes it straight into
' the response of this PFAjaxRequest page. FB_GetPendingFeedBacksForCancel parses the dates,
' normalises the patient number, loads rows through PatientFeedBackBLL.GetFeedBackList, then
' renders header and rows whose columns depend on Type "O" or "I". Each row carries a checkbox and
' a hidden fb_pfbSlNo field that client script can read. RunScript registers a script block with
' ScriptManager, optionally wrapped in a jQuery document-ready handler.
Imports System.Web
Imports System.Web.UI
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Text
Partial Public Class PFAjaxRequest
    Inherits System.Web.UI.Page

#Region " FEEDBACKS "

    ''' <summary>
    ''' Produces no return value; the markup goes to Response. Type "O" or "I" picks the title and
    ''' the type-specific columns, and any other value gets neither. Dates are expected as
    ''' dd/MM/yyyy.
    ''' </summary>
    Private Sub FB_GetPendingFeedBacksForCancel(ByVal FromDate As String, Optional ByVal ToDate As String = "", Optional ByVal Type As String = "I", Optional ByVal PatientId As String = "", Optional ByVal Flag As String = "", Optional ByVal Mode As String = "")
        Dim objPFBLL As New Cylaza.Mediware.CAS.Domain.PatientFeedBackBLL
        Dim objOBLL As New Cylaza.Mediware.CAS.Domain.OutPatientBLL
        Dim objAppointBLL As New Cylaza.Mediware.CAS.Domain.AppointmentBLL
        Dim dtFeedbacks As New DataTable, dtAppBookingList As New DataTable, objGen As New GenFunction

        Dim strHtml As New StringBuilder
        Dim objSettingsBLL As Cylaza.Mediware.CAS.Domain.SettingsBLL
        Dim dtStartDate As DateTime, dtToDate As DateTime
        Dim iCount As Integer = 0


        Dim objPBLL As New Cylaza.Mediware.CAS.Domain.PatientBLL

        With objPBLL
            objSettingsBLL = New Cylaza.Mediware.CAS.Domain.SettingsBLL
            Dim objSettingDto As Cylaza.Mediware.CAS.Core.HospitalSettingsDto
            objSettingDto = New Cylaza.Mediware.CAS.Core.HospitalSettingsDto
            Dim objRBLL As New Cylaza.Mediware.CAS.Domain.ReferenceBLL
            Dim objIBLL As New Cylaza.Mediware.CAS.Domain.InvestigationBLL
            Dim objDBLL As New Cylaza.Mediware.CAS.Domain.DoctorBLL

            Try
                ' An empty FromDate, or one that fails the dd/MM/yyyy parse (for example a
                ' month-first string), falls back to today rather than raising an error.
                If FromDate = "" Then
                    dtStartDate = DateTime.Today
                Else
                    If objGen.ConvertToDate(FromDate, dtStartDate, "dd/MM/yyyy") = False Then
                        dtStartDate = DateTime.Today
                    End If
                End If
                ' An empty or unparsable ToDate takes the start date, so the query covers a single
                ' day.
                If ToDate = "" Then
                    dtToDate = dtStartDate
                Else
                    If objGen.ConvertToDate(ToDate, dtToDate, "dd/MM/yyyy") = False Then
                        dtToDate = dtStartDate
                    End If
                End If
                '"Mode= I - Ip,O - Op"
                '"Type= All - All Type,N -New ,R - Repeat,A - Annual"
                '"Status= 0% - All ,.8 -80% to 100%,.6 -60 to 79% ,.4 -40 to 59%,.2 -20 to 39%,0 - 0 to 19% " 
                If PatientId <> "" Then
                    ' Resolved through objPBLL via the With block. An empty ID is left as is and
                    ' passed on unchanged to the query.
                    PatientId = .PatientNumberConvert(PatientId)
                End If

                ' The "PendingAll" status argument and the session's UserCode select which
                ' feedbacks come back. Flag is passed through untouched.
                dtFeedbacks = objPFBLL.GetFeedBackList(Session("UserCode"), dtStartDate, dtToDate, Type, "PendingAll", PatientId, Flag, "")

                ' The hospital settings are needed only for WebImagePath when building patient
                ' photo URLs.
                objSettingDto = objSettingsBLL.GetHospitalSettings()
                strHtml.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='width:100%;'>")
                If Type = "O" Then
                    strHtml.AppendLine("   <h1>Pending <span class='SelList'>Out Patient</span> Feedbacks </h1>")
                ElseIf Type = "I" Then
                    strHtml.AppendLine("   <h1>Pending <span class='SelList'>In Patient</span> Feedbacks </h1>")
                End If
                strHtml.AppendLine("   " & vbTab & "<div id='DivOutPatListPending' style='height:390px'>")
                strHtml.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting' >")
                strHtml.AppendLine("    <thead>")
                strHtml.AppendLine("      <tr>")
                strHtml.AppendLine("        <th align='center'>Sl#</th>")
                strHtml.AppendLine("        <th>Patient ID</th>")
                strHtml.AppendLine("        <th>Patient Name</th>")
                strHtml.AppendLine("        <th>Age/Gender</th>")
                strHtml.AppendLine("        <th>Type</th>")

                ' The header cells added under each Type condition must match those added in the
                ' row loop, or the cells shift under the wrong headings.
                If Type = "I" Then
                    strHtml.AppendLine("        <th>IP No</th>")
                End If

                strHtml.AppendLine("        <th></th>")
                strHtml.AppendLine("        <th>Feedback Date</th>")

                If Type = "O" Then
                    strHtml.AppendLine("        <th>Consulting Date</th>")
                ElseIf Type = "I" Then
                    strHtml.AppendLine("        <th>Admitted Date</th>")
                    strHtml.AppendLine("        <th>Discharge Date</th>")
                End If

                strHtml.AppendLine("        <th>Status</th>")

                strHtml.AppendLine("        <th width='5%'>&nbsp;</th>")
                strHtml.AppendLine("        <th>Close</th>")
                strHtml.AppendLine("        <th>&nbsp;</th>")
                strHtml.AppendLine("      </tr>")
                strHtml.AppendLine("     </thead>")
                strHtml.AppendLine("     <tbody >")
                ' iCount serves both as the visible serial number and as the test for an empty
                ' result below.
                iCount = 0

                For Each drow As DataRow In dtFeedbacks.Rows

                    iCount = iCount + 1
                    strHtml.AppendLine("<tr>")
                    strHtml.AppendLine("<td>" & iCount & "</td>")
                    strHtml.AppendLine("<td>" & HtmlText(drow("fb_PtNo")) & "</td>")
                    strHtml.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle'>")
                    ' A null photo shows a placeholder image. Otherwise the path is WebImagePath +
                    ' "/PatientPhoto/" + file name, attribute-encoded.
                    If IsDBNull(drow("PATIENTPHOTO")) = True Then
                        strHtml.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                    Else
                        strHtml.AppendLine("<img src='" & HttpUtility.HtmlAttributeEncode(objSettingDto.WebImagePath & "/PatientPhoto/" & drow("PATIENTPHOTO")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                    End If
                    ' Dots are stripped from the alias and a single ". " is added, so "Mr." and
                    ' "Mr" both render as "Mr. ".
                    strHtml.AppendLine(HttpUtility.HtmlEncode(drow("fb_AliasName").ToString.Replace(".", "")) & ". " & HtmlText(drow("fb_PtName")) & "</td>")
                    ' Only non-null, positive parts are shown. For example, YearAge 2, MonthAge 0
                    ' and DayAge 5 give "2Y 5D". If all three parts are zero or null, only " / "
                    ' and the gender remain.
                    Dim strAge As String = ""
                    If IsDBNull(drow("YearAge")) = False Then
                        If drow("YearAge") > 0 Then
                            strAge = "<span style='color:orangered;'>" & drow("YearAge") & "</span>" & "Y "
                        End If
                    End If
                    If IsDBNull(drow("MonthAge")) = False Then
                        If drow("MonthAge") > 0 Then
                            strAge = strAge & "<span style='color:orangered;'>" & drow("MonthAge") & "</span>" & "M "
                        End If
                    End If
                    If IsDBNull(drow("DayAge")) = False Then
                        If drow("DayAge") > 0 Then
                            strAge = strAge & "<span style='color:orangered;'>" & drow("DayAge") & "</span>" & "D"
                        End If
                    End If
                    strHtml.AppendLine("<td>" & strAge & " / " & GetGender(drow("Sex")) & "</td>")

                    strHtml.AppendLine("<td>" & HtmlText(drow("fb_Type")) & "</td>")
                    If Type = "I" Then
                        strHtml.AppendLine("<td>" & HtmlText(drow("fb_IpNo")) & "</td>")
                    End If
                    strHtml.AppendLine("<td></td>")
                    strHtml.AppendLine("<td>" & HtmlText(drow("fb_editDate")) & "</td>")
                    If Type = "O" Then
                        strHtml.AppendLine("<td>" & HtmlText(drow("consultOrDischDate")) & "</td>")
                    ElseIf Type = "I" Then
                        strHtml.AppendLine("<td>" & HtmlText(drow("fb_AdmnDate")) & "</td>")
                        strHtml.AppendLine("<td>" & HtmlText(drow("fb_DiscDate")) & "</td>")
                    End If
                    ' The tests run in order and the first match wins, so a pending row shows
                    ' Pending whatever its action or cancel flags are. If none match, no status
                    ' cell is written for that row.
                    If drow("fb_PendStatus") = "Y" Then
                        strHtml.AppendLine("<td><div class='Completed RowLegend'>Pending</div></td>")
                    ElseIf drow("fb_ActionStatus") = "N" Then
                        strHtml.AppendLine("<td><div class='Reserved RowLegend'>Unverified</div></td>")
                    ElseIf drow("fb_ActionStatus") = "Y" Then
                        strHtml.AppendLine("<td><div class='Arrived RowLegend'>Verified</div></td>")
                    ElseIf drow("fb_CancStatus") = "Y" Then
                        strHtml.AppendLine("<td><div class='Consulted RowLegend'>Cancelled</div></td>")
                    End If
                    strHtml.AppendLine("<td></td>")
                    ' The class 'chk' is what distinguishes the tick box. The row's serial number
                    ' sits in the hidden input two cells later.
                    strHtml.AppendLine("<td>  <input id='chkTick' class='chk' type='checkbox' style='border-left: 3px solid #F00; !important' /></td>")

                    ' Concatenating with String.Empty turns the field into a string before it is
                    ' attribute-encoded.
                    strHtml.AppendLine("<td>   <input type ='hidden' id='hdnPfbSlNo' value='" & HttpUtility.HtmlAttributeEncode(String.Empty & drow("fb_pfbSlNo")) & "' /></td>")
                    strHtml.AppendLine("</tr>")
                Next
                ' The colspan matches the header count: 12 columns for "O", and 14 for "I" (IP No
                ' plus Admitted and Discharge instead of Consulting). Other Type values produce an
                ' empty row.
                If iCount = 0 Then
                    strHtml.AppendLine("<tr>")
                    If Type = "O" Then
                        strHtml.AppendLine("<td colspan='12' style='text-align:center'>No Feedbacks !</td>")
                    ElseIf Type = "I" Then
                        strHtml.AppendLine("<td colspan='14' style='text-align:center'>No Feedbacks !</td>")
                    End If

                    strHtml.AppendLine("</tr>")
                End If
                strHtml.AppendLine("        </tbody></table>")
                strHtml.AppendLine("    </div>")
                strHtml.AppendLine(" </div>")
                ' The markup is written only once it is complete, so an exception anywhere above
                ' sends nothing to the client.
                Me.Response.Write(strHtml.ToString())
            Catch ex As Exception
                ' The exception is logged with the method name and request URL and then swallowed,
                ' so the caller sees an empty response rather than an error.
                Dim objGenLog As New GenFunction
                objGenLog.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , " & _
                                            "Exception: " & ex.Message & " " & _
                                            "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
        End With
    End Sub

#End Region


#Region "Code Migration"
    ''' <summary>
    ''' With addScriptTag True, the script runs once the DOM is ready. Either way, ScriptManager
    ''' emits the surrounding script tags.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag = True Then
            Script = "$(document).ready(function() {   " + Script + "});"
        End If
        ' The key joins a seconds-resolution timestamp with the next Rnd value, so two calls
        ' within the same second still get distinct keys. ScriptManager would otherwise register a
        ' duplicate type and key only once.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub
#End Region

End Class
