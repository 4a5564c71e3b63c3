' Runs post-install health checks on a Windows machine by inspecting fixed files, log contents and
' registry values, and turns each finding into a short text report. Each public check follows the
' same pattern: call InitVal to reset the shared result fields, examine files or log lines, build
' a "passed", "FAILED" or "warning" text, store it in g_strString and return a Boolean. The fields
' hold only the latest check, so a caller must read GetErrStr after each check and before the next
' one overwrites it. INI values come through GetPrivateINIString, which wraps the Kernel32 profile
' API, and registry values come through cRegRead.
Imports System.Text
Imports System.Runtime.InteropServices

Public Class ClassCheckError
    ''' <summary>
    ''' These three fields hold the outcome of the most recent check. InitVal sets them to False, -1
    ''' and an empty string, and each check then fills in its own values.
    ''' </summary>
    Private g_bResult As Boolean
    Private g_nReturn As Integer
    Private g_strString As String
    ''' <summary>
    ''' Path of the INI file next to the executable, used for the SKU_OPTION lookup and handed to
    ''' RegDevT3.RegDevice.
    ''' </summary>
    Private g_strAppIni As String

    ''' <summary>
    ''' Fixed locations of the logs and reference files that the checks read. RStonePost.ini is
    ''' preferred over RStone.ini wherever both could be used.
    ''' </summary>
    Const FILE_PATH_INSTALL_LOG As String = "C:\System.sav\Util\Install.log"
    Const FILE_PATH_USER_RSTONE As String = "C:\IXVEVO\BIN\RStonePost.ini"
    Const FILE_PATH_RSTONE_INI As String = "C:\IXVEVO\BIN\RStone.ini"
    Const FILE_PATH_INFO_BOM As String = "C:\System.sav\Info.bom"
    Const FILE_PATH_QFE_OFFLINE As String = "C:\System.sav\Logs\Find4QFE.log"
    Const FILE_PATH_QFE_BB_OFFLINE As String = "C:\System.sav\Logs\BBFind4QFE.log"
    Const FILE_PATH_CIA_INI As String = "C:\system.sav\util\cia.ini"
    Const FILE_PATH_WARNING_LOG As String = "C:\system.sav\logs\Warning.log"

    ''' <summary>
    ''' Hive selectors for cRegRead. Any other value makes it return an empty string.
    ''' </summary>
    Const REG_HKLM_ID As Integer = 1
    Const REG_HKU_ID As Integer = 2
    Const REG_HKCU_ID As Integer = 3
    Const REG_HKCR_ID As Integer = 4

    ''' <summary>
    ''' An en-US culture is used for lowercasing, so case-insensitive matches such as "timeout with"
    ''' behave the same on any machine's regional settings.
    ''' </summary>
    Private mCi As Globalization.CultureInfo

    ''' <summary>
    ''' P/Invoke declarations for the Win32 INI profile functions. CharSet.Auto marshals the strings
    ''' as Unicode on current Windows.
    ''' </summary>
    <DllImport("Kernel32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function WritePrivateProfileString(lpAppName As String, lpKeyName As String, lpString As String, lpFileName As String) As Integer
    End Function
    <DllImport("Kernel32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function GetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, lpReturnedString As System.Text.StringBuilder, nSize As Integer, lpFileName As String) As Integer
    End Function

    Public Sub New()
        ' For example, an assembly named Checker started from C:\Tools reads and writes
        ' C:\Tools\Checker.ini.
        g_strAppIni = Application.StartupPath & "\" & My.Application.Info.AssemblyName & ".ini"
        mCi = New Globalization.CultureInfo("en-US")
    End Sub
    ''' <summary>
    ''' Returns the report text of the last check. It has no declared return type, so it returns
    ''' Object holding a String.
    ''' </summary>
    Public Function GetErrStr()
        Return g_strString
    End Function
    Public Function CheckBSOD() As Boolean

        CheckBSOD = False 'Default
        Dim strSysRoot As String = Environment.GetEnvironmentVariable("SystemRoot").ToString
        Dim bResult As Boolean = True
        Dim strFirstPart As String = ""
        Dim strResult As String = ""
        Dim strCheckPoint As String = "checked for EXISTENCE OF *.DMP FILES"

        InitVal()

        ' A full kernel dump in the Windows directory counts as evidence of a crash.
        If IO.File.Exists(strSysRoot & "\MEMORY.DMP") Then
            strFirstPart &= vbTab & "There is Memory.dmp" & vbCrLf
            bResult = False
        End If
        If IO.Directory.Exists(strSysRoot & "\Minidump") Then
            ' Only the presence of a .dmp file matters. Exit For after the first match adds the
            ' message once, however many minidumps exist.
            For Each FileString As String In IO.Directory.EnumerateFiles(strSysRoot & "\Minidump", "*.dmp")
                strFirstPart &= vbTab & "There is Minidump file..." & vbCrLf
                bResult = False
                Exit For
            Next
        End If

        If bResult Then
            strResult &= "passed : " & strCheckPoint & vbCrLf
        Else
            strResult &= "FAILED : " & strCheckPoint & vbCrLf
        End If
        ' g_bResult is set True here whatever the outcome, so the pass or fail result is carried
        ' only by the return value.
        g_bResult = True
        g_nReturn = 0
        ' The status line comes first and any details follow, e.g. "FAILED : checked ..." then a
        ' tab-indented "There is Memory.dmp".
        g_strString = strResult & strFirstPart
        Return bResult
    End Function
    Public Function CheckInstallLog() As Boolean
        CheckInstallLog = False
        Dim strCheckPoint As String = "checked TIMEOUT in INSTALL.LOG"

        If Not IO.File.Exists(FILE_PATH_INSTALL_LOG) Then
            g_strString = "WARNING:" & strCheckPoint & vbCrLf & vbTab & "Couldn't find the INSTALL.log file..." & vbCrLf
            Exit Function
        End If
        Dim aryLogLine() As String = IO.File.ReadAllLines(FILE_PATH_INSTALL_LOG)
        Dim strLine As String
        Dim bResult As Boolean = True
        Dim strBTO As String
        Dim strResult As String

        InitVal()
        strResult = ""
        strBTO = ""

        ' This works as a small state machine: the last line ending in ".bto" is remembered as the
        ' current package label. Each timeout line is reported under that label, and the label is
        ' then cleared, so a second timeout under the same package prints "[]".
        For Each strLine In aryLogLine
            If strLine.ToLower(mCi).EndsWith(".bto") Then
                strBTO = strLine
                Continue For
            End If

            ' Both timeout phrasings produce the same three-line block and are matched
            ' case-insensitively.
            If strLine.ToLower(mCi).Contains("timeout with") Then
                strResult &= "  [" & strBTO & "]" & vbCrLf
                strResult &= "  " & strLine & vbCrLf
                strResult &= "  ----------------------------------------" & vbCrLf
                strBTO = ""
                bResult = False
            ElseIf strLine.ToLower(mCi).Contains("timeout wait") Then
                strResult &= "  [" & strBTO & "]" & vbCrLf
                strResult &= "  " & strLine & vbCrLf
                strResult &= "  ----------------------------------------" & vbCrLf
                strBTO = ""
                bResult = False
            End If
        Next
        If bResult Then
            strResult = "passed : " & strCheckPoint & vbCrLf
            CheckInstallLog = True
        Else
            ' On failure the header is placed in front of the collected blocks, so the report
            ' reads status first and details after.
            strResult = "FAILED : " & strCheckPoint & vbCrLf & strResult & vbCrLf
            CheckInstallLog = False
        End If
        g_bResult = bResult
        g_nReturn = 0
        g_strString = strResult
    End Function
    Public Function CheckCommonInfo(Optional ByVal bFBI As Boolean = False) As Boolean

        CheckCommonInfo = False 'Default
        Dim strAllInfo As String = ""
        Dim sb As New System.Text.StringBuilder(512)
        Dim strBuildID As String
        Dim Revision As String
        Dim strModel As String
        Dim strProdNum As String
        Dim strTargetFile As String = ""
        Dim strBomFile As String = ""
        Dim strFb As String
        Dim strSKU_Config As String

        ' RStonePost.ini is used when present; otherwise RStone.ini is the source of the BIOS
        ' strings.
        If System.IO.File.Exists(FILE_PATH_USER_RSTONE) Then
            strTargetFile = FILE_PATH_USER_RSTONE
        Else
            strTargetFile = FILE_PATH_RSTONE_INI
        End If
        strBomFile = FILE_PATH_INFO_BOM

        InitVal()
        strFb = ""

        ' Both the BIOS-strings file and Info.bom must exist. If either is missing, the method
        ' leaves a warning text and returns False.
        If System.IO.File.Exists(strTargetFile) And System.IO.File.Exists(strBomFile) Then
            strBuildID = GetPrivateINIString("HEADER", "BuildID", "INVALID_BuildID", strBomFile)
            If strBuildID = "INVALID_BuildID" Then
                Revision = "??"
            Else
                ' The revision is the two characters at 1-based positions 10 and 11 of the build
                ' ID, e.g. "ABCDEFGHIJKLM" gives "JK". If the ID is shorter than 10 characters,
                ' Mid returns an empty string.
                Revision = Mid(strBuildID, 10, 2)
            End If
            ' Each read passes a distinctive default, so a missing key shows up in the report as
            ' text such as INVALID_FB.
            strFb = GetPrivateINIString("BIOS Strings", "FeatureByte", "INVALID_FB", strTargetFile)
            strModel = GetPrivateINIString("BIOS Strings", "FullProductName", "INVALID_MODEL_NAME", strTargetFile)
            GetPrivateINIString("BIOS Strings", "BrandName", "INVALID_BRAND_NAME", strTargetFile)
            strProdNum = GetPrivateINIString("BIOS Strings", "ProdNum", "INVALID_HW_SKU", strTargetFile)
            strSKU_Config = GetPrivateINIString("BIOS Strings", "SKUOptionConfig", "INVALID_OPTION_CODE", strTargetFile)
            GetPrivateINIString("SKU_OPTION", strSKU_Config, "INVALID_OPTION_CODE", g_strAppIni)

            strAllInfo = " Model          : " & strModel & vbCrLf & _
                         " Product Number : " & strProdNum & vbCrLf & _
                         " FeatureByte    : " & strFb & vbCrLf & _
                         " Build ID       : " & strBuildID & vbCrLf & _
                         " Revison        : " & Revision & vbCrLf
        Else
            g_strString = "WARNING : Couldn't find the reference files..." & vbCrLf
            Exit Function
        End If
        ' The OS name is appended after two blank lines, below the hardware block.
        strAllInfo &= vbCrLf & vbCrLf & " OS Info  : " & My.Computer.Info.OSFullName & vbCrLf

        g_bResult = True
        g_nReturn = 0
        g_strString = strAllInfo
        CheckCommonInfo = True
    End Function
    ''' <summary>
    ''' The FFS flag file takes precedence over Hiberfil.sys, and either one passes. g_bResult is
    ''' left False as set by InitVal.
    ''' </summary>
    Public Function CheckHibernation() As Boolean
        Dim strTemp As String = ""
        Dim strCheckPoint As String = "checked HIBERNATION File"

        InitVal()

        If IO.File.Exists("C:\system.sav\Flags\FFS.flg") Then
            strTemp = "passed : " & strCheckPoint & vbCrLf _
                & "  This system supports FFS." & vbCrLf
            CheckHibernation = True
        ElseIf IO.File.Exists("C:\Hiberfil.sys") Then
            strTemp = "passed : " & strCheckPoint & vbCrLf
            CheckHibernation = True
        Else
            strTemp = "FAILED : " & strCheckPoint & vbCrLf
            CheckHibernation = False
        End If
        g_nReturn = 0
        g_strString = strTemp

    End Function
    ''' <summary>
    ''' Scans Install.log for unexpected restarts. When a line is indented with a space and does not
    ''' start with " **", the line just before it is treated as the point where the run stopped.
    ''' </summary>
    Public Function CheckBadLine() As Boolean
        CheckBadLine = False

        Dim strLineData As String = ""
        Dim strCheckPoint As String = "checked DATA CORRPUTIONS in INSTALL.log"
        InitVal()

        If Not IO.File.Exists(FILE_PATH_INSTALL_LOG) Then
            ' The log is read only after this existence test, so ReadAllLines is never called on a
            ' missing file here.
            g_strString = strCheckPoint & "WARNING(Couldn't find .log file...)" & vbCrLf
            Exit Function
        End If
        Dim aryLogLine() As String = IO.File.ReadAllLines(FILE_PATH_INSTALL_LOG)
        Dim strLine As String
        Dim bResult As Boolean = True
        Dim bFirstLine As Boolean = True
        Dim strOneLineBefore As String

        strOneLineBefore = ""
        For Each strLine In aryLogLine
            ' The first indented line in the log is always accepted. A later one is accepted only
            ' if the preceding line is one of the two normal-stop markers; otherwise the text of
            ' that preceding line is recorded. For example, "Installing X" followed by " Restart"
            ' records "Installing X".
            If strLine.StartsWith(" ") = True And strLine.StartsWith(" **") = False Then
                If bFirstLine Then
                    bFirstLine = False
                ElseIf strOneLineBefore.ToLower(mCi).StartsWith("using cpq_pe_restart from") OrElse _
                       strOneLineBefore.ToLower(mCi).StartsWith("total time since first start") Then
                    'The installation process was stopped normally. So, don't stop here.
                Else
                    strLineData = strLineData & "   => " & strOneLineBefore & vbCrLf
                    bResult = False
                End If
            End If
            ' The previous line is updated for every line, indented or not, so the comparison
            ' always uses the line immediately above.
            strOneLineBefore = strLine
        Next
        If bResult = True Then
            'Passed
            strLineData = "passed : " & strCheckPoint & vbCrLf
            CheckBadLine = True
        Else
            'Failed
            strLineData = "FAILED : " & strCheckPoint & vbCrLf & _
                          " FBI was terminated in INSTALL.LOG at line(s):" & vbCrLf & _
                          strLineData & vbCrLf
            CheckBadLine = False
        End If
        g_bResult = bResult
        g_nReturn = 0
        g_strString = strLineData
    End Function
    ''' <summary>
    ''' The factory and BurnBoot QFE logs are judged independently, and a missing log counts as a
    ''' pass. The method returns False if any present log contains "=failed". Because the second
    ''' block overwrites g_bResult, that field ends up reflecting only the BurnBoot log.
    ''' </summary>
    Public Function CheckQFEOffline(Optional ByVal bFBI As Boolean = False) As Boolean
        CheckQFEOffline = True      'Default

        Dim strResult As String = ""
        Dim strCheckPoint As String = "checked OFFLINE QFE INSTALLATION"
        Dim strCheckPointBB As String = "checked OFFLINE QFE INSTALLATION at BB"

        InitVal()

        If System.IO.File.Exists(FILE_PATH_QFE_OFFLINE) Then
            g_bResult = (Not IsFailed(FILE_PATH_QFE_OFFLINE))
            If (g_bResult = True) Then
                strResult = "passed : " & strCheckPoint & vbCrLf
            Else
                strResult = "FAILED : " & strCheckPoint & vbCrLf
                'Add Result Flag
                CheckQFEOffline = False
            End If
        Else
            strResult = "passed : " & strCheckPoint & vbCrLf & vbTab & "There was no QFE at FBI" & vbCrLf
            g_bResult = True
        End If
        If System.IO.File.Exists(FILE_PATH_QFE_BB_OFFLINE) Then
            g_bResult = (Not IsFailed(FILE_PATH_QFE_BB_OFFLINE))
            If (g_bResult = True) Then
                strResult = strResult & "passed : " & strCheckPointBB & vbCrLf
            Else
                strResult = strResult & "FAILED : " & strCheckPointBB & vbCrLf
                'Add Result Flag
                CheckQFEOffline = False
            End If
        Else
            strResult = strResult & "passed : " & strCheckPointBB & vbCrLf & vbTab & "There was no QFE at BurnBoot." & vbCrLf
            g_bResult = True
        End If
        g_nReturn = 0
        g_strString = strResult

    End Function
    ''' <summary>
    ''' Low disk space is reported only as a warning in the text. The method returns True whether or
    ''' not the log exists or contains "=warning".
    ''' </summary>
    Public Function CheckHDDFreeSpaceAtUnbundle() As Boolean
        Dim strResult As String = ""
        Dim strCheckPoint As String = "checked HDD FREE SPACE during UNBUNDLE"
        InitVal()

        If IO.File.Exists("c:\system.sav\Logs\ChkFreeSpace.log") Then
            If IsWarning("c:\system.sav\Logs\ChkFreeSpace.log") Then
                strResult = "warning: " & strCheckPoint & vbCrLf
            Else
                strResult = "passed : " & strCheckPoint & vbCrLf
            End If
        Else
            strResult = "warning:" & strCheckPoint & vbCrLf & vbTab & "Couldn't find [c:\system.sav\Logs\ChkFreeSpace.log]" & vbCrLf
        End If
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult
        CheckHDDFreeSpaceAtUnbundle = True
    End Function
    ''' <summary>
    ''' The buffer holds 512 characters, so longer values come back cut short by the API. Because
    ''' the API copies strDefault when the section or key is missing, callers can test for their
    ''' sentinel defaults. The result is trimmed of surrounding spaces.
    ''' </summary>
    Public Function GetPrivateINIString(ByVal strAppName As String, ByVal strKeyName As String,
                                    ByVal strDefault As String, ByVal strFileName As String) As String
        '//Purpose: It is just an wrapper for unmanaged function 'GetPrivateProfileString'.
        GetPrivateINIString = strDefault  'Default Return value
        Dim sb As New System.Text.StringBuilder(512)

        GetPrivateProfileString(strAppName, strKeyName, strDefault, sb, sb.Capacity, strFileName)
        GetPrivateINIString = sb.ToString.Trim

    End Function
    ''' <summary>
    ''' The pass or fail result depends entirely on RegDevT3.RegDevice called with the application
    ''' INI path. On failure, the report points to RegDevT.log.
    ''' </summary>
    Public Function CheckRegDevT() As Boolean
        CheckRegDevT = False
        Dim regdev As New RegDevT3
        Dim strResult As String
        Dim strCheckPoint As String = "checked DEVICE MANAGER for BANGED-OUT DEVICES"

        InitVal()
        If (regdev.RegDevice(g_strAppIni) = True) Then
            strResult = "passed : " & strCheckPoint & vbCrLf
            CheckRegDevT = True
        Else
            strResult = "FAILED : " & strCheckPoint & vbCrLf & vbTab & vbTab & "Check C:\system.sav\Logs\RegDevT.log" & vbCrLf
            CheckRegDevT = False
        End If
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult

    End Function
    ''' <summary>
    ''' Builds two report lines from the BIOS registry key. A missing value appears as an empty
    ''' field, because cRegRead returns "" on any error.
    ''' </summary>
    Public Function GetBIOSInfo() As String
        GetBIOSInfo = " BIOS Version   : " & cRegRead(REG_HKLM_ID, "HARDWARE\DESCRIPTION\System\BIOS", "BIOSVersion") & vbCrLf & _
                      " BIOS Date      : " & cRegRead(REG_HKLM_ID, "HARDWARE\DESCRIPTION\System\BIOS", "BIOSReleaseDate") & vbCrLf

    End Function
    ''' <summary>
    ''' The meaning of the return value is inverted compared with the other checks: True means
    ''' Warning.log exists, which is the case that needs attention.
    ''' </summary>
    Public Function IsThereWarningLog() As Boolean
        Dim strCheckPoint As String = "checked WARNING.LOG"
        Dim strResult As String = ""

        InitVal()

        If IO.File.Exists(FILE_PATH_WARNING_LOG) Then
            strResult = "WARN!! : " & strCheckPoint & vbCrLf & vbTab & vbTab & "Check C:\system.sav\logs\Warning.log" & vbCrLf
            IsThereWarningLog = True        'Exist
        Else
            strResult = "passed : " & strCheckPoint & vbCrLf
            IsThereWarningLog = False        'Not Exist
        End If
        g_bResult = True
        g_nReturn = 0
        g_strString = strResult

    End Function
    ''' <summary>
    ''' All three reference files must be present. The RStone test passes if either INI exists, and
    ''' the missing message names RStonePost.ini in either case.
    ''' </summary>
    Public Function CheckCommonFiles() As Boolean
        CheckCommonFiles = False 'Default
        Dim Found As Boolean = True
        Dim strFirst As String = ""
        Dim strResult As String = ""
        Dim strCheckPoint As String = "checked for EXISTENCE of MAJOR LOG FILES :"

        InitVal()

        If Not System.IO.File.Exists(FILE_PATH_INSTALL_LOG) Then
            strFirst = strFirst & vbTab & " missing : C:\System.sav\Util\Install.log" & vbCrLf
            Found = False
        End If
        If Not System.IO.File.Exists(FILE_PATH_INFO_BOM) Then
            strFirst = strFirst & vbTab & " missing : C:\System.sav\Info.bom" & vbCrLf
            Found = False
        End If
        If Not (System.IO.File.Exists(FILE_PATH_USER_RSTONE) Or System.IO.File.Exists(FILE_PATH_RSTONE_INI)) Then
            strFirst = strFirst & vbTab & " missing : C:\IXVEVO\BIN\RStonePost.ini" & vbCrLf
            Found = False
        End If
        If Found = True Then
            strResult = strResult & "passed " & strCheckPoint & vbCrLf
        Else
            strResult = strResult & "FAILED " & strCheckPoint & vbCrLf
        End If
        g_bResult = Found
        g_nReturn = 0
        g_strString = strResult & strFirst
        CheckCommonFiles = Found
    End Function
    ''' <summary>
    ''' A missing key makes OpenSubKey return Nothing, and a missing value makes GetValue return
    ''' Nothing. Either case throws inside the Try and leaves the result as "". An unknown hive id
    ''' exits early with "".
    ''' </summary>
    Private Function cRegRead(ByVal nBase As Integer,
                             ByVal strPath As String,
                             ByVal strKey As String) As String
        cRegRead = ""    'Default Return Value

        Dim RegHandle As Microsoft.Win32.RegistryKey
        Dim strRead As String = ""
        Try
            ' Check Registry
            Select Case nBase
                Case REG_HKLM_ID
                    RegHandle = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strPath)
                Case REG_HKCR_ID
                    RegHandle = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(strPath)
                Case REG_HKCU_ID
                    RegHandle = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strPath)
                Case REG_HKU_ID
                    RegHandle = Microsoft.Win32.Registry.Users.OpenSubKey(strPath)
                Case Else
                    Exit Function
            End Select
            strRead = RegHandle.GetValue(strKey).ToString
        Catch ex As Exception
            ' Entry didn't exist
        End Try
        cRegRead = strRead
    End Function
    ''' <summary>
    ''' Returns True as soon as any line contains "=failed" in any letter case, e.g. "KB123=FAILED".
    ''' Read errors are not caught, so callers test File.Exists first.
    ''' </summary>
    Private Function IsFailed(strFilePath As String) As Boolean
        IsFailed = False

        Dim source() As String = System.IO.File.ReadAllLines(strFilePath)
        Dim i As Integer

        For i = 0 To source.Length - 1
            If source(i).ToLower(mCi).Contains("=failed") Then
                IsFailed = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Uses the same line scan as IsFailed, but looks for "=passed".
    ''' </summary>
    Private Function IsPassed(strFilePath As String) As Boolean
        IsPassed = False
        Dim source() As String = IO.File.ReadAllLines(strFilePath)
        Dim i As Integer
        For i = 0 To source.Length - 1
            If source(i).ToLower(mCi).Contains("=passed") Then
                IsPassed = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Uses the same line scan as IsFailed, but looks for "=warning". CheckHDDFreeSpaceAtUnbundle
    ''' uses it only after confirming the log exists.
    ''' </summary>
    Private Function IsWarning(ByVal strFilePath As String) As Boolean

        IsWarning = False
        Dim source() As String = System.IO.File.ReadAllLines(strFilePath)
        Dim i As Integer
        For i = 0 To source.Length - 1
            If source(i).ToLower(mCi).Contains("=warning") Then
                IsWarning = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Every check calls this before building its report, so text from an earlier check never leaks
    ''' into the next one.
    ''' </summary>
    Public Sub InitVal()
        g_bResult = False
        g_nReturn = -1
        g_strString = ""
    End Sub
    ''' <summary>
    ''' Either FAILURE.flg or AllFailure.log on its own fails the check, and the report lists each
    ''' file that was found. g_bResult stays False as set by InitVal.
    ''' </summary>
    Public Function CheckFAILURE_FLAG() As Boolean
        Dim strResult As String = ""
        Dim strCheckPoint As String = "checked FAILURE.flg File..."
        Dim bAllFailureLog As Boolean = False
        Dim bFailureFlag As Boolean = False

        InitVal()
        CheckFAILURE_FLAG = False

        If System.IO.File.Exists("C:\system.sav\FAILURE.flg") Then
            bFailureFlag = True
        End If
        If System.IO.File.Exists("C:\system.sav\Logs\AllFailure.log") Then
            bAllFailureLog = True
        End If
        If bFailureFlag Or bAllFailureLog Then
            strResult = "FAILED : " & strCheckPoint & vbCrLf
            If bFailureFlag Then
                strResult &= vbCrLf & vbTab & "Check C:\system.sav\FAILURE.flg..."
            End If
            If bAllFailureLog Then
                strResult &= vbCrLf & vbTab & "Check C:\system.sav\Logs\AllFailure.log..."
            End If
            strResult = strResult & vbCrLf

        Else
            ' The pass text ends with two line breaks, unlike the other checks, which leaves a
            ' blank line after this entry.
            strResult = "passed : " & strCheckPoint & vbCrLf & vbCrLf
            CheckFAILURE_FLAG = True
        End If

        g_nReturn = 0
        g_strString = strResult

    End Function

End Class
