''' <summary>
''' Checks every Plug and Play device reported by WMI's Win32_PnPEntity class and fails the run when
''' any device has a ConfigManagerErrorCode other than 0 or 45, unless its PNPDeviceID contains an
''' entry from the ignore list. Main and RegDevice run the same sequence: read the DEBUG flag, load
''' the ignore list from the [IgnoredDevices] section of the INI file, write CHECKING, scan the
''' devices, then overwrite the result with PASSED or FAILED. The ignore list must be loaded before
''' scanning, because IsIgnore reads the shared array and count that GetIgnoreList fills. The result
''' key and the failure details both go to the same log file.
''' </summary>
Public Class RegDevT3
    Public Declare Auto Function WritePrivateProfileString Lib "Kernel32.dll" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, ByVal lpString As String, _
    ByVal lpFileName As String) As Integer

    Public Declare Auto Function GetPrivateProfileString Lib "Kernel32.dll" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, ByVal lpDefault As String, _
    ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Reads through a 512-character buffer, so the API cuts longer values short, and the result is
    ''' trimmed of surrounding whitespace.
    ''' </summary>
    Public Function GetPrivateINIString(ByVal strAppName As String, _
        ByVal strKeyName As String, _
        ByVal strDefault As String, _
        ByVal strFileName As String) As String
        Dim sBuilder As New System.Text.StringBuilder(512)
        GetPrivateProfileString(strAppName, strKeyName, strDefault, _
            sBuilder, sBuilder.Capacity, strFileName)
        GetPrivateINIString = sBuilder.ToString().Trim()
    End Function

    Private g_strLogFile As String = "c:\system.sav\Logs\RegDevT.log"
    Private g_strDBGLogFile As String = "c:\system.sav\Logs\RegDevTDebug.log"
    Private g_strINIFile As String = ".\RegDevT.ini"
    Private g_bDebug As Boolean = False
    ''' <summary>
    ''' Numbers the failure entries in the log from 0 and is never reset, so numbering continues
    ''' across repeated calls on one instance.
    ''' </summary>
    Private g_nFailNumber As Integer = 0
    Private g_nIgnoreList As Integer = 0
    ''' <summary>
    ''' Holds slots 0 to 101, with the list ended by an empty string that IsIgnore stops at.
    ''' </summary>
    Private g_arrStrIgnoreDev(101) As String

    Public Sub Main()
        g_arrStrIgnoreDev(0) = ""

        Dim sINIDebug As New System.Text.StringBuilder(512)
        ' Main takes the debug flag from PINChkT.ini, while RegDevice reads it from g_strINIFile.
        GetPrivateProfileString("PreinChk", "DEBUG", "0", sINIDebug, sINIDebug.Capacity, ".\PINChkT.ini")
        ' Val gives 0 for non-numeric text, so only a value that reads as 1 turns debugging on.
        If Val(sINIDebug.ToString()) = 1 Then
            g_bDebug = True
        End If

        ' GetIgnoreList returns False only when the ignore list goes past 100 entries, and Main
        ' then stops without writing any result.
        If GetIgnoreList() = False Then
            LogInfo("FAILED INITIALIZATION...")
            Return
        End If

        WritePrivateProfileString("RegistryDevicesCheck", "Result", "CHECKING", g_strLogFile)

        If SearchImagingDevice() = True Then
            WritePrivateProfileString("RegistryDevicesCheck", "Result", "PASSED", g_strLogFile)
        Else
            WritePrivateProfileString("RegistryDevicesCheck", "Result", "FAILED", g_strLogFile)
        End If
    End Sub
    Public Function RegDevice(Optional ByVal strFilepath As String = "") As Boolean
        Dim bReturn As Boolean = False

        g_arrStrIgnoreDev(0) = ""

        ' An empty or nonexistent path leaves the previous INI path in place.
        If strFilepath <> "" Then
            If IO.File.Exists(strFilepath) = True Then g_strINIFile = strFilepath
        End If

        Dim sINIDebug As New System.Text.StringBuilder(512)
        GetPrivateProfileString("PreinChk", "DEBUG", "0", sINIDebug, sINIDebug.Capacity, g_strINIFile)
        If Val(sINIDebug.ToString()) = 1 Then
            g_bDebug = True
        End If

        ' RegDevice starts each run with a fresh log, unlike Main, which appends.
        If IO.File.Exists(g_strLogFile) = True Then IO.File.Delete(g_strLogFile)

        ' The return value is dropped here, so an oversized ignore list still runs with the first
        ' 101 entries.
        GetIgnoreList()

        WritePrivateProfileString("RegistryDevicesCheck", "Result", "CHECKING", g_strLogFile)

        If SearchImagingDevice() = True Then
            WritePrivateProfileString("RegistryDevicesCheck", "Result", "PASSED", g_strLogFile)
            bReturn = True
        Else
            WritePrivateProfileString("RegistryDevicesCheck", "Result", "FAILED", g_strLogFile)
        End If

        Return bReturn
    End Function
    Private Function SearchImagingDevice() As Boolean
        Dim bReturn As Boolean = True
        Dim strInfoT As String = ""
        Dim oDeviceClass As System.Management.ManagementClass

        Try
            oDeviceClass = New System.Management.ManagementClass("Win32_PnPEntity")
        Catch ex As Exception
            strInfoT = "excption during ManagementClass(""Win32_PnPEntity"")" + vbCrLf
            strInfoT = strInfoT + "[" + ex.Message + "]" + vbCrLf
            LogInfo(strInfoT)
            ' The caller treats this as a failed check and writes FAILED.
            Return False
        End Try

        LogInfo("")
        For Each objDevice As System.Management.ManagementObject In oDeviceClass.GetInstances()
            ' Codes are compared as text. Code 45 marks a device that is not currently connected.
            ' The AndAlso means IsIgnore runs only for faulty devices, so a device with code 28
            ' and no matching ignore entry is logged as a failure.
            If (objDevice.Item("ConfigManagerErrorCode") <> "0") And (objDevice.Item("ConfigManagerErrorCode") <> "45") AndAlso (IsIgnore(objDevice.Item("PNPDeviceID").ToString()) = False) Then
                strInfoT = "FAILED DEVICE #" + g_nFailNumber.ToString + ":" + vbCrLf
                If (Not objDevice.Item("Description") = Nothing) Then
                    strInfoT = strInfoT + "Description  : " + objDevice.Item("Description").ToString() + vbCrLf
                Else
                    strInfoT = strInfoT + "Description  : Unknown Device" + vbCrLf
                End If
                strInfoT = strInfoT + "PNPDeviceID  : " + objDevice.Item("PNPDeviceID").ToString() + vbCrLf
                strInfoT = strInfoT + "Code         : [" + objDevice.Item("ConfigManagerErrorCode").ToString() + "]"
                LogInfo(strInfoT)
                LogInfo("")
                bReturn = False
                g_nFailNumber = g_nFailNumber + 1
            End If
        Next

        Return bReturn
    End Function
    Private Function IsIgnore(ByVal strPath As String) As Boolean
        Dim bReturn As Boolean = False

        If g_nIgnoreList <> 0 Then
            If g_bDebug = True Then LogDebugInfo("DEBUG : Checking if [" + strPath + "] is in Ignore List")
            Dim sCulture As New System.Globalization.CultureInfo("en-US")
            For Each strIgnore As String In g_arrStrIgnoreDev
                If strIgnore = "" Then Exit For
                ' Matches a substring without regard to case, so the entry "ACPI\ABC" matches the
                ' device ID "acpi\abc0001\0".
                If InStr(strPath.ToLower(sCulture), strIgnore.ToLower(sCulture)) > 0 Then
                    bReturn = True
                    Exit For
                End If
            Next
        End If

        Return bReturn
    End Function

    Private Function GetIgnoreList() As Boolean
        Dim bReturn As Boolean = False
        Dim sCulture As New System.Globalization.CultureInfo("en-US")

        ' A missing INI file counts as success with an empty ignore list.
        If IO.File.Exists(g_strINIFile) = False Then
            bReturn = True
        Else
            Dim bLoadData As Boolean = False
            Dim strReadin As String

            Dim strLines As String() = IO.File.ReadAllLines(g_strINIFile)
            For Each strLine As String In strLines
                If bLoadData = True Then
                    If strLine.StartsWith(";") = True Then Continue For
                    If strLine.StartsWith("[") = True Then Exit For
                    If strLine.Length = 0 Then Continue For
                    ' Lines are not trimmed, so any line of six characters or fewer is skipped,
                    ' spaces included; "PCI\X" is one example.
                    If strLine.Length <= 6 Then Continue For

                    g_arrStrIgnoreDev(g_nIgnoreList) = strLine
                    g_nIgnoreList = g_nIgnoreList + 1
                    ' Keeps the empty terminator after the last entry; at 101 entries it lands in
                    ' slot 101, the last slot.
                    g_arrStrIgnoreDev(g_nIgnoreList) = ""

                    If g_nIgnoreList > 100 Then
                        ' Returns False with 101 entries already loaded and skips the debug dump.
                        Return bReturn
                    End If
                ElseIf strLine.ToLower(sCulture) = "[ignoreddevices]" Then
                    bLoadData = True
                End If
            Next
            If g_bDebug = True Then
                LogDebugInfo("DEBUG")
                ' The loop runs to the count inclusive, so it also logs the trailing empty
                ' terminator.
                For nIndex As Integer = 0 To g_nIgnoreList
                    LogDebugInfo(g_arrStrIgnoreDev(nIndex))
                Next
            End If
            bReturn = True
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Appends to the log, and any write error is silently ignored.
    ''' </summary>
    Private Sub LogInfo(ByVal strMessage As String)
        Try
            My.Computer.FileSystem.WriteAllText(g_strLogFile, strMessage + vbCrLf, True)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub LogDebugInfo(ByVal strMessage As String)
        Try
            My.Computer.FileSystem.WriteAllText(g_strDBGLogFile, strMessage + vbCrLf, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
