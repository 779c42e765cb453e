' Small replacement for the maker's IXNERIA.Utilities.Common library (not to be had): Logger, a
' thread-safe file log with only the members the program calls.
Namespace IXNERIA.Utilities.Common

    Public Class Logger
        Public Enum enuLoggingLevel
            Info
            Warning
            [Error]
        End Enum

        Private Shared objLock As New Object()
        Private strFile As String
        Private blnEnabled As Boolean

        ''' <summary>Creates the folder; lines go to &lt;folder&gt;/&lt;name&gt;.log.</summary>
        Public Sub New(ByVal folder As String, ByVal name As String, ByVal enabled As Boolean)
            blnEnabled = enabled
            If folder <> "" Then System.IO.Directory.CreateDirectory(folder)
            strFile = System.IO.Path.Combine(folder, name & ".log")
        End Sub

        Public Sub WriteLog(ByVal message As String)
            WriteLog(message, enuLoggingLevel.Info)
        End Sub

        Public Sub WriteLog(ByVal message As String, ByVal level As enuLoggingLevel)
            If Not blnEnabled Then Return
            Dim strLine As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & level.ToString() & "] " & message & Environment.NewLine
            SyncLock objLock
                System.IO.File.AppendAllText(strFile, strLine)
            End SyncLock
        End Sub

        Public Sub WriteLog(ByVal ex As Exception)
            WriteLog(ex.ToString(), enuLoggingLevel.Error)
        End Sub

        Public Sub WriteLog(ByVal ex As Exception, ByVal prefix As String)
            WriteLog(prefix & " " & ex.ToString(), enuLoggingLevel.Error)
        End Sub
    End Class

End Namespace
