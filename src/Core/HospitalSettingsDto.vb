Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' The settings row of the installation.
    ''' </summary>
    Public Class HospitalSettingsDto

        Public Enum AppointmentModes
            Token = 1
        End Enum

        Public Property WebImagePath As String
        Public Property AppointmentMode As AppointmentModes

    End Class

End Namespace
