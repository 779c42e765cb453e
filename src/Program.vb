' The start: runs one process of clsMWISIPProcess, named on the command line.
Module Program

    Sub Main(ByVal args As String())
        ' Exactly one argument is allowed, matched without regard to case: "gtd" passes because
        ' both this check and the Select below compare the upper-cased text.
        If args.Length <> 1 OrElse Array.IndexOf(New String() {"SIP", "GTD", "SI"}, args(0).ToUpper()) < 0 Then
            Console.WriteLine("Usage: QuavaLorQuavaLor SIP|GTD|SI")
            ' A nonzero exit code tells the caller the usage was wrong.
            Environment.ExitCode = 1
            Return
        End If
        Dim objProcess As New clsMWISIPProcess()
        Select Case args(0).ToUpper()
            Case "SIP"
                objProcess.Process_SIP()
            Case "GTD"
                objProcess.Process_GTD()
            Case "SI"
                objProcess.Process_StandingInstructionRequests()
        End Select
    End Sub

End Module
