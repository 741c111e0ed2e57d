' Builds HTML fragments for an EMR page and writes them straight to the HTTP response: a patient
' header card with photo, id, name, gender and age, mobile number and a toolbar of patient tool
' icons, plus a server date and time strip. EMR_LoadPatientInfo reads the patient row and hospital
' settings, and optionally a per-user menu table keyed on session values. It assembles the markup
' in a StringBuilder and uses GetGender to turn the sex code into text. Nothing is returned; all
' output goes through Response.Write, and failures are only logged.
Imports System.Text
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class PFAjaxRequest
    Inherits System.Web.UI.Page

#Region "EMR PLAN 29-01-2018"

    ''' <summary>
    ''' sCallFrom controls two things: any non-empty value loads the user's menu rows, but only "OP"
    ''' uses them to filter the toolbar. Any other value, including empty, shows all nine tool
    ''' icons.
    ''' </summary>
    Private Sub EMR_LoadPatientInfo(ByVal sPatientNo As String, Optional ByVal sCallFrom As String = "")
        Dim oPatientDt As New DataTable
        Dim oHospitalSettings As New HospitalSettingsDto
        Dim oSettingsBLL As New SettingsBLL
        Dim oStringBuilder As New StringBuilder
        Dim oGenFunction As New GenFunction
        Dim oPatientBLL As New PatientBLL
        Dim oMenuDt As New DataTable
        Dim strAge As String
        Try
            If sCallFrom <> "" Then
                ' The menu query is keyed on the session's hoCode, UserCode and UserName, so the
                ' toolbar reflects the logged-in user's menu rights for the calling screen.
                oMenuDt = New MenuBLL().GetUserMenuData(Session("hoCode"), Session("UserCode"), Session("UserName"), sCallFrom, "S", "")
            End If
            oHospitalSettings = oSettingsBLL.GetHospitalSettings()

            oPatientDt = oPatientBLL.GetPatientById(sPatientNo, "", "", "", "")
            ' An unknown patient number ends the method without writing anything, so the caller
            ' receives an empty response rather than an empty card.
            If oPatientDt.Rows.Count = 0 Then Exit Sub

            ' The age text joins only the non-zero parts with ", ". For example, 3 years, 0 months
            ' and 5 days gives "3 Years, 5 Days". If all three are zero, strAge stays Nothing, and
            ' the header line shows just the gender followed by ", ".
            If oPatientDt.Rows(0).Item("PTN_YEARAGE") > 0 Then
                strAge = oPatientDt.Rows(0).Item("PTN_YEARAGE") & " Years"
            End If
            If oPatientDt.Rows(0).Item("PTN_MONTHAGE") > 0 Then
                If strAge <> "" Then
                    strAge = strAge & ", "
                End If
                strAge = strAge & oPatientDt.Rows(0).Item("PTN_MONTHAGE") & " Months"
            End If

            If oPatientDt.Rows(0).Item("PTN_DAYAGE") > 0 Then
                If strAge <> "" Then
                    strAge = strAge & ", "
                End If
                strAge = strAge & oPatientDt.Rows(0).Item("PTN_DAYAGE") & " Days"
            End If
            oStringBuilder.AppendLine("<div id='divPatDG' style='width:100%;margin-bottom: 20px;'>")
            oStringBuilder.AppendLine(" <img  id='PatimgPhoto' class='LGShadow LGBorder' ")
            ' The photo URL is the configured WebImagePath plus "\PatientPhoto\" plus the stored
            ' file name, HTML-encoded because it sits inside a quoted attribute. A DBNull photo
            ' falls back to the placeholder image.
            If IsDBNull(oPatientDt.Rows(0).Item("PatientPhoto")) = False Then

                oStringBuilder.AppendLine("src='" & System.Web.HttpUtility.HtmlEncode(oHospitalSettings.WebImagePath & "\PatientPhoto\" & oPatientDt.Rows(0).Item("PatientPhoto").ToString) & "'")
            Else
                oStringBuilder.AppendLine("src='../Img/nophoto.png'")
            End If
            ' This closes the img tag opened above. The src attribute is written between the two
            ' lines, so the three appends must stay in this order.
            oStringBuilder.AppendLine("style='padding: 4px;border-color: rgb(168, 168, 168);margin-bottom: 5px;height:88px;float:left; margin-right:10px' align='middle'>")
            oStringBuilder.AppendLine("<div id='lblPatId' style='color: rgb(255, 0, 41);'>" & System.Web.HttpUtility.HtmlEncode(oPatientDt.Rows(0).Item("PT_NO").ToString) & "</div>")
            ' ProperCase turns an all-caps stored name into title case before encoding.
            oStringBuilder.AppendLine("  <div id='lblPatName' style='font-weight: bold;'>" & System.Web.HttpUtility.HtmlEncode(StrConv(oPatientDt.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase)) & " </div>")
            ' The gender and age values are not encoded. GetGender returns fixed words, and strAge
            ' is built only from the numeric age columns and literal text.
            oStringBuilder.AppendLine(" <div id='lblPatDOB'>" & GetGender(oPatientDt.Rows(0).Item("PTC_SEX")) & ", " & strAge & "</div>")
            oStringBuilder.AppendLine("<div id='lblPatContact' style=''>" & System.Web.HttpUtility.HtmlEncode(oPatientDt.Rows(0).Item("PTC_MOBILE").ToString) & "</div>   ")
            oStringBuilder.AppendLine(" </div>")
            ' This repeats the photo test from the image branch. Without a photo, the toolbar gets
            ' a 40px top margin and bottom alignment instead of the default spacing.
            If IsDBNull(oPatientDt.Rows(0).Item("PatientPhoto")) = False Then
                oStringBuilder.AppendLine("<div id='divPatientToolBar'>")
            Else
                oStringBuilder.AppendLine("<div id='divPatientToolBar' style='margin-top:40px;vertical-align:bottom'>")
            End If
            oStringBuilder.AppendLine(" <div style='float:right;'>")
            ' On the "OP" path, each icon appears only when the menu table holds a row with the
            ' matching CMENU_UNIQUEID. The ids and the PToolClick class match the unconditional
            ' branch, so client-side handlers find the same elements either way.
            If sCallFrom = "OP" Then
                If oMenuDt.Select("CMENU_UNIQUEID='PATIENT_INFORMATION_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine("  <img src='../img/Info.png' id='btnToolInfo' class='NewButton PToolClick' title='Patient Information' />")
                End If
                If oMenuDt.Select("CMENU_UNIQUEID='LAB_RESULT_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine("  <img src='../img/LabResult.png' id='btnToolLab' class='NewButton PToolClick' title='Lab Result'/>")
                End If
                If oMenuDt.Select("CMENU_UNIQUEID='RADIOLOGY_RESULT_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine("  <img src='../img/RdioResult.png' id='btnToolRadio' class='NewButton PToolClick' title='Radiology Result'/>")
                End If
                If oMenuDt.Select("CMENU_UNIQUEID='PATIENT_LOG_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine("  <img src='../img/PatientLog.png' id='btnToolPLog' class='NewButton PToolClick' title='Patient Log' />")
                End If
                If oMenuDt.Select("CMENU_UNIQUEID='LETTERS_AND_CERTIFICATES_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine(" <img src='../img/Letters.png' id='btnToolLetters' class='NewButton PToolClick' title='Letters & Certificates' />")
                End If
                If oMenuDt.Select("CMENU_UNIQUEID='PATIENT_FILES_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine(" <img src='../img/Attach.png' id='btnToolAttach' class='NewButton PToolClick' title='Patient Files' />")
                End If
                If oMenuDt.Select("CMENU_UNIQUEID='TREATMENT_SUMMARY_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine(" <img src='../img/TreatmentSum.png' id='btnToolTreatment' class='NewButton PToolClick' title='Treatment Summary' />")
                End If
                If oMenuDt.Select("CMENU_UNIQUEID='EXTERNAL_TREATMENT_SUMMARY_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine(" <img src='../img/ExtTreatmentSum.png' id='btnToolExternalTreatment' class='NewButton PToolClick' title='External Treatment Summary' />")
                End If
                If oMenuDt.Select("CMENU_UNIQUEID='PATIENT_MESSAGE_VIEW_TOOL'").Length > 0 Then
                    oStringBuilder.AppendLine(" <img src='../img/Tool-PMessage.png' id='btnPatientmsg' style='width:16px;' class='NewButton PToolClick' title='Patient Message' />")
                End If
            Else
                oStringBuilder.AppendLine("  <img src='../img/Info.png' id='btnToolInfo' class='NewButton PToolClick' title='Patient Information' />")
                oStringBuilder.AppendLine("  <img src='../img/LabResult.png' id='btnToolLab' class='NewButton PToolClick' title='Lab Result'/>")
                oStringBuilder.AppendLine("  <img src='../img/RdioResult.png' id='btnToolRadio' class='NewButton PToolClick' title='Radiology Result'/>")
                oStringBuilder.AppendLine("  <img src='../img/PatientLog.png' id='btnToolPLog' class='NewButton PToolClick' title='Patient Log' />")
                oStringBuilder.AppendLine(" <img src='../img/Letters.png' id='btnToolLetters' class='NewButton PToolClick' title='Letters & Certificates' />")
                oStringBuilder.AppendLine(" <img src='../img/Attach.png' id='btnToolAttach' class='NewButton PToolClick' title='Patient Files' />")
                oStringBuilder.AppendLine(" <img src='../img/TreatmentSum.png' id='btnToolTreatment' class='NewButton PToolClick' title='Treatment Summary' />")
                oStringBuilder.AppendLine(" <img src='../img/ExtTreatmentSum.png' id='btnToolExternalTreatment' class='NewButton PToolClick' title='External Treatment Summary' />")
                oStringBuilder.AppendLine(" <img src='../img/Tool-PMessage.png' id='btnPatientmsg' style='width:16px;' class='NewButton PToolClick' title='Patient Message' />")
            End If

            ' These hidden inputs echo the request's VisitSlno, VisitDate and docode values back
            ' to the page, HTML-encoded because they come from the client. A missing parameter
            ' yields an empty value attribute.
            oStringBuilder.AppendLine("<input type='hidden' id='hdnVisitNo' value='" & System.Web.HttpUtility.HtmlEncode(Request("VisitSlno")) & "' />")
            oStringBuilder.AppendLine("<input type='hidden' id='hdnVisitDate' value='" & System.Web.HttpUtility.HtmlEncode(Request("VisitDate")) & "'/>")
            oStringBuilder.AppendLine("<input type='hidden' id='hdnDo_Code' value='" & System.Web.HttpUtility.HtmlEncode(Request("docode")) & "'/>")
            oStringBuilder.AppendLine(" </div>")
            oStringBuilder.AppendLine("</div>")
            ' The whole fragment is written in one call at the end. If an exception occurs
            ' earlier, no partial markup reaches the client.
            Response.Write(oStringBuilder.ToString)
        Catch ex As Exception
            Dim oErrorLog As New GenFunction
            ' The log entry records the method name via reflection, the exception message and the
            ' raw request URL. The exception is then swallowed, so the caller sees an empty
            ' response instead of an error.
            oErrorLog.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the server's current date and time as two spans for the page to display.
    ''' </summary>
    Private Sub EMR_GetDateTime()
        Dim html As String = ""
        ' The format gives the two-digit day, the full weekday name, the abbreviated month and the
        ' four-digit year. InvariantCulture keeps the names in English whatever the server
        ' culture.
        html = "<span id='spnServerDate' class='ServerDate'>" & DateTime.Today.ToString("dd dddd, MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</span>"
        ' The time uses a 12-hour clock with an AM/PM designator and a trailing space. It reads
        ' DateTime.Now separately from the DateTime.Today call above.
        html = html & "<span style='margin-left:15px;' id='spnServerTime' class='ServerTime'>" & DateTime.Now.ToString("hh:mm:ss tt ", System.Globalization.CultureInfo.InvariantCulture) & "</span> "
        Response.Write(html)
    End Sub

#End Region

    ''' <summary>
    ''' Maps the stored sex code to display text. "M", "F" and "T" have their own words, while "O"
    ''' and every other value, including empty, become "Other".
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function
End Class
