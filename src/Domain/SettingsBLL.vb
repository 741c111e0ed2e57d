Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL

        ''' <summary>
        ''' The settings row of the installation; empty settings where none is stored.
        ''' </summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim oSettings As New HospitalSettingsDto
            Dim dt As DataTable = GetTable("SELECT HSC_WEBIMAGEPATH, HSN_APPOINTMENTMODE FROM HOSPITALSETTINGS")
            If dt.Rows.Count > 0 Then
                oSettings.WebImagePath = dt.Rows(0)("HSC_WEBIMAGEPATH").ToString()
                oSettings.AppointmentMode = CInt(dt.Rows(0)("HSN_APPOINTMENTMODE"))
            End If
            Return oSettings
        End Function

    End Class

End Namespace
