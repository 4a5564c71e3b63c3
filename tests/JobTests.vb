Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The program's jobs, run as a user runs them: PINChkT.exe in a working folder that stands for
''' drive C:.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' The report the exe writes on a /s run. Read and Exists resolve this name inside the working
    ''' folder.
    ''' </summary>
    Private Const REPORT As String = "C:\System.sav\Logs\PINChkT.txt"

    <Fact>
    Public Sub CheckRunSavesReportAndFailsOnTimeout()
        Using w As New WorkFolder
            ' app.bto is followed by a timeout line, which makes the run fail. The INI is written
            ' beside the exe, and Dispose deletes it after the test.
            w.WriteReferenceFiles(" start", "C:\BTO\app.bto", "Timeout with app")
            w.Write(WorkFolder.AppIni, "[PreinChk]", "DEBUG=1")
            ' The exit code is 0 even though the result is FAILED. Callers must read the RESULT
            ' line in the report, not rely on the exit code.
            Assert.Equal(0, w.Run("/s"))
            Dim strReport As String = w.Read(REPORT)
            Assert.Contains("LogFile: C:\System.sav\Logs\PINChkT.log", strReport)
            Assert.Contains(" Model          : Model One" & vbCrLf, strReport)
            ' The revision depends on BuildID, since without BuildID
            ' RevisionIsUnknownWithoutBuildId gets ?? instead of AB.
            Assert.Contains(" Build ID       : 123456789ABCD" & vbCrLf, strReport)
            Assert.Contains(" Revison        : AB" & vbCrLf, strReport)
            ' The report ends with the [PINChkT] section and its RESULT line, with no trailing
            ' line break.
            Assert.EndsWith("[PINChkT]" & vbCrLf & "RESULT=FAILED", strReport)
            Dim strSummary As String = Nothing
            ' The exe's report does not hold the summary, so a second run in this process reads
            ' the label. The summary line drops the word "checked" used in the report.
            WorkFolder.CheckRun(strSummary)
            Assert.Contains("FAILED : TIMEOUT in INSTALL.LOG" & vbCrLf, strSummary)
        End Using
    End Sub

    <Fact>
    Public Sub CheckRunPassesWithGoodImage()
        Using w As New WorkFolder
            w.WriteGoodImage()
            ' The blank line splits the text into two device instances, one with code 0 and one
            ' with code 45. The run still passes, so neither code counts as a device failure.
            w.Write("Win32_PnPEntity.txt", "ConfigManagerErrorCode=0", "PNPDeviceID=PCI\DISK", "", "ConfigManagerErrorCode=45", "PNPDeviceID=USB\GONE")
            w.Run("/s")
            Assert.EndsWith("RESULT=PASSED", w.Read(REPORT))
            Dim strSummary As String = Nothing
            WorkFolder.CheckRun(strSummary)
            ' A clean run leaves the summary label at its initial text.
            Assert.Equal("Summary", strSummary)
        End Using
    End Sub

    <Fact>
    Public Sub FbiSkipsChecks()
        Using w As New WorkFolder
            w.WriteReferenceFiles(" start", "Timeout with app")
            ' /fbi removes the listed checks from the report and does not write the InstallShield
            ' log. The FAILURE.flg and QFE checks still run. The timeout line in Install.log
            ' cannot fail the run because its check is skipped.
            w.Run("/s /fbi")
            Dim strReport As String = w.Read(REPORT)
            For Each strSkipped As String In {"DEVICE MANAGER", "TIMEOUT in INSTALL.LOG", "DATA CORRPUTIONS", "HDD FREE SPACE", "HIBERNATION", "WARNING.LOG"}
                Assert.DoesNotContain(strSkipped, strReport)
            Next
            Assert.Contains("passed : checked FAILURE.flg File...", strReport)
            Assert.Contains("passed : checked OFFLINE QFE INSTALLATION", strReport)
            Assert.EndsWith("RESULT=PASSED", strReport)
            Assert.False(w.Exists("c:\system.sav\Logs\ISLogChkT.log"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingReferenceFileStopsTheChecks()
        Using w As New WorkFolder
            w.WriteReferenceFiles(" start")
            ' Deleting Info.bom leaves one of the required reference files absent.
            File.Delete("C:\System.sav\Info.bom")
            Using form As New PINChkT.mainForm
                Dim box As System.Windows.Forms.Control = form.Controls("txtBox")
                ' Show raises the form's Load. The text box then names the missing files, never
                ' reaches a RESULT line, and no report file is written.
                form.Show()
                Assert.Contains("required folder(s)/file(s) are not in system..." & vbCrLf, box.Text)
                Assert.DoesNotContain("RESULT=", box.Text)
            End Using
            Assert.False(w.Exists(REPORT))
        End Using
    End Sub

    <Fact>
    Public Sub LogFileFolderIsMadeAndEarlierLogRenamed()
        Using w As New WorkFolder
            w.WriteGoodImage()
            ' LOGFILE points into a folder that does not exist yet, and a run.log from an earlier
            ' run already sits at that name.
            w.Write(WorkFolder.AppIni, "[PreinChk]", "LOGFILE=C:\Out\Logs\run.log")
            w.Write("C:\Out\Logs\run.log", "earlier")
            w.Run("/s")
            Assert.True(Directory.Exists("C:\Out\Logs"))
            Assert.False(w.Exists("C:\Out\Logs\run.log"))
            ' Each ? matches one character, so the renamed file carries six extra characters
            ' before .log. Its earlier content must survive unchanged.
            Dim renamed As String() = Directory.GetFiles(".", "C:\Out\Logs\run.log??????.log")
            Assert.Single(renamed)
            Assert.Equal("earlier" & vbCrLf, File.ReadAllText(renamed(0)))
        End Using
    End Sub

    <Fact>
    Public Sub DevWritesRegDevTLogAfresh()
        Using w As New WorkFolder
            ' Under [IgnoredDevices], acpi\ignored covers ACPI\IGNORED\1 regardless of letter case
            ' and the trailing instance part. The bare PCI entry, and pci\broken under [Other], do
            ' not cover PCI\BROKEN.
            w.Write(WorkFolder.AppIni, "[PreinChk]", "DEBUG=1", "[IgnoredDevices]", "acpi\ignored", "PCI", "[Other]", "pci\broken")
            ' A blank line only closes the current instance, so the leading and doubled blank
            ' lines create no empty devices. The empty Description becomes Unknown Device in the
            ' log.
            w.Write("Win32_PnPEntity.txt", "", "", "ConfigManagerErrorCode=28", "Description=", "PNPDeviceID=PCI\BROKEN", "", "",
                    "ConfigManagerErrorCode=22", "Description=Skipped", "PNPDeviceID=ACPI\IGNORED\1", "",
                    "ConfigManagerErrorCode=0", "Description=Good", "PNPDeviceID=USB\GOOD")
            ' The old log's PASSED result and device #7 are replaced, not appended to, and device
            ' numbering restarts at #0.
            w.Write("c:\system.sav\Logs\RegDevT.log", "[RegistryDevicesCheck]", "Result=PASSED", "FAILED DEVICE #7:")
            Assert.Equal(0, w.Run("/dev"))
            Assert.Equal("[RegistryDevicesCheck]" & vbCrLf & "Result=FAILED" & vbCrLf & vbCrLf &
                         "FAILED DEVICE #0:" & vbCrLf &
                         "Description  : Unknown Device" & vbCrLf &
                         "PNPDeviceID  : PCI\BROKEN" & vbCrLf &
                         "Code         : [28]" & vbCrLf & vbCrLf, w.Read("c:\system.sav\Logs\RegDevT.log"))
            Assert.True(w.Exists("c:\system.sav\Logs\RegDevTDebug.log"))
            ' /dev writes only the device logs and leaves the check report uncreated.
            Assert.False(w.Exists(REPORT))
        End Using
    End Sub

    <Fact>
    Public Sub RegDevT3MainReadsItsOwnIniFiles()
        Using w As New WorkFolder
            ' Main reads RegDevT.ini and PINChkT.ini from the working folder, not the INI beside
            ' the exe. PCI\BROKEN covers PCI\BROKEN\1, so the result passes, and DEBUG=1 fills the
            ' debug log.
            w.Write(".\RegDevT.ini", "[IgnoredDevices]", "PCI\BROKEN")
            w.Write(".\PINChkT.ini", "[PreinChk]", "DEBUG=1")
            w.Write("Win32_PnPEntity.txt", "ConfigManagerErrorCode=28", "PNPDeviceID=PCI\BROKEN\1")
            Call New PINChkT.RegDevT3().Main()
            Assert.Contains("Result=PASSED", w.Read("c:\system.sav\Logs\RegDevT.log"))
            Assert.Contains("DEBUG : Checking if [PCI\BROKEN\1] is in Ignore List", w.Read("c:\system.sav\Logs\RegDevTDebug.log"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportShowsBios()
        Using w As New WorkFolder
            w.WriteGoodImage()
            ' The static WorkFolder constructor sets MONO_REGISTRY_PATH, and the spawned process
            ' inherits it. The key written here is therefore the one the exe reads for its BIOS
            ' lines.
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("HARDWARE\DESCRIPTION\System\BIOS")
                key.SetValue("BIOSVersion", "Q70 Ver. 01.02")
                key.SetValue("BIOSReleaseDate", "03/04/2026")
            End Using
            w.Run("/s")
            Assert.Contains(" BIOS Version   : Q70 Ver. 01.02" & vbCrLf & " BIOS Date      : 03/04/2026" & vbCrLf, w.Read(REPORT))
        End Using
    End Sub

    <Fact>
    Public Sub CheckRunWritesInstallShieldLog()
        ' This entry has an InstallSource whose setup.log returns ResultCode=0, so it passes.
        Const ENTRY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\InstallShield_{0A1B}"
        ' This entry has no InstallSource, so its log shows an empty source and a warning that no
        ' setup.log was found.
        Const NO_SOURCE As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\InstallShield_{0C2D}"
        Using w As New WorkFolder
            w.WriteGoodImage()
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ENTRY)
                key.SetValue("InstallSource", "C:\App\")
            End Using
            Registry.LocalMachine.CreateSubKey(NO_SOURCE).Dispose()
            w.Write("C:\App\setup.log", "[ResponseResult]", "ResultCode=0")
            ' cia.ini lists one processed command. Its folder holds setup.iss and a setup.log with
            ' ResultCode=1, which the log reports as FAILED.
            w.Write("C:\System.sav\util\cia.ini", "[BTOSProcessed]", "Item0001=C:\X\setup.exe /s", "[Next]")
            Directory.CreateDirectory("C:\X")
            w.Write("C:\X\setup.iss")
            w.Write("C:\X\setup.log", "[ResponseResult]", "ResultCode=1")
            ' The registry folder is shared by every test in the process, so the Finally removes
            ' both keys even if the run throws.
            Try
                w.Run("/s")
            Finally
                Registry.LocalMachine.DeleteSubKeyTree(ENTRY)
                Registry.LocalMachine.DeleteSubKeyTree(NO_SOURCE)
            End Try
            Dim strLog As String = w.Read("c:\system.sav\Logs\ISLogChkT.log")
            Assert.Contains(" InstallSource = C:\App\" & vbCrLf & " Result = PASSED", strLog)
            Assert.Contains(" InstallSource = " & vbCrLf & " Result = WARN [no setup.log found]", strLog)
            Assert.Contains("LogFile1: C:\X\setup.log => FAILED", strLog)
            Assert.Contains("[IsLogCheck]" & vbCrLf & "RESULT=FAILED", strLog)
            ' A failed InstallShield log leaves the check report's PASSED result unchanged.
            Assert.EndsWith("RESULT=PASSED", w.Read(REPORT))
        End Using
    End Sub
End Class
