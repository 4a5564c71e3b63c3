' Runs a fixed series of image checks through ClassCheckError and shows the report in txtBox and
' failures in lblsummary. Shown drives the run: it picks the INI file, prepares the log through
' GetLogFilename, handles /dev, sets the /fbi and Win7 flags, and, if CheckCommonFiles succeeds,
' calls CheckEachError and saves the report. CheckEachError appends each check's GetErrStr text
' straight after that check, so the report follows call order, and it gathers failure lines in
' g_strSummary. The /fbi option and the PBR flag files decide which checks run.
Imports System.Globalization
Public Class mainForm
    Private g_strLogFile As String

    ''' <summary>
    ''' Every check runs through this one instance, and its GetErrStr text is appended to the report
    ''' after each check call.
    ''' </summary>
    Private clsCErr As New ClassCheckError
    Private g_bDebug As Boolean = False

    Private g_strSummary As String = ""
    ''' <summary>
    ''' Set from /fbi. When True, CheckEachError skips the device manager, install log,
    ''' InstallShield, bad-line, free-space, hibernation and warning-log checks, and passes the flag
    ''' on to CheckCommonInfo and CheckQFEOffline.
    ''' </summary>
    Private g_bFBI As Boolean = False
    Private g_bMIR As Boolean = False
    Private g_bWin7 As Boolean = False

    ''' <summary>
    ''' Sits beside the executable under the assembly name. Shown falls back to PATH_APP_INI when
    ''' this file is missing, but GetLogFilename reads this path either way.
    ''' </summary>
    Private g_strINIFile As String = Application.StartupPath & "\" & My.Application.Info.AssemblyName & ".ini"     'PINChkT.ini
    Private Const PATH_APP_INI As String = "C:\system.sav\util\PinChkT.ini"
    '
    '====================
    '   files for status
    Private Const FILE_PBR_FLAG As String = "c:\system.sav\Flags\PBR.flg"
    Private Const FILE_PBR_REFRESH_FLAG As String = "c:\system.sav\Flags\PBRRefresh.flg"
    Private Const FILE_PBR_RESET_FLAG As String = "c:\system.sav\Flags\PBRReset.flg"
    Private Const FILE_BEARMETAL_FLAG As String = "c:\system.sav\Flags\PBRBareMetal.flg"
    Private Const FILE_WIN7_FLAG As String = "c:\system.sav\Flags\Win7.flg"
    '
    '
    Public Declare Auto Function WritePrivateProfileString Lib _
        "Kernel32.dll" _
        (ByVal lpAppName As String, _
          ByVal lpKeyName As String, _
          ByVal lpString As String, _
          ByVal lpFileName As String) _
    As Integer

    Public Declare Auto Function GetPrivateProfileString Lib _
        "Kernel32.dll" _
        (ByVal lpAppName As String, _
          ByVal lpKeyName As String, _
          ByVal lpDefault As String, _
          ByVal lpReturnedString As System.Text.StringBuilder, _
          ByVal nSize As Integer, _
          ByVal lpFileName As String) _
      As Integer

    ''' <summary>
    ''' Reads LOGFILE and DEBUG, supplies the default log path, makes sure its folder exists and
    ''' renames any earlier log. Returns False only when the folder cannot be created, and a missing
    ''' INI gives the defaults NO_LOG and 0.
    ''' </summary>
    Private Function GetLogFilename() As Boolean
        '
        ' ********************
        '   get information from PinChkT.ini
        '
        Dim sb As New System.Text.StringBuilder(512)
        '
        GetPrivateProfileString("PreinChk", "LOGFILE", "NO_LOG", sb, sb.Capacity, g_strINIFile)
        g_strLogFile = sb.ToString
        '
        GetPrivateProfileString("PreinChk", "DEBUG", "0", sb, sb.Capacity, g_strINIFile)
        ' Val parses the leading number, so 1 or 1.0 turns debug output on, while 0, other numbers
        ' or text leave it off.
        If Val(sb.ToString) = 1 Then
            g_bDebug = True
        End If
        '
        '
        If g_strLogFile = "NO_LOG" Then
            g_strLogFile = "C:\System.sav\Logs\PINChkT.log"
        End If
        '
        Dim strLogDirectory As String = ""
        ' The path must contain a backslash, and the folder is the text before the last one.
        ' C:\PINChkT.log gives C:, which the next step turns into the root C:\.
        strLogDirectory = g_strLogFile.Substring(0, g_strLogFile.LastIndexOf("\"))
        If (strLogDirectory.Length < 3) Then
            strLogDirectory &= "\"
        End If
        '
        If g_bDebug Then
            txtBox.Text &= vbCrLf & "LogFile: " & g_strLogFile & vbCrLf & _
                "Directory: " & strLogDirectory & vbCrLf
        End If
        '
        '
        If System.IO.Directory.Exists(strLogDirectory) = False Then
            Try
                System.IO.Directory.CreateDirectory(strLogDirectory)
            Catch ex As Exception
                MsgBox("Couldn't create the folder for log file....")
                Return False
            End Try
        End If
        '
        If System.IO.File.Exists(g_strLogFile) Then
            ' Keeps an earlier log by appending the time as HHmmss plus .log, so PINChkT.log
            ' becomes PINChkT.log143005.log at 14:30:05.
            System.IO.File.Move(g_strLogFile, g_strLogFile & Hour(Now).ToString("00") & _
                                Minute(Now).ToString("00") & _
                                Second(Now).ToString("00") & ".log")
        End If
        Return True
    End Function
    '
    '   ************************************************************
    '
    Private Sub mainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' ********************
        '   Load
        '
        '
        ' ********************
        '   check command line
        '
        Dim oNow As DateTime = Now      '
        Dim ci As CultureInfo = New CultureInfo("en-US")
        ' The stamp uses en-US month names and the 12-hour hh field with no AM/PM marker.
        Dim strTime As String = "[" + oNow.ToString("MMM dd, yyyy  hh:mm:ss.fff", ci) + "]  "
        '
        If InStr(Command().ToLower(ci), "/fbi") > 0 Then
            ' Load sets the /fbi and Win7 flags first, and Shown sets them again from the same
            ' sources before any check runs.
            g_bFBI = True
        End If
        '
        If System.IO.File.Exists(FILE_WIN7_FLAG) Then
            g_bWin7 = True
        End If
        '
        txtBox.Text &= "==================================================" & vbCrLf
        txtBox.Text &= "Created : " & strTime & vbCrLf
        txtBox.Text &= "==================================================" & vbCrLf

    End Sub
    '
    '   ************************************************************
    '
    Public Function CheckEachError() As Integer
        ' **********************************************************************
        '   Main routine to check each error...
        '
        Dim bError As Boolean = True
        '
        ' ********************
        '
        clsCErr.CheckCommonInfo(g_bFBI)
        txtBox.Text &= clsCErr.GetErrStr
        '
        txtBox.Text &= clsCErr.GetBIOSInfo
        txtBox.Text &= "--------------------------------------------------" & vbCrLf
        ' **********************************************************************
        '   Error100: DevMgr.log
        '
        '   PBR refresh = No
        '   PBr Reset
        '
        Dim bSkip As Boolean = False
        '
        If System.IO.File.Exists(FILE_PBR_REFRESH_FLAG) Then
            txtBox.Text &= vbCrLf & "This is PBR Refresh." & vbCrLf & _
                                    "Some checking will be skipped..." & vbCrLf & _
                        "--------------------------------------------------" & vbCrLf & vbCrLf
            ' Both the PBR Refresh and PBR Reset flag files set bSkip, which skips the offline QFE
            ' and free-space checks. The Bare Metal flag below only adds a note.
            bSkip = True
        End If
        '
        If System.IO.File.Exists(FILE_PBR_RESET_FLAG) Then
            txtBox.Text &= vbCrLf & "This is PBR Reset image (but, not Bare Metal case)." & vbCrLf & _
                                    "Some checking will be skipped..." & vbCrLf & _
                        "--------------------------------------------------" & vbCrLf & vbCrLf
            bSkip = True
        End If
        '
        If System.IO.File.Exists(FILE_BEARMETAL_FLAG) Then
            txtBox.Text &= vbCrLf & "This is PBR Reset image (Bare Metal case)." & vbCrLf & _
                        "--------------------------------------------------" & vbCrLf & vbCrLf
        End If
        '
        If g_bFBI = False Then
            ' The checks share one pattern: run the check, append GetErrStr and a divider, and on
            ' failure add a summary line and set bError to False, so bError True means nothing has
            ' failed yet.
            Dim bCheck As Boolean = clsCErr.CheckRegDevT()
            txtBox.Text &= clsCErr.GetErrStr
            txtBox.Text &= "--------------------------------------------------" & vbCrLf
            '
            If bCheck = False Then
                g_strSummary &= "FAILED : DEVICE MANAGER for BANGED-OUT DEVICES" & vbCrLf
                bError = False
            End If
        End If
        ' **********************************************************************
        '   Error200: FAILURE.flg
        '
        Dim bNoFailureFlag As Boolean = clsCErr.CheckFAILURE_FLAG()
        ' Runs in every mode, like the .DMP check, regardless of /fbi and the PBR flags.
        txtBox.Text &= clsCErr.GetErrStr
        txtBox.Text &= "--------------------------------------------------" & vbCrLf
        '
        If bNoFailureFlag = False Then
            g_strSummary &= "FAILED : Found FAILURE.flg..." & vbCrLf
            bError = False
        End If
        ' **********************************************************************
        '   Error300: INSTALL.log
        '
        If g_bFBI = False Then
            Dim bCheck As Boolean = clsCErr.CheckInstallLog
            txtBox.Text &= clsCErr.GetErrStr
            txtBox.Text &= "--------------------------------------------------" & vbCrLf
            If bCheck = False Then
                g_strSummary &= "FAILED : TIMEOUT in INSTALL.LOG" & vbCrLf
                bError = False
            End If
            ' InstallShield results go to ISLogChkT.log only, not to the report or the summary.
            IShield.SearchInstallSheildSetupFromReg()
            IShield.CheckInstallLog()
        End If
        ' **********************************************************************
        '   Error 500: .DMP files
        '
        Dim bBSOD As Boolean = clsCErr.CheckBSOD()
        txtBox.Text &= clsCErr.GetErrStr
        txtBox.Text &= "--------------------------------------------------" & vbCrLf
        '
        If bBSOD = False Then
            g_strSummary &= "FAILED : EXISTENCE OF *.DMP FILES" & vbCrLf
            bError = False
        End If
        ' **********************************************************************
        '   Error600: bad_line
        '
        If g_bFBI = False Then
            Dim bBadLine As Boolean = clsCErr.CheckBadLine
            txtBox.Text &= clsCErr.GetErrStr
            txtBox.Text &= "--------------------------------------------------" & vbCrLf
            If bBadLine = False Then
                g_strSummary &= "FAILED : DATA CORRPUTIONS in INSTALL.log" & vbCrLf
                bError = False
            End If
        End If
        ' **********************************************************************
        '   Error700: QFE
        '
        If bSkip = False Then
            Dim bQFE As Boolean = clsCErr.CheckQFEOffline(g_bFBI)
            txtBox.Text &= clsCErr.GetErrStr
            txtBox.Text &= "--------------------------------------------------" & vbCrLf
            '
            If bQFE = False Then
                g_strSummary &= "FAILED : OFFLINE QFE INSTALLATION" & vbCrLf
                bError = False
            End If
        End If
        ' **********************************************************************
        '   Error 800: disk freespace at Unbundle ????
        '  
        '      -- only for upgrade image
        '
        If g_bFBI = False And bSkip = False Then
            ' The return value is not used, so this check adds report text but never a summary
            ' line or a failure.
            clsCErr.CheckHDDFreeSpaceAtUnbundle()
            txtBox.Text &= clsCErr.GetErrStr
            txtBox.Text &= "--------------------------------------------------" & vbCrLf
            '
        End If
        ' **********************************************************************
        '   Error 900: checking .sys file in hibernation
        '
        '       This check is performed only when there is no /fbi option....
        '
        If g_bFBI = False Then
            Dim bHiber As Boolean = clsCErr.CheckHibernation()
            txtBox.Text &= clsCErr.GetErrStr
            txtBox.Text &= "--------------------------------------------------" & vbCrLf
            '
            If bHiber = False Then
                g_strSummary &= "FAILED : HIBERNATION File" & vbCrLf
                bError = False
            End If
        End If
        ' **********************************************************************
        '   Error 1000: checking WARNING.log
        '
        '
        If g_bFBI = False Then
            Dim bWarn As Boolean = clsCErr.IsThereWarningLog()
            txtBox.Text &= clsCErr.GetErrStr
            txtBox.Text &= "--------------------------------------------------" & vbCrLf
            ' True here means a WARNING.log exists. It adds a lowercase warning to the summary and
            ' leaves bError unchanged.
            If bWarn = True Then
                g_strSummary &= "warning : WARNING.LOG file exists" & vbCrLf
            End If
        End If
        '
        '
        txtBox.Text &= "==================================================" & vbCrLf
        txtBox.Text &= vbCrLf & vbCrLf
        '
        '
        '  ********************
        '   Result
        '
        If bError = True Then
            ' bError alone decides this section, so a run with only the WARNING.log line still
            ' reports PASSED.
            txtBox.Text &= "[PINChkT]" & vbCrLf & "RESULT=PASSED"

        Else
            txtBox.Text &= "[PINChkT]" & vbCrLf & "RESULT=FAILED"
        End If
        '
        '   show summary
        If g_strSummary <> "" Then
            ' The label turns red for any summary text, including a warning-only summary.
            ' CheckEachError then returns 0 whatever the result, so the verdict exists only in the
            ' report and the label.
            lblsummary.ForeColor = Color.Red
            lblsummary.Text = g_strSummary
        End If
        '
        '
        Return 0
    End Function

    Private Sub mainForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim ci As CultureInfo = New CultureInfo("en-US")
        Dim strArg As String = Command().ToLower(ci)
        '
        Dim strINIPath As String = g_strINIFile
        If System.IO.File.Exists(strINIPath) = False Then
            strINIPath = PATH_APP_INI
        End If
        '
        Dim sb As New System.Text.StringBuilder(512)
        GetLogFilename()
        ' Replaces the g_strLogFile value that GetLogFilename set with the LOGFILE value read from
        ' strINIPath, without turning NO_LOG into the default path.
        GetPrivateProfileString("PreinChk", "LOGFILE", "NO_LOG", sb, sb.Capacity, strINIPath)
        g_strLogFile = sb.ToString
        ' /dev registers devices from the chosen INI and closes the form before any check runs.
        If InStr(strArg, "/dev") > 0 Then
            Dim clsRegDevT3 As New RegDevT3
            Call clsRegDevT3.RegDevice(strINIPath)
            Me.Close()
            Return
        End If

        '
        '   Check if /fbi is in command line
        '
        If InStr(strArg, "/fbi") > 0 Then
            g_bFBI = True
        End If
        '
        If System.IO.File.Exists(FILE_WIN7_FLAG) Then
            g_bWin7 = True
        End If
        '
        '   Check if the required file and folders are exists
        '
        If clsCErr.CheckCommonFiles() = True Then
            ' When the required files are missing, no check runs and PINChkT.txt is not written.
            Call CheckEachError()
            ' Overwrites PINChkT.txt with the whole text box, including the [PINChkT] RESULT
            ' section.
            My.Computer.FileSystem.WriteAllText("C:\System.sav\Logs\PINChkT.txt", txtBox.Text, False)
        Else
            txtBox.Text &= "required folder(s)/file(s) are not in system..." & vbCrLf
            txtBox.Text &= "couldn't check the ..." & vbCrLf
        End If
        '
        If InStr(strArg, "/s") > 0 Then
            ' With /s the form closes itself once the checks finish, and without it the report
            ' stays open for the user.
            Me.Close()
        End If
    End Sub
End Class
