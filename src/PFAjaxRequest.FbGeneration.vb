' Builds an HTML table of patients for feedback generation and writes it straight to the response.
' Type selects the list: current in-patients, in-patients with a discharge request on a chosen
' date, or today's out-patients. The method parses the requested date, falling back to today, and
' reads hospital settings once. It then fetches a DataTable from the feedback business layer using
' an SQL filter fragment. It appends a header and one row per record to a StringBuilder and writes
' the whole fragment in a single call at the end. HtmlText encodes the text pulled from each
' record before it goes into a cell.
#Region "Imports"
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text
Imports System.IO
Imports Cylaza.SystemLib
Imports System.Web.Services
Imports System.Linq
#End Region

Partial Class PFAjaxRequest
    Inherits System.Web.UI.Page
#Region "FrontDesk"
    ''' <summary>
    ''' Type must be "I", "D" or "O". Any other value matches no Case, so nothing is written and no
    ''' error is raised. FromDate is expected in dd/MM/yyyy form and is used only by the two
    ''' in-patient lists.
    ''' </summary>
    Private Sub FB_GetPatientsForFbGeneration(ByVal FromDate As String, ByVal Type As String)
        Dim GN As New GenFunction()
        Dim dstResults As New DataTable()
        Dim dtInPatients As New DataTable()
        Dim dtOutPatients As New DataTable()
        Dim FeedBackBLL As New PatientFeedBackBLL
        Dim OPBLL As New OutPatientBLL()
        Dim AppointmentBLL As New AppointmentBLL()
        Dim InpatBLL As New InPatientBLL()
        Dim strBResult As New StringBuilder()
        Dim vdate As Date
        Dim Count As Integer = 0
        Dim reference As New ReferenceBLL
        Dim SettingsBLL As New SettingsBLL

        Dim strAge As String
        Dim HospitalSettings As New HospitalSettingsDto()
        Dim InvestBLL As New InvestigationBLL()
        Dim DoctorBLL As New DoctorBLL()
        Dim strDataAttributes As String = ""
        Count = 0
        Try
            ' An empty date string skips parsing and uses today. A string that does not match the
            ' dd/MM/yyyy pattern also ends up as today, so the filters below always get a usable
            ' date.
            If FromDate = "" Then
                vdate = Date.Today
            ElseIf GN.ConvertToDate(FromDate, vdate, "dd/MM/yyyy") = False Then
                vdate = Date.Today
            End If

            ' Settings are loaded before the Select because every branch needs WebImagePath for
            ' photo URLs. The out-patient branch also needs AppointmentMode to decide whether a
            ' token column exists.
            HospitalSettings = SettingsBLL.GetHospitalSettings
            ' Every branch follows the same steps: fetch rows, write a fixed header, write one row
            ' per record or a single placeholder row when there are none, then write the buffer.
            Select Case Type
                Case "I"
                    ' The filter keeps admissions made on or before vdate that have no discharge
                    ' date and no status. vdate is formatted with the invariant culture so the
                    ' day/month order always matches the 'dd/MM/yyyy' mask in TO_DATE, whatever
                    ' the server culture is. FromDate itself is passed through unchanged as the
                    ' first argument.
                    dtInPatients = FeedBackBLL.GetInPatientListFrontDesk(FromDate, "AND TRUNC(IPADMISS.IPD_DATE) <= TO_DATE ('" & vdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') AND IPADMISS.IPD_DISC is null AND IPADMISS.IPC_STATUS is null")
                    ' The header below defines 16 columns, counting the blank spacer columns. The
                    ' empty-list row later spans the same 16.
                    strBResult.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='height: 408px;width:100%;'>")
                    strBResult.AppendLine("   <h1>In Patients List</h1>")
                    strBResult.AppendLine("   	<div id='DivOutPatListPending' style='height:362px'>")
                    strBResult.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting' >")
                    strBResult.AppendLine("    <thead>")
                    strBResult.AppendLine("      <tr>")
                    strBResult.AppendLine("        <th></th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th align='center'>Sl#</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Patient ID</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Patient Name</th>")
                    strBResult.AppendLine("        <th>Age/Gender</th>")
                    strBResult.AppendLine("        <th>IP #</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Bed No</th>")
                    strBResult.AppendLine("        <th>Room Type</th>")
                    strBResult.AppendLine("        <th>Admitted Date</th>")
                    strBResult.AppendLine("        <th width='5%'>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Feedback count</th>")
                    strBResult.AppendLine("      </tr>")
                    strBResult.AppendLine("     </thead>")
                    strBResult.AppendLine("     <tbody >")
                    ' Count is reset before the loop. It gives each row its 1-based serial number
                    ' and, once the loop ends, tells whether any rows were found.
                    Count = 0

                    ' Select() with no filter expression returns every row of the table, in table
                    ' order.
                    For Each dr In dtInPatients.Select()
                        Count = Count + 1

                        strBResult.AppendLine("<tr>")
                        strBResult.AppendLine("<td>" + "  <input id='chkTick' class='chk' style='border-left: 3px solid #F00; !important' type='checkbox' />" + "</td>")
                        strBResult.AppendLine("<td></td>")
                        strBResult.AppendLine("<td>" & Count & "</td>")
                        strBResult.AppendLine("<td></td>")
                        ' In this list the patient ID, IP number and admission date cells carry id
                        ' attributes. The discharge-request list writes the same cells without
                        ' ids.
                        strBResult.AppendLine("<td id='pt_No'>" & HtmlText(dr("pt_no")) & "</td>")
                        strBResult.AppendLine("<td></td>")
                        strBResult.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle' width:10%>")
                        ' A DBNull photo shows the shared placeholder image. Otherwise the URL is
                        ' WebImagePath + "/PatientPhoto/" + the encoded file name from the record.
                        If IsDBNull(dr("PatientPhoto")) Then
                            strBResult.AppendLine("<td><img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                        Else
                            strBResult.AppendLine("<td><img src='" & HospitalSettings.WebImagePath & "/PatientPhoto/" & HtmlText(dr("PatientPhoto")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        ' The patient name follows the image inside the same cell and closes it.
                        strBResult.AppendLine(HtmlText(dr("PatientName")) & "</td>")
                        ' The age is built from year, month and day parts. Each part is added only
                        ' when it is non-null and greater than zero, and AndAlso keeps DBNull from
                        ' reaching the comparison. Example: year 0, month 3, day 12 gives "3M
                        ' 12D", with each number in an orange-red span. When every part is null or
                        ' zero, the cell shows only " / " and the gender.
                        strAge = ""
                        If Not IsDBNull(dr("PTN_YEARAGE")) AndAlso dr("PTN_YEARAGE") > 0 Then
                            strAge = "<span style='color:orangered;'>" + Convert.ToString(dr("PTN_YEARAGE")) + "</span>" + "Y "
                        End If
                        If Not IsDBNull(dr("PTN_MONTHAGE")) AndAlso dr("PTN_MONTHAGE") > 0 Then
                            strAge = strAge + "<span style='color:orangered;'>" + Convert.ToString(dr("PTN_MONTHAGE")) + "</span>" + "M "
                        End If
                        If Not IsDBNull(dr("PTN_DAYAGE")) AndAlso dr("PTN_DAYAGE") > 0 Then
                            strAge = strAge + "<span style='color:orangered;'>" + Convert.ToString(dr("PTN_DAYAGE")) + "</span>" + "D"
                        End If
                        strBResult.AppendLine("<td>" & strAge & " / " & GetGender(dr("PTC_SEX")) & "</td>")
                        strBResult.AppendLine("<td id='ip_No'>" & HtmlText(dr("IP_NO")) & "</td>")
                        strBResult.AppendLine("<td></td>")
                        strBResult.AppendLine("<td>" & HtmlText(dr("BedNo")) & "</td>")
                        strBResult.AppendLine("<td>" & HtmlText(dr("RoomType")) & "</td>")
                        strBResult.AppendLine("<td id='admit_Date'>" & HtmlText(dr("AdmitDate")) & "</td>")
                        strDataAttributes = ""
                        strBResult.AppendLine("<td></td>")
                        ' The feedback count comes straight from the record's "count" column,
                        ' centered under the Feedback count header.
                        strBResult.AppendLine("<td style='text-align: center;'>" & HtmlText(dr("count")) & "</td>")
                        strDataAttributes = strDataAttributes & "data-ptno='" & dr("PTC_MOBILE") & "' "
                        strDataAttributes = ""
                        strBResult.AppendLine("</tr>")
                    Next
                    ' No rows produces one centered message row across all 16 header columns, so
                    ' the table is never empty.
                    If Count = 0 Then
                        strBResult.AppendLine("<tr>")
                        strBResult.AppendLine("<td colspan='16' style='text-align:center'>No In Patients !</td>")
                        strBResult.AppendLine("</tr>")
                    End If

                    strBResult.AppendLine("        </tbody></table>")
                    strBResult.AppendLine("    </div>")
                    strBResult.AppendLine(" </div>")
                    ' Nothing reaches the response until the whole table has been built. An
                    ' exception anywhere above this line therefore writes none of this table.
                    Response.Write(strBResult.ToString())
                Case "D"
                    ' The discharge-request list needs a discharge request status of 'Y' and a
                    ' request row dated exactly vdate (compared with TRUNC). Unlike the in-patient
                    ' list, it does not filter on admission date or a null discharge date.
                    dtInPatients = FeedBackBLL.GetInPatientListFrontDesk(FromDate, "AND  IPADMISS.IPC_DICREQSTATUS ='Y' AND IPADMISS.IP_NO in (SELECT IP_NO FROM DISREQUESTDETL WHERE TRUNC(DISREQUESTDETL.REQ_DATE) =TO_DATE ('" & vdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')) ")
                    strBResult.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='height: 408px;width:100%;'>")
                    strBResult.AppendLine("   <h1>Discharge Requested In Patients List</h1>")
                    strBResult.AppendLine("   	<div id='DivOutPatListPending' style='height:362px'>")
                    strBResult.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting' >")
                    strBResult.AppendLine("    <thead>")
                    strBResult.AppendLine("      <tr>")
                    ' The header matches the in-patient list column for column, 16 in all. Only
                    ' the first header label and some title text differ.
                    strBResult.AppendLine("        <th>$</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th align='center'>Sl#</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Patient ID</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Patient Name</th>")
                    strBResult.AppendLine("        <th>Age/Gender</th>")
                    strBResult.AppendLine("        <th>IP No</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Bed No</th>")
                    strBResult.AppendLine("        <th>Room Type</th>")
                    strBResult.AppendLine("        <th>Admitted Date</th>")
                    strBResult.AppendLine("        <th width='5%'>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Feedback Count</th>")
                    strBResult.AppendLine("      </tr>")
                    strBResult.AppendLine("     </thead>")
                    strBResult.AppendLine("     <tbody >")
                    Count = 0

                    ' The row layout mirrors the in-patient loop, with the same age, photo and
                    ' feedback-count handling. The checkbox has no colored border and the cells
                    ' carry no id attributes.
                    For Each dr In dtInPatients.Select()
                        Count = Count + 1

                        strBResult.AppendLine("<tr>")
                        strBResult.AppendLine("<td>" + "  <input id='chkTick' class='chk' type='checkbox' />" + "</td>")
                        strBResult.AppendLine("<td></td>")
                        strBResult.AppendLine("<td>" & Count & "</td>")
                        strBResult.AppendLine("<td></td>")
                        strBResult.AppendLine("<td>" & HtmlText(dr("pt_no")) & "</td>")
                        strBResult.AppendLine("<td></td>")
                        strBResult.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle' width:10%>")
                        If IsDBNull(dr("PatientPhoto")) Then
                            strBResult.AppendLine("<td><img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                        Else
                            strBResult.AppendLine("<td><img src='" & HospitalSettings.WebImagePath & "/PatientPhoto/" & HtmlText(dr("PatientPhoto")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        strBResult.AppendLine(HtmlText(dr("PatientName")) & "</td>")
                        strAge = ""
                        If Not IsDBNull(dr("PTN_YEARAGE")) AndAlso dr("PTN_YEARAGE") > 0 Then
                            strAge = "<span style='color:orangered;'>" + Convert.ToString(dr("PTN_YEARAGE")) + "</span>" + "Y "
                        End If
                        If Not IsDBNull(dr("PTN_MONTHAGE")) AndAlso dr("PTN_MONTHAGE") > 0 Then
                            strAge = strAge + "<span style='color:orangered;'>" + Convert.ToString(dr("PTN_MONTHAGE")) + "</span>" + "M "
                        End If
                        If Not IsDBNull(dr("PTN_DAYAGE")) AndAlso dr("PTN_DAYAGE") > 0 Then
                            strAge = strAge + "<span style='color:orangered;'>" + Convert.ToString(dr("PTN_DAYAGE")) + "</span>" + "D"
                        End If
                        strBResult.AppendLine("<td>" & strAge & " / " & GetGender(dr("PTC_SEX")) & "</td>")
                        strBResult.AppendLine("<td>" & HtmlText(dr("IP_NO")) & "</td>")
                        strBResult.AppendLine("<td></td>")
                        strBResult.AppendLine("<td>" & HtmlText(dr("BedNo")) & "</td>")
                        strBResult.AppendLine("<td>" & HtmlText(dr("RoomType")) & "</td>")
                        strBResult.AppendLine("<td>" & HtmlText(dr("AdmitDate")) & "</td>")
                        strDataAttributes = ""
                        strBResult.AppendLine("<td></td>")
                        strBResult.AppendLine("<td style='text-align: center;'>" & HtmlText(dr("count")) & "</td>")

                        strDataAttributes = strDataAttributes & "data-ptno='" & dr("PTC_MOBILE") & "' "

                        strDataAttributes = ""
                        strBResult.AppendLine("</tr>")

                    Next
                    ' The placeholder spans 16 columns, matching this header as well.
                    If Count = 0 Then
                        strBResult.AppendLine("<tr>")
                        strBResult.AppendLine("<td colspan='16' style='text-align:center'>No In Patients !</td>")
                        strBResult.AppendLine("</tr>")
                    End If

                    strBResult.AppendLine("        </tbody></table>")
                    strBResult.AppendLine("    </div>")
                    strBResult.AppendLine(" </div>")
                    Response.Write(strBResult.ToString())
                Case "O"
                    ' The out-patient list ignores FromDate and vdate. It always uses visits dated
                    ' on the database's current day (trunc(sysdate)), so the requested date has no
                    ' effect here.
                    dtOutPatients = FeedBackBLL.GetOutPatientList(" AND TRUNC(visitdetl.vsd_date) = trunc(sysdate)", "")

                    strBResult.AppendLine(" <div id='DivDashBoardApp' class='LGShadow' style='height: 408px;width:100%;'>")
                    strBResult.AppendLine("    <h1>Out Patients List</h1>")
                    strBResult.AppendLine("        <div id='DivAppList' style='height:362px'>")
                    strBResult.AppendLine("<table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting'>  ")
                    strBResult.AppendLine("    <thead>")
                    strBResult.AppendLine("      <tr>")
                    strBResult.AppendLine("        <th align='center'>$</th>  ")
                    strBResult.AppendLine("        <th align='center'>Sl#</th>")
                    strBResult.AppendLine("        <th>&nbsp;</th>    ")
                    strBResult.AppendLine("        <th>&nbsp;</th>    ")
                    strBResult.AppendLine("        <th>Patient ID</th>")
                    strBResult.AppendLine("        <th>Patient Name</th>")
                    strBResult.AppendLine("        <th>Age/Gender</th>")
                    strBResult.AppendLine("        <th>Type</th>")
                    strBResult.AppendLine("        <th>Nationality</th>")
                    ' The token column appears only in token appointment mode. Each row checks the
                    ' same setting, so header and body cells stay aligned.
                    If HospitalSettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.Token Then
                        strBResult.AppendLine("        <th>Token</th>")
                    End If
                    strBResult.AppendLine("        <th>Arrived Time</th>")
                    strBResult.AppendLine("        <th>Status</th>")
                    strBResult.AppendLine("        <th width='5%'>&nbsp;</th>")
                    strBResult.AppendLine("        <th>Feedback Count</th>")
                    strBResult.AppendLine("      </tr>")
                    strBResult.AppendLine("     </thead>")
                    strBResult.AppendLine("     <tbody>")


                    Count = 0

                    ' The DataTable filter keeps only visits with status V, A, P, C or O, the same
                    ' codes the status cell below turns into labels.
                    For Each dr In dtOutPatients.Select("VSC_STATUS in ('V','A','P','C','O')")
                        Count = Count + 1

                        strBResult.AppendLine("<tr>")
                        strBResult.AppendLine("<td>" + "  <input id='chkTick' class='chk' type='checkbox' />" + "</td>")
                        strBResult.AppendLine("<td>" & Count & "</td>")
                        strBResult.AppendLine("<td>&nbsp;</td>")
                        strBResult.AppendLine("<td>&nbsp;</td>")
                        strBResult.AppendLine("<td>" & HtmlText(dr("PT_NO")) & "</td>")
                        ' Unlike the in-patient lists, the photo and name share one cell without
                        ' an extra nested cell.
                        strBResult.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle'>")

                        If IsDBNull(dr("PATIENTPHOTO")) Then
                            strBResult.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                        Else
                            strBResult.AppendLine("<img src='" & HospitalSettings.WebImagePath & "/PatientPhoto/" & HtmlText(dr("PATIENTPHOTO")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If

                        ' Periods are removed from the salutation alias and ". " is added back, so
                        ' "Mr." and "Mr" both show as "Mr. " before the encoded name.
                        strBResult.AppendLine(HtmlText(dr("sac_alias").ToString.Replace(".", "")) & ". " & HtmlText(dr("PATIENTNAME")) & "</td>")
                        strAge = ""
                        If Not IsDBNull(dr("PTN_YEARAGE")) AndAlso dr("PTN_YEARAGE") > 0 Then
                            strAge = "<span style='color:orangered;'>" + Convert.ToString(dr("PTN_YEARAGE")) + "</span>" + "Y "
                        End If
                        ' Out-patient records supply month and day ages as MONTHAGE and DAYAGE,
                        ' while the year still comes from PTN_YEARAGE. The same positive-only rule
                        ' applies.
                        If Not IsDBNull(dr("MONTHAGE")) AndAlso dr("MONTHAGE") > 0 Then
                            strAge = strAge + "<span style='color:orangered;'>" + Convert.ToString(dr("MONTHAGE")) + "</span>" + "M "
                        End If
                        If Not IsDBNull(dr("DAYAGE")) AndAlso dr("DAYAGE") > 0 Then
                            strAge = strAge + "<span style='color:orangered;'>" + Convert.ToString(dr("DAYAGE")) + "</span>" + "D"
                        End If
                        strBResult.AppendLine("<td>" & strAge & " / " & GetGender(dr("PTC_SEX")) & "</td>")

                        ' A null first-visit flag leaves the Type cell blank. Otherwise "R" shows
                        ' as Old and any other value as New.
                        If Not IsDBNull(dr("VSC_FIRST")) Then

                            strBResult.AppendLine("<td>" & IIf(dr("VSC_FIRST") = "R", "Old", "New") & "</td>")
                        Else

                            strBResult.AppendLine("<td>" & "</td>")
                        End If
                        strBResult.AppendLine("<td>" & HtmlText(dr("Nationality")) & "</td>")

                        If HospitalSettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.Token Then
                            strBResult.AppendLine("<td>" & HtmlText(dr("vsn_token")) & "</td>")
                        End If
                        ' The VISIT column fills the Arrived Time cell and is encoded like the
                        ' other text values.
                        strBResult.AppendLine("<td>" & HtmlText(dr("VISIT")) & "</td>")
                        strDataAttributes = ""
                        ' Each status maps to a label whose CSS class matches the label text. V
                        ' and P share the Arrived label.
                        Select Case dr("VSC_STATUS")
                            Case "V", "P"
                                strBResult.AppendLine("<td><div class='Arrived RowLegend'>" & "Arrived" & "</div></td>")
                            Case "A"
                                strBResult.AppendLine("<td><div class='Pre-Consult RowLegend'>" & "Pre-Consult" & "</div></td>")
                            Case "C"
                                strBResult.AppendLine("<td><div class='Consulted RowLegend'>" & "Consulted" & "</div></td>")
                            Case "O"
                                strBResult.AppendLine("<td><div class='Completed RowLegend'>" & "Completed" & "</div></td>")
                            Case Else
                                strBResult.AppendLine("<td>" & "</td>")

                        End Select
                        strBResult.AppendLine("<td></td>")
                        ' The feedback count is taken from the record's "count" column, the same
                        ' as in the in-patient lists.
                        strBResult.AppendLine("<td style='text-align: center;'>" & HtmlText(dr("count")) & "</td>")

                        strDataAttributes = "data-visitno='" & dr("vsc_slno") & "' "
                        strDataAttributes = strDataAttributes & "data-ptno='" & dr("PT_NO") & "' "
                        If Not IsDBNull(dr("VSD_DATE")) Then
                            strDataAttributes = strDataAttributes & "data-visitdate='" & dr("VSD_DATE") & "' "
                        End If
                        If Not IsDBNull(dr("VSC_STATUS")) Then
                            strDataAttributes = strDataAttributes & "data-visitstatus='" & dr("VSC_STATUS") & "'"
                        End If
                        strDataAttributes = ""
                        strBResult.AppendLine("</tr>")

                    Next
                    ' The message row spans 14 columns, which is the header's column count when
                    ' the token column is absent.
                    If Count = 0 Then
                        strBResult.AppendLine("<tr>")
                        strBResult.AppendLine("<td colspan='14' style='text-align:center'>No Patient Waiting for Visit !</td>")
                        strBResult.AppendLine("</tr>")
                    End If

                    strBResult.AppendLine("        </tbody></table>")
                    strBResult.AppendLine("    </div>")
                    strBResult.AppendLine(" </div>")
                    Response.Write(strBResult.ToString())

            End Select
        Catch ex As Exception
            ' A fresh GenFunction is used for logging. The entry records the method name found
            ' through reflection, the exception message and the raw request URL. The exception is
            ' not rethrown, so the caller receives no table output for this request.
            Dim objError As New GenFunction()
            objError.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull. Any other value is converted with CStr and
    ''' HTML-encoded, so a value such as A&amp;B is written as A&amp;amp;B and cannot open markup
    ''' inside the generated table.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return Server.HtmlEncode(CStr(value))
    End Function

#End Region

End Class
