' Finds InstallShield setups and records whether each finished with ResultCode 0 in a plain-text
' log at PATH_LOGFILE. SearchInstallSheildSetupFromReg deletes that log, uses IsOS64bit to pick
' the Uninstall branch, and passes each InstallShield entry's InstallSource folder to
' CheckLogFile. CheckInstallLog reads the setup.exe lines under [BTOSProcessed] in cia.ini and
' grades the setup.log in each folder. Both read ResultCode through GetPrivateINIString and write
' through LogInfo. Running the registry scan first matters, because it is the only call that
' deletes the old log.
Imports System.Text
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Globalization
Module IShield
    Private Const REGPATH_UNINSTALL32 As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"
    ''' <summary>
    ''' On a 64-bit OS, entries of 32-bit installers sit under Wow6432Node, and IsOS64bit chooses
    ''' between this path and the one above.
    ''' </summary>
    Private Const REGPATH_UNINSTALL64 As String = "Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\"
    ''' <summary>
    ''' SearchInstallSheildSetupFromReg deletes and restarts this file. CheckInstallLog appends
    ''' lines to it and also writes an [IsLogCheck] RESULT key into it through
    ''' WritePrivateProfileString.
    ''' </summary>
    Private Const PATH_LOGFILE As String = "c:\system.sav\Logs\ISLogChkT.log"
    '
    Private Const FILE_PATH_INSTALL_LOG As String = "C:\System.sav\util\install.log"
    ''' <summary>
    ''' Read as plain lines rather than through the profile API, so CheckInstallLog finds its
    ''' section by hand.
    ''' </summary>
    Private Const FILE_PATH_CIA_INI As String = "C:\System.sav\util\cia.ini"
    '
    '========================
    '   for GetPrivateProfileString

    Public Declare Auto Function GetPrivateProfileString Lib _
        "Kernel32.dll" _
        (ByVal lpAppName As String, _
          ByVal lpKeyName As String, _
          ByVal lpDefault As String, _
          ByVal lpReturnedString As System.Text.StringBuilder, _
          ByVal nSize As Integer, _
          ByVal lpFileName As String) _
      As Integer

    Public Declare Auto Function WritePrivateProfileString Lib _
        "Kernel32.dll" _
        (ByVal lpAppName As String, _
          ByVal lpKeyName As String, _
          ByVal lpString As String, _
          ByVal lpFileName As String) _
    As Integer
    '========================
    '
    '   ini file operation
    '
    Private mCi As New CultureInfo("en-US")

    Public Function GetPrivateINIString(ByVal strAppName As String, ByVal strKeyName As String, _
        ByVal strDefault As String, ByVal strFileName As String) As String
        ' The buffer holds 512 characters, so longer values come back cut off. The count the API
        ' returns is ignored, and a missing file, section or key yields strDefault, trimmed.
        Dim sb As New System.Text.StringBuilder(512)

        GetPrivateProfileString(strAppName, strKeyName, strDefault, sb, sb.Capacity, strFileName)
        Return sb.ToString.Trim
    End Function
    '
    '
    Public Function Init() As Boolean
        Return True
    End Function
    '
    '   show if OS is 32 or 64 bit OS...
    '
    Private Function IsOS64bit() As Boolean
        ' Stays False unless the value reads AMD64, so an unknown or failed lookup selects the
        ' 32-bit Uninstall path.
        Dim bRet As Boolean
        Dim strBit As String = ""
        '
        Try
            ' get from hidden value
            strBit = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Session Manager\Environment").GetValue("PROCESSOR_ARCHITECTURE")
        Catch ex As Exception
            ' Marks any exception in the lookup, such as a missing key, so the branch below prints
            ' UNKNOWN.
            strBit = "FAILED"
        End Try
        '
        If strBit = "FAILED" Then
            Console.WriteLine("OS BIT      : UNKNOWN")
        Else
            ' The en-US culture keeps the comparison independent of the machine's culture. Any
            ' value other than AMD64 counts as 32-bit.
            If strBit.ToUpper(mCi) = "AMD64" Then
                Console.WriteLine("OS BIT      : 64-bit")
                bRet = True
            Else
                Console.WriteLine("OS BIT      : 32-bit")
                bRet = False
            End If
        End If

        Return bRet
    End Function
    '
    '   Search subkey with "installshield_" from regkey
    '       LM/Software/.../Uninstall/
    '       check the version in the name...
    '
    Public Function SearchInstallSheildSetupFromReg() As Boolean
        Dim regTmp As RegistryKey
        Dim strInstallSourcePath As String
        Dim strRegUnintall As String = ""
        '
        '   Create log file
        '      this log file is used for developer's test...
        If IO.File.Exists(PATH_LOGFILE) Then
            ' Each scan starts a new log, because LogInfo only appends.
            IO.File.Delete(PATH_LOGFILE)
        End If

        LogInfo(" ================================================== ")
        LogInfo(" This log file is for testing. ")
        LogInfo(" DO NOT OPEN OBS.")
        LogInfo(" ================================================== ")
        LogInfo("")

        ' determine the regkey path...
        '
        If IsOS64bit() Then
            strRegUnintall = REGPATH_UNINSTALL64
        Else
            strRegUnintall = REGPATH_UNINSTALL32
        End If

        Try

            ' A failure to open the branch ends the scan, and this is the only path that returns
            ' False.
            regTmp = Registry.LocalMachine.OpenSubKey(strRegUnintall)

        Catch ex As Exception
            LogInfo(" WARNING : got exception... exit")
            Return False
        End Try
        '
        Dim strRegSubKeyList() As String = regTmp.GetSubKeyNames
        ' Only the names are needed here, because each matching subkey is reopened below by its
        ' full path.
        regTmp.Close()
        For Each strRegSubKey As String In strRegSubKeyList
            '
            If strRegSubKey.ToLower(mCi).StartsWith("installshield_{") = True Then
                ' Names such as InstallShield_{guid} match in any letter case, and other Uninstall
                ' entries are ignored.
                LogInfo(" strRegSubKey = " + strRegSubKey)
                Using regSetup As RegistryKey = Registry.LocalMachine.OpenSubKey(strRegUnintall & strRegSubKey)
                    ' A missing InstallSource gives an empty string, which CheckLogFile reports as
                    ' no setup.log found.
                    strInstallSourcePath = regSetup.GetValue("InstallSource", "").ToString
                End Using
                LogInfo(" InstallSource = " & strInstallSourcePath)
                Call CheckLogFile(strInstallSourcePath)


                LogInfo("")
            End If
        Next
        ' Returns True even when nothing matched or a setup failed, because results are only
        ' logged.
        Return True
    End Function

    '
    '   Check the log file in directory  ex. c:\system.changes\Applications\{guid}\setup.log
    '
    Private Function CheckLogFile(ByVal strPath As String) As Boolean
        Dim strResult As String = ""
        ' InstallSource must end in a backslash because setup.log is appended directly: C:\App\
        ' gives C:\App\setup.log. An entry without InstallSource has no setup.log to check.
        Dim strSLogFilePath As String = strPath & "setup.log"
        '
        If strPath = "" OrElse IO.File.Exists(strSLogFilePath) = False Then
            LogInfo(" Result = WARN [no setup.log found]")
            Return True
        End If
        '
        '   get the final result....
        strResult = GetPrivateINIString("ResponseResult", "ResultCode", "", strSLogFilePath)
        ' A setup.log without a ResultCode returns without writing any result line.
        If strResult = "" Then Return True
        '
        If strResult = "0" Then
            ' Only ResultCode 0 counts as passed, and any other code logs FAILED. The function
            ' returns True on every path.
            LogInfo(" Result = PASSED")
        Else
            LogInfo(" Result = FAILED")
        End If
        '
        Return True
    End Function
    '
    '   like AddInfo() of g_oLOg but this is for dev test... so no log file info required...
    '
    Private Sub LogInfo(ByVal strMessage As String)
        Try
            ' Appends the line with CRLF and creates the file if needed, but not its folder. Any
            ' write failure, such as a missing Logs folder, is caught and dropped.
            My.Computer.FileSystem.WriteAllText(PATH_LOGFILE, strMessage & vbCrLf, True)
        Catch ex As Exception
            '
        End Try
    End Sub
    '
    '
    'Return value: True = passed
    Public Function CheckInstallLog() As Boolean
        ' A missing cia.ini is the only case that returns False. Otherwise the function returns
        ' True whatever the logs say, and the verdict is kept only in the RESULT key.
        If IO.File.Exists(FILE_PATH_CIA_INI) = False Then
            LogInfo("Couldn't find C:\System.sav\util\cia.ini file...")
            Return False
        End If

        Dim aryLine As String() = IO.File.ReadAllLines(FILE_PATH_CIA_INI)
        Dim strLine As String
        Dim bIsIsObs As Boolean = False
        Dim intIsCounter As Integer = 0
        Dim strISPath As String
        Dim strISLogPath As String
        Dim bIsLogPassed As Boolean = True
        '
        '   Check if all IS setup.log are passed....
        '
        Call WritePrivateProfileString("IsLogCheck", "RESULT", "CHECKING", PATH_LOGFILE)
        ' RESULT was just set to CHECKING in the same file. It stays that way if the loop throws,
        ' because PASSED or FAILED is written only after the loop.
        LogInfo(vbCrLf & "[IsLogFilesChecked]")
        '
        '   Check if OBs are exist...
        '
        For Each strLine In aryLine
            ' bIsIsObs turns on at the [BTOSProcessed] header, matched in any case. Lines before
            ' it are ignored, and the scan stops at the next line that starts with [.
            If bIsIsObs = True Then
                If strLine.StartsWith("[") = True Then Exit For

                ' The trailing space means setup.exe must be followed by arguments, so a line
                ' ending in setup.exe is not picked up.
                If strLine.ToLower(mCi).Contains("\setup.exe ") = True Then
                    ' The folder runs from after '=' up to "\setup.exe ". In
                    ' "Item0001=C:\X\setup.exe /s", '=' is at 8 and "\setup.exe " at 13, so 13-8-1=4
                    ' characters give "C:\X".
                    strISPath = strLine.Substring(strLine.IndexOf("=") + 1, strLine.ToLower(mCi).IndexOf("\setup.exe ") - strLine.IndexOf("=") - 1)
                    ' In a line with no '=', IndexOf returns -1 and the folder becomes all the
                    ' text before \setup.exe. Folders without a setup.iss response file are
                    ' skipped and not counted.
                    If IO.Directory.Exists(strISPath) = False Then Continue For
                    If IO.File.Exists(strISPath & "\setup.iss") = False Then Continue For
                    '
                    '   Check if setup.log is availble...
                    '
                    strISLogPath = strISPath & "\setup.log"
                    ' Removes the doubled backslash when the folder already ends in one: C:\X\
                    ' gives C:\X\\setup.log, which becomes C:\X\setup.log.
                    strISLogPath = strISLogPath.Replace("\\", "\")
                    If IO.File.Exists(strISLogPath) = True Then
                        ' Numbers only the setup.log files that exist, so LogFile1, LogFile2 and
                        ' so on count found logs, not cia.ini lines.
                        intIsCounter += 1
                        ' The default -1 makes a setup.log without a ResultCode count as FAILED,
                        ' whereas CheckLogFile logs nothing for such a file.
                        If GetPrivateINIString("ResponseResult", "ResultCode", "-1", strISLogPath) = "0" Then
                            LogInfo("LogFile" & intIsCounter.ToString & ": " & strISLogPath & " => PASSED")
                        Else
                            LogInfo("LogFile" & intIsCounter.ToString & ": " & strISLogPath & " => FAILED")
                            bIsLogPassed = False
                        End If
                    End If

                End If
            Else
                If strLine.ToLower(mCi).StartsWith("[btosprocessed]") Then
                    bIsIsObs = True
                End If
            End If

        Next
        ' If no setup.log was found at all, bIsLogPassed stays True and PASSED is written.
        If bIsLogPassed = True Then
            Call WritePrivateProfileString("IsLogCheck", "RESULT", "PASSED", PATH_LOGFILE)
        Else
            Call WritePrivateProfileString("IsLogCheck", "RESULT", "FAILED", PATH_LOGFILE)
        End If
        '
        Return True
    End Function
End Module
