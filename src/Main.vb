''' <summary>
''' Starts the program. With /dev it runs device registration from the INI file beside the
''' executable and shows no form. Otherwise it runs mainForm, modeless with /s and modal without it.
''' </summary>
Public Class Main
    '=================
    '=================

    Public Shared Sub Main()
        ' ********************
        '   Main()
        '
        Try
            '
            Dim ci As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
            Dim strINIFile As String = Application.StartupPath & "\" & My.Application.Info.AssemblyName & ".ini"      'PINChkT.ini
            ' Any exception from here on ends the process with exit code 1 and no message.
            Dim strArg As String = Command().ToLower(ci)
            '
            If InStr(strArg, "/dev") > 0 Then
                Dim clsRegDevT3 As New RegDevT3
                Call clsRegDevT3.RegDevice(strINIFile)
                Return
            End If
            '
            ' ********************
            '
            Dim oForm As System.Windows.Forms.Form = New mainForm()

            ' InStr finds /s anywhere in the lowered command line, so text such as /silent also
            ' picks the modeless path.
            If InStr(strArg, "/s") > 0 Then
                Call oForm.Show()
            Else
                oForm.ShowDialog()
            End If
            oForm = Nothing

        Catch eX As Exception
            Environment.ExitCode = 1
        End Try
    End Sub
End Class
