Namespace Cylaza.Mediware.CAS.Domain

    Public Class PatientFeedBackBLL

        ' The rights rule of the page's lists: an employee linked to the user has the room right on
        ' the admission's bed (I) or the OPD-type right of the patient (O).
        Private Const RightsSql As String =
            "CASE WHEN (PFBMAST.PFC_TYPE = 'I' AND IPADMISS.BD_CODE IN (SELECT BD_CODE FROM PFROOMRIGHTS WHERE EM_CODE IN (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = @UsCode))) " &
            "OR (PFBMAST.PFC_TYPE = 'O' AND PATIENT.PT_CODE IN (SELECT PTC_CODE FROM OPDMASTER WHERE OPDC_CODE IN (SELECT OPDC_CODE FROM PFOPDTYPERIGHTS WHERE EM_CODE IN (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = @UsCode)))) " &
            "THEN 'true' ELSE 'false' END"

        ''' <summary>
        ''' The hospital's OPD room setting, "N" or "Y"; "N" where none is stored.
        ''' </summary>
        Public Function GetPFOPDRoomSettings(ByVal HoCode As String) As String
            Dim dt As DataTable = GetTable("SELECT HOC_PFOPDROOM FROM HOSPITAL WHERE HO_CODE = @HoCode", "@HoCode", HoCode)
            If dt.Rows.Count = 0 Then Return "N"
            Return dt.Rows(0)("HOC_PFOPDROOM").ToString()
        End Function

        ''' <summary>
        ''' Admissions with their patient, bed and doctor, and the feedbacks given for each, where
        ''' Filter (a text that starts with AND) holds. The list date is not part of the query.
        ''' </summary>
        Public Function GetInPatientListFrontDesk(ByVal ListDate As Object, ByVal Filter As String) As DataTable
            Return GetTable("SELECT PATIENT.PT_NO pt_no, PATIENT.PTC_PHOTO PatientPhoto, PATIENT.PTC_PTNAME PatientName, PATIENT.PTN_YEARAGE, PATIENT.PTN_MONTHAGE, PATIENT.PTN_DAYAGE, " &
                "PATIENT.PTC_SEX, PATIENT.PTC_MOBILE, DOCTOR.DOC_NAME DoctorName, IPADMISS.DO_CODE, IPADMISS.IP_NO, BED.BDC_NO BedNo, BED.BDC_ROOMTYPE RoomType, " &
                "TO_CHAR(IPADMISS.IPD_DATE, 'DD/MM/YYYY') AdmitDate, TO_CHAR(IPADMISS.IPD_DISC, 'DD/MM/YYYY') DiscDate, " &
                "(SELECT COUNT(*) FROM PFBMAST WHERE PFBMAST.IP_NO = IPADMISS.IP_NO) count " &
                "FROM IPADMISS JOIN PATIENT ON PATIENT.PT_NO = IPADMISS.PT_NO LEFT JOIN BED ON BED.BD_CODE = IPADMISS.BD_CODE " &
                "LEFT JOIN DOCTOR ON DOCTOR.DO_CODE = IPADMISS.DO_CODE WHERE 1 = 1 " & Filter & " ORDER BY IPADMISS.IPD_DATE, IPADMISS.IP_NO")
        End Function

        Public Function GetOutPatientList(ByVal VisitDate As Date, ByVal Filter As String) As DataTable
            Return GetOutPatientList(Filter, "")
        End Function

        ''' <summary>
        ''' Visits with their patient, doctor and department, and the feedbacks given for each,
        ''' where Filter (a text that starts with AND) holds. VSD_DATE comes as day-Mon-year.
        ''' </summary>
        Public Function GetOutPatientList(ByVal Filter As String, ByVal Text As String) As DataTable
            Return GetTable("SELECT PATIENT.PT_NO, PATIENT.PTC_PHOTO PATIENTPHOTO, PATIENT.PTC_ALIAS sac_alias, PATIENT.PTC_PTNAME PatientName, PATIENT.PTN_YEARAGE, " &
                "PATIENT.PTN_MONTHAGE MONTHAGE, PATIENT.PTN_DAYAGE DAYAGE, PATIENT.PTC_SEX, PATIENT.PTC_NATIONALITY Nationality, DOCTOR.DOC_NAME DoctorName, " &
                "VISITDETL.DO_CODE do_Code, DEPARTMENT.DPC_DESC Department, VISITDETL.VSC_FIRST, VISITDETL.VSN_TOKEN vsn_token, VISITDETL.VSC_SLNO vsc_slno, " &
                "VISITDETL.VSC_STATUS, TO_CHAR(VISITDETL.VSD_DATE, 'DD-Mon-YYYY') VSD_DATE, TO_CHAR(VISITDETL.VSD_DATE, 'HH:MI AM') VISIT, " &
                "(SELECT COUNT(*) FROM PFBMAST WHERE PFBMAST.VSC_SLNO = VISITDETL.VSC_SLNO) count " &
                "FROM VISITDETL JOIN PATIENT ON PATIENT.PT_NO = VISITDETL.PT_NO LEFT JOIN DOCTOR ON DOCTOR.DO_CODE = VISITDETL.DO_CODE " &
                "LEFT JOIN SPECIALITY ON SPECIALITY.SP_CODE = DOCTOR.SP_CODE LEFT JOIN DEPARTMENT ON DEPARTMENT.DP_CODE = SPECIALITY.DP_CODE " &
                "WHERE 1 = 1 " & Filter & " ORDER BY VISITDETL.VSD_DATE, VISITDETL.VSC_SLNO")
        End Function

        ''' <summary>
        ''' Feedbacks of Type ("I" or "O"), as the derived table A. Dates: the consult date (O) or
        ''' the discharge date (I) from FromDate to the end of ToDate, unless Flag is "NoFilter".
        ''' Status "PendingAll" or "ActionPending": open ones (not closed, not cancelled); any other
        ''' status that starts with "P": pending ones; "" or "All": all. PatientNo, when given,
        ''' keeps that patient; Filter, when given, is added with AND.
        ''' </summary>
        Public Function GetFeedBackList(ByVal UserCode As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal Type As String, ByVal Status As String, ByVal PatientNo As String, ByVal Flag As String, ByVal Filter As String) As DataTable
            Dim sSql As String = "SELECT A.*, TO_CHAR(A.FB_DATE, 'DD/MM/YYYY') consultOrDischDate FROM (SELECT PFBMAST.PFB_SLNO, PFBMAST.PFB_SLNO fb_pfbSlNo, PFBMAST.PFF_SLNO fb_formSlNo, PFBFORM.FBC_FORMNAME, " &
                "PATIENT.PT_NO fb_PtNo, PATIENT.PTC_ALIAS fb_AliasName, PATIENT.PTC_PTNAME fb_PtName, PATIENT.PTC_PHOTO PATIENTPHOTO, PATIENT.PTN_YEARAGE YearAge, " &
                "PATIENT.PTN_MONTHAGE MonthAge, PATIENT.PTN_DAYAGE DayAge, PATIENT.PTC_SEX Sex, PATIENT.PTC_MOBILE fb_PtMob, PFBMAST.PFC_TYPE fb_Type, " &
                "PFBMAST.IP_NO fb_IpNo, TO_CHAR(IPADMISS.IPD_DATE, 'DD/MM/YYYY') fb_AdmnDate, TO_CHAR(IPADMISS.IPD_DISC, 'DD/MM/YYYY') fb_DiscDate, " &
                "IPADMISS.IPD_DISC DISC_DATE, CASE PFBMAST.PFC_TYPE WHEN 'O' THEN VISITDETL.VSD_DATE ELSE IPADMISS.IPD_DISC END FB_DATE, " &
                "TO_CHAR(PFBMAST.PFD_DATE, 'DD/MM/YYYY') feedbackDAte, TO_CHAR(PFBMAST.PFD_EDITDATE, 'DD/MM/YYYY') fb_editDate, " &
                "PFBMAST.PFC_PENDSTATUS fb_PendStatus, PFBMAST.PFC_ACTIONSTATUS fb_ActionStatus, PFBMAST.PFC_CANCSTATUS fb_CancStatus, PFBMAST.PFC_CLOSEDSTATUS fb_ClosedStatus, " &
                "(SELECT COUNT(*) FROM PFBDETL WHERE PFBDETL.PFB_SLNO = PFBMAST.PFB_SLNO AND PFBDETL.GR_CODE IS NOT NULL) ActionReq, " &
                "(SELECT COUNT(*) FROM PFBDETL WHERE PFBDETL.PFB_SLNO = PFBMAST.PFB_SLNO AND PFBDETL.PFB_ACTION_STATUS = 'Y') COUNTMNO, " &
                RightsSql & " rights " &
                "FROM PFBMAST JOIN PFBFORM ON PFBFORM.PFF_SLNO = PFBMAST.PFF_SLNO JOIN PATIENT ON PATIENT.PT_NO = PFBMAST.PT_NO " &
                "LEFT JOIN IPADMISS ON IPADMISS.IP_NO = PFBMAST.IP_NO LEFT JOIN VISITDETL ON VISITDETL.VSC_SLNO = PFBMAST.VSC_SLNO) A " &
                "WHERE A.fb_Type = @Type"
            If Flag <> "NoFilter" Then sSql &= " AND A.FB_DATE BETWEEN @FromDate AND @ToDate"
            If Status = "PendingAll" OrElse Status = "ActionPending" Then
                sSql &= " AND A.fb_CancStatus = 'N' AND A.fb_ClosedStatus = 'N'"
            ElseIf Status Like "P*" Then
                sSql &= " AND A.fb_PendStatus = 'Y'"
            End If
            If PatientNo <> "" Then sSql &= " AND A.fb_PtNo = @PtNo"
            If Filter <> "" Then sSql &= " AND " & Filter
            Return GetTable(sSql & " ORDER BY A.PFB_SLNO", "@UsCode", UserCode, "@Type", Type, "@FromDate", FromDate.Date,
                            "@ToDate", ToDate.Date.AddDays(1).AddSeconds(-1), "@PtNo", PatientNo)
        End Function

        ''' <summary>
        ''' The feedback options where Filter, the whole condition, holds.
        ''' </summary>
        Public Function GetOptions(ByVal Filter As String) As DataTable
            Return GetTable("SELECT PFOP_SLNO, PFC_OPTION FROM PFOPTION WHERE " & Filter & " ORDER BY PFC_OPTION")
        End Function

    End Class

End Namespace
