Imports System.Configuration
Imports System.Globalization
Imports System.IO

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' General functions of the layer: reading dates and writing the error log.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' Reads Text in exactly the given format, in the invariant culture. Returns False when it
        ''' does not parse.
        ''' </summary>
        Public Function ConvertToDate(ByVal Text As String, ByRef Value As Date, ByVal Format As String) As Boolean
            Return Date.TryParseExact(Text, Format, CultureInfo.InvariantCulture, DateTimeStyles.None, Value)
        End Function

        ''' <summary>
        ''' Appends a dated entry, the message and the exception, to the log file that the
        ''' LogFile setting names (a path relative to the site's folder, or a full path).
        ''' </summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal Ex As Exception, ByVal Extra1 As String, ByVal Extra2 As String)
            Dim sPath As String = Path.Combine(HttpRuntime.AppDomainAppPath, ConfigurationManager.AppSettings("LogFile"))
            Directory.CreateDirectory(Path.GetDirectoryName(sPath))
            File.AppendAllText(sPath, Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & Message & Environment.NewLine & Ex.ToString() & Environment.NewLine)
        End Sub

    End Class

End Namespace
