Imports System.IO
Imports Microsoft.Win32
Imports Xunit

' The tests share the working folder, the INI beside the exe and the registry, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A temp folder that stands for drive C: and is the working folder while a test runs. Files go in
''' under their literal Windows names. The runs use a registry of their own.
''' </summary>
Public NotInheritable Class WorkFolder
    Implements IDisposable

    Public Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PINChkT.exe")
    Public Shared ReadOnly AppIni As String = Path.GetDirectoryName(Exe) & "\PINChkT.ini"
    Private Shared ReadOnly RegistryFolder As String = Path.Combine(Path.GetTempPath(), "pinchkt-registry-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_strPath As String = Path.Combine(Path.GetTempPath(), "pinchkt-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_strBefore As String = Environment.CurrentDirectory

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", RegistryFolder)
        Environment.SetEnvironmentVariable("SystemRoot", "C:\Windows")
        ' Every Windows machine has this key, and IShield needs it.
        Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall").Dispose()
    End Sub

    Public Sub New()
        Directory.CreateDirectory(m_strPath)
        Environment.CurrentDirectory = m_strPath
    End Sub

    Public Sub Write(ByVal strName As String, ParamArray lines() As String)
        File.WriteAllText(Path.Combine(m_strPath, strName), String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Public Function Read(ByVal strName As String) As String
        Return File.ReadAllText(Path.Combine(m_strPath, strName))
    End Function

    Public Function Exists(ByVal strName As String) As Boolean
        Return File.Exists(Path.Combine(m_strPath, strName))
    End Function

    ''' <summary>Install.log, Info.bom and RStone.ini, the files that every check run needs.</summary>
    Public Sub WriteReferenceFiles(ParamArray installLog() As String)
        Write("C:\System.sav\Util\Install.log", installLog)
        Write("C:\System.sav\Info.bom", "[HEADER]", "BuildID=123456789ABCD")
        Write("C:\IXVEVO\BIN\RStone.ini", "[BIOS Strings]", "FullProductName=Model One", "ProdNum=PN1", "FeatureByte=fb1")
    End Sub

    ''' <summary>What a check run needs to end RESULT=PASSED.</summary>
    Public Sub WriteGoodImage()
        WriteReferenceFiles(" start", "done")
        Write("C:\system.sav\Flags\FFS.flg")
    End Sub

    ''' <summary>Runs PINChkT.exe here, as a user runs it, and gives its exit code.</summary>
    Public Function Run(ByVal strArgs As String) As Integer
        Dim info As New ProcessStartInfo("mono", """" & Exe & """ " & strArgs)
        info.UseShellExecute = False
        info.WorkingDirectory = m_strPath
        Using p As Process = Process.Start(info)
            If Not p.WaitForExit(120000) Then p.Kill()
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>The report and the summary of a check run in this process.</summary>
    Public Shared Function CheckRun(ByRef strSummary As String) As String
        Using form As New PINChkT.mainForm
            form.CheckEachError()
            strSummary = form.Controls("lblsummary").Text
            Return form.Controls("txtBox").Text
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_strBefore
        File.Delete(AppIni)
        Directory.Delete(m_strPath, True)
    End Sub
End Class
