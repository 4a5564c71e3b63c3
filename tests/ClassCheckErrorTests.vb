Imports System.IO
Imports Xunit

''' <summary>
''' The rules that the check run rests on, through ClassCheckError's public checks and mainForm's run.
''' </summary>
Public Class ClassCheckErrorTests
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each Fact, so every test starts with a
    ''' fresh check object and empty error text, and no GetErrStr result carries over from another
    ''' test.
    ''' </summary>
    Private ReadOnly check As New PINChkT.ClassCheckError

    <Fact>
    Public Sub InstallLogTimeoutsFailAndNameTheirBto()
        Using w As New WorkFolder
            ' Each timeout line is tied to the .bto path listed most recently above it, matched in
            ' any letter case. first.bto has no timeout after it and is left out. second.BTO and
            ' third.bto each get their bracketed path, the offending line and a dashed rule.
            w.Write("C:\System.sav\Util\Install.log", "C:\A\first.bto", "C:\A\second.BTO", "x Timeout with 30", "C:\A\third.bto", "timeout wait 10")
            Assert.False(check.CheckInstallLog())
            ' The exact string pins the heading, the two-space indent, the separator after every
            ' entry and the blank line that closes the block.
            Assert.Equal("FAILED : checked TIMEOUT in INSTALL.LOG" & vbCrLf &
                         "  [C:\A\second.BTO]" & vbCrLf & "  x Timeout with 30" & vbCrLf & "  ----------------------------------------" & vbCrLf &
                         "  [C:\A\third.bto]" & vbCrLf & "  timeout wait 10" & vbCrLf & "  ----------------------------------------" & vbCrLf & vbCrLf,
                         check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub MissingInstallLogWarns()
        ' Using New WorkFolder with no variable still switches the working folder and cleans up.
        ' With no Install.log present, the check fails but reports a WARNING instead of FAILED.
        Using New WorkFolder
            Assert.False(check.CheckInstallLog())
            Assert.StartsWith("WARNING:", check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub BadLineReportsTheLineBeforeARestart()
        Using w As New WorkFolder
            ' The line reported is the one just before the restart, here "cut off here". The note
            ' line earlier is not the one reported.
            w.Write("C:\System.sav\Util\Install.log", " first start", " ** note", "cut off here", " restart")
            Assert.False(check.CheckBadLine())
            Assert.Contains("   => cut off here" & vbCrLf, check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub BadLinePassesAfterANormalStop()
        Using w As New WorkFolder
            ' Before each later start, either the cpq_pe_restart line or the total-time line marks
            ' a normal end. No start counts as a cut-off, so the check passes.
            w.Write("C:\System.sav\Util\Install.log", " first start", "Using cpq_pe_restart from C:\", " second start", "Total time since first start 5", " third start")
            Assert.True(check.CheckBadLine())
        End Using
    End Sub

    <Fact>
    Public Sub QfeFailsOnEitherLogAndPassesWithoutThem()
        Using w As New WorkFolder
            ' With neither QFE log present the check passes. A single FAILED entry in Find4QFE.log
            ' is then enough to make it fail.
            Assert.True(check.CheckQFEOffline())
            w.Write("C:\System.sav\Logs\Find4QFE.log", "KB1=FAILED")
            Assert.False(check.CheckQFEOffline())
            ' The literal name resolves against the working folder, the same file Write created.
            ' Removing it means the next failure can only come from BBFind4QFE.log. That failure
            ' carries the "at BB" heading, and mixed-case "Failed" still counts.
            File.Delete("C:\System.sav\Logs\Find4QFE.log")
            w.Write("C:\System.sav\Logs\BBFind4QFE.log", "KB1=passed", "KB2=Failed")
            Assert.False(check.CheckQFEOffline())
            Assert.Contains("FAILED : checked OFFLINE QFE INSTALLATION at BB", check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub DumpFilesFail()
        Using w As New WorkFolder
            Assert.True(check.CheckBSOD())
            w.Write("C:\Windows\MEMORY.DMP")
            Assert.False(check.CheckBSOD())
            File.Delete("C:\Windows\MEMORY.DMP")
            ' The forward slash is a path separator on every platform, so crash.dmp lands inside
            ' the Minidump folder created just above.
            Directory.CreateDirectory("C:\Windows\Minidump")
            w.Write("C:\Windows\Minidump/crash.dmp")
            Assert.False(check.CheckBSOD())
            Assert.Contains("There is Minidump file...", check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub FailureFlagAndLogAreEachListed()
        Using w As New WorkFolder
            ' The flag and the log are both present and both must be named in the error text. The
            ' check therefore goes on after the first file it finds.
            w.Write("C:\system.sav\FAILURE.flg")
            w.Write("C:\system.sav\Logs\AllFailure.log")
            Assert.False(check.CheckFAILURE_FLAG())
            Assert.Contains("Check C:\system.sav\FAILURE.flg...", check.GetErrStr())
            Assert.Contains("Check C:\system.sav\Logs\AllFailure.log...", check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub HibernationNeedsFfsFlagOrHiberfil()
        Using w As New WorkFolder
            ' With neither file present the check fails, and Hiberfil.sys alone makes it pass.
            ' Adding FFS.flg still passes and adds a line saying the system supports FFS.
            Assert.False(check.CheckHibernation())
            w.Write("C:\Hiberfil.sys")
            Assert.True(check.CheckHibernation())
            w.Write("C:\system.sav\Flags\FFS.flg")
            Assert.True(check.CheckHibernation())
            Assert.Contains("This system supports FFS.", check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub WarningLogIsFound()
        Using w As New WorkFolder
            ' Write with no lines leaves the file holding a single line break, so only the file's
            ' presence is being tested.
            w.Write("C:\system.sav\logs\Warning.log")
            Assert.True(check.IsThereWarningLog())
        End Using
    End Sub

    <Fact>
    Public Sub FreeSpaceWarningStillPasses()
        Using w As New WorkFolder
            ' Result=Warning makes the check pass while putting exactly one lower-case warning
            ' line in the error text.
            w.Write("c:\system.sav\Logs\ChkFreeSpace.log", "Result=Warning")
            Assert.True(check.CheckHDDFreeSpaceAtUnbundle())
            Assert.Equal("warning: checked HDD FREE SPACE during UNBUNDLE" & vbCrLf, check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub EitherRStoneFileIsEnough()
        Using w As New WorkFolder
            ' WriteReferenceFiles creates RStone.ini. Renaming it to RStonePost.ini still passes,
            ' and the check fails only when neither file is present.
            w.WriteReferenceFiles(" start")
            Assert.True(check.CheckCommonFiles())
            File.Move("C:\IXVEVO\BIN\RStone.ini", "C:\IXVEVO\BIN\RStonePost.ini")
            Assert.True(check.CheckCommonFiles())
            File.Delete("C:\IXVEVO\BIN\RStonePost.ini")
            Assert.False(check.CheckCommonFiles())
        End Using
    End Sub

    <Fact>
    Public Sub CommonInfoPrefersRStonePost()
        Using w As New WorkFolder
            w.WriteReferenceFiles(" start")
            ' With both files present, the model shown comes from RStonePost.ini and not from
            ' RStone.ini's Model One.
            w.Write("C:\IXVEVO\BIN\RStonePost.ini", "[BIOS Strings]", "FullProductName=Post Model")
            Assert.True(check.CheckCommonInfo())
            Assert.Contains(" Model          : Post Model" & vbCrLf, check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub RevisionIsUnknownWithoutBuildId()
        Using w As New WorkFolder
            w.WriteReferenceFiles(" start")
            ' Rewriting Info.bom with only its header drops BuildID. The revision then shows ??
            ' while the check still passes.
            w.Write("C:\System.sav\Info.bom", "[HEADER]")
            Assert.True(check.CheckCommonInfo())
            Assert.Contains(" Revison        : ??" & vbCrLf, check.GetErrStr())
        End Using
    End Sub

    <Fact>
    Public Sub PbrFlagsSkipQfeAndFreeSpace()
        ' Each flag gets its own WorkFolder, so files from the first round cannot affect the
        ' second.
        For Each strFlag As String In {"c:\system.sav\Flags\PBRRefresh.flg", "c:\system.sav\Flags\PBRReset.flg"}
            Using w As New WorkFolder
                w.WriteGoodImage()
                w.Write(strFlag)
                ' A failing QFE log is planted so that the run would fail if the QFE check still
                ' ran. A PASSED result with no QFE text in the report shows the check was skipped.
                w.Write("C:\System.sav\Logs\Find4QFE.log", "KB1=failed")
                Dim strSummary As String = Nothing
                ' CheckRun drives a mainForm inside this process instead of starting the exe,
                ' which gives access to the summary label.
                Dim strReport As String = WorkFolder.CheckRun(strSummary)
                Assert.Contains("Some checking will be skipped...", strReport)
                Assert.DoesNotContain("QFE", strReport)
                Assert.DoesNotContain("HDD FREE SPACE", strReport)
                Assert.EndsWith("RESULT=PASSED", strReport)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub WarningLogOnlyWarnsInTheSummary()
        Using w As New WorkFolder
            w.WriteGoodImage()
            ' On an otherwise good image, Warning.log leaves the result PASSED and shows up only
            ' in the summary label.
            w.Write("C:\system.sav\logs\Warning.log")
            Dim strSummary As String = Nothing
            Assert.EndsWith("RESULT=PASSED", WorkFolder.CheckRun(strSummary))
            Assert.Equal("warning : WARNING.LOG file exists" & vbCrLf, strSummary)
        End Using
    End Sub
End Class
