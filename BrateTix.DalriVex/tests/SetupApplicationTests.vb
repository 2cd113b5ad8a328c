Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Runs BrateTixDalriVex.exe under Mono as the README starts it, with the stand-ins from
''' stubs/ beside it, and Mono's registry and event log in a folder of the tests' own, so
''' that the machine's registry stays as it was.
''' </summary>
Public Class SetupApplicationTests

    ''' <summary>
    ''' Folder the test assembly runs from; the executable, its helper files and the cv.installed
    ''' marker are all looked up here.
    ''' </summary>
    Private Shared ReadOnly appDir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' One fixed temp folder is shared by every test, so registry and event log state written by
    ''' one test is visible to later tests in the same run.
    ''' </summary>
    Private Shared ReadOnly stateDir As String = Path.Combine(Path.GetTempPath(), "BrateTixSetupTests")

    ''' <summary>
    ''' Runs once before any test; each process that runSetup starts inherits these variables, which
    ''' is how the child reads and writes the tests' own registry and event log folders.
    ''' </summary>
    Shared Sub New()
        ' Wiping the folder first keeps keys and log files from an earlier run from satisfying or
        ' breaking this run's assertions.
        If Directory.Exists(stateDir) Then Directory.Delete(stateDir, True)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(stateDir, "registry"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(stateDir, "eventlog"))
        Environment.SetEnvironmentVariable("MONO_IOMAP", "all")
        ' Putting appDir first on PATH lets the child find programs placed beside it before any
        ' installed elsewhere.
        Environment.SetEnvironmentVariable("PATH", appDir & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ''' <summary>
    ''' Only the executable path is quoted and iArgs is appended as is, so "/fileassoc /u" arrives
    ''' as two arguments; blocks until exit and returns the exit code.
    ''' </summary>
    Private Shared Function runSetup(ByVal iArgs As String) As Integer
        Dim proc As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(appDir, "BrateTixDalriVex.exe") & """ " & iArgs) With {.UseShellExecute = False})
        proc.WaitForExit()
        Return proc.ExitCode
    End Function

    ''' <summary>
    ''' An empty iName reads the key's default value; Nothing is returned both for a missing key and
    ''' for a missing value.
    ''' </summary>
    Private Shared Function classesRootValue(ByVal iKey As String, Optional ByVal iName As String = "") As Object
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(iKey)
            Return If(key Is Nothing, Nothing, key.GetValue(iName))
        End Using
    End Function

    ''' <summary>
    ''' Joins all .log files in the BrateTix subfolder with "|", so Assert.Contains can match a
    ''' message from any of them; with no folder it returns an empty string.
    ''' </summary>
    Private Shared Function eventLogText() As String
        Dim folder As String = Path.Combine(stateDir, "eventlog", "BrateTix")
        If Not Directory.Exists(folder) Then Return ""
        Return String.Join("|", Directory.GetFiles(folder, "*.log").Select(Function(f) File.ReadAllText(f)))
    End Function

    <Fact>
    Public Sub InstallAllThenUninstall()
        ' The marker file beside the executable is expected after a full install and gone after
        ' uninstall.
        Dim marker As String = Path.Combine(appDir, "cv.installed")

        Assert.Equal(SetupApplication.S_OK, runSetup(""))
        Assert.Equal("", classesRootValue("bratetix", "URL Protocol"))
        Assert.Equal("""" & Path.Combine(appDir, "CVViewer.exe") & """ ""%1""", classesRootValue("cvviewer\Shell\Open\Command"))
        Assert.Equal("BrateTix.CVViewer.Container", classesRootValue(".cvc"))
        Assert.Equal("BrateTix.TimeStamp.Certificate", classesRootValue(".p7s"))
        Assert.Equal("""" & Path.Combine(appDir, "P7S Viewer.exe") & """ ""%1""", classesRootValue("BrateTix.TimeStamp.Certificate\Shell\Open\Command"))
        Assert.True(File.Exists(marker))
        Assert.Contains("DSOFile COM Reg Success.", eventLogText())
        Assert.Contains("Printer Install Success.", eventLogText())

        Assert.Equal(SetupApplication.S_OK, runSetup("/U"))
        Assert.Null(classesRootValue("bratetix", "URL Protocol"))
        Assert.Null(classesRootValue(".p7s"))
        Assert.False(File.Exists(marker))
    End Sub

    <Fact>
    Public Sub FileAssociationsOnly()
        ' The extra Content Type value lets the test check that uninstall removes only the default
        ' value and keeps the rest of the .p7s key.
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(".p7s")
            key.SetValue("Content Type", "application/pkcs7-signature")
        End Using
        Assert.Equal(SetupApplication.S_OK, runSetup("/FILEASSOC"))
        Assert.Equal("BrateTix.CVViewer.Media", classesRootValue(".cvm"))
        Assert.Equal("BrateTix.TimeStamp.Certificate", classesRootValue(".p7s"))
        Assert.Null(classesRootValue("bratetix", "URL Protocol"))

        ' Lower-case switches are expected to act like /FILEASSOC and /U.
        Assert.Equal(SetupApplication.S_OK, runSetup("/fileassoc /u"))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(".cvm"))
        Assert.Null(classesRootValue(".p7s"))
        Assert.Equal("application/pkcs7-signature", classesRootValue(".p7s", "Content Type"))
        Assert.Null(classesRootValue("BrateTix.TimeStamp.Certificate\Shell\Open\Command"))
    End Sub

    <Fact>
    Public Sub FailingStepStopsSetupUnlessIgnored()
        Dim marker As String = Path.Combine(appDir, "cv.installed")
        Dim dsofile As String = Path.Combine(appDir, "dsofile.dll")

        ' Without dsofile.dll the COM registration step fails with code 2; a plain run must then
        ' return E_FILENOTFOUND and write no marker.
        File.Move(dsofile, dsofile & ".away")
        Try
            Assert.Equal(SetupApplication.E_FILENOTFOUND, runSetup(""))
            Assert.Contains("DSOFile COM Reg Failed. Error code '2'.", eventLogText())
            Assert.Equal("BrateTix.TimeStamp.Certificate", classesRootValue(".p7s"))
            Assert.False(File.Exists(marker))

            ' With /I the same failure is expected not to stop setup, so the marker appears and
            ' S_OK is returned.
            Assert.Equal(SetupApplication.S_OK, runSetup("/I"))
            Assert.True(File.Exists(marker))
        Finally
            File.Move(dsofile & ".away", dsofile)
            runSetup("/U")
        End Try
        Assert.False(File.Exists(marker))
    End Sub

End Class
