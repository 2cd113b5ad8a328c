' Registers or removes this program's Windows integration, all pointing at files in the folder
' that holds the running executable: URL protocols and file associations in HKEY_CLASSES_ROOT, a
' COM DLL through regsvr32, and a printer driver through its own installer. main reads the
' switches, picks a mode and calls the steps in a fixed order, and a single iUninstall flag turns
' each step from writing to removing. Each step returns an integer code (S_OK, E_FAIL,
' E_FILENOTFOUND or a child process's exit code), which checkReturnValue logs to the event log and
' then either accepts or turns into a SetupException. The first failure that is not accepted skips
' every later step, and main returns that code.
Imports System.IO
Imports System.Diagnostics.ProcessStartInfo
Imports System.Threading.Thread
Imports Microsoft.Win32

Imports System.Windows.Forms.FileDialog
Imports System.Windows.Forms.Form
Imports System.Windows.Forms.Application

Imports System.Diagnostics
Imports IWshRuntimeLibrary

''' <summary>
''' Carries the failing step's integer code, so main can return it as the process exit code.
''' </summary>
Public Class SetupException : Inherits ApplicationException

    Private cIntRetVal As Integer

    Public ReadOnly Property retval() As Integer
        Get
            Return cIntRetVal
        End Get
    End Property

    Public Sub New(ByVal iRetVal As Integer)
        ' The code goes into the message, e.g. 2 gives "An error occured during setup.  Error code
        ' '2'."
        MyBase.New("An error occured during setup.  Error code '" & iRetVal & "'.")

        cIntRetVal = iRetVal
    End Sub

End Class

Public Class SetupApplication

    ''' <summary>
    ''' main starts at all, and /FILEASSOC switches it to fileAssoc; no switch selects none.
    ''' </summary>
    Private Enum installMode As Integer
        none = 0
        all = 2
        fileAssoc = 3
    End Enum

    ''' <summary>
    ''' Codes from a child process (regsvr32, the printer installer) are returned unchanged, so
    ''' their values share this space.
    ''' </summary>
    Public Const S_OK As Integer = 0
    Public Const E_FAIL As Integer = 1
    Public Const E_FILENOTFOUND As Integer = 2

    ''' <summary>
    ''' Starts the file and blocks until it exits, returning its exit code; a missing file gives
    ''' E_FILENOTFOUND without starting anything.
    ''' </summary>
    Private Shared Function runApplication(ByVal iAppFile As String, ByVal iArgs As String) As Integer
        If File.Exists(iAppFile) Then
            Dim start As New System.Diagnostics.ProcessStartInfo()

            With start
                .FileName = iAppFile
                .Arguments = iArgs
                .CreateNoWindow = True
                .UseShellExecute = True
            End With

            Using proc As Process = Process.Start(start)
                ' The timeout is in milliseconds, about 24.8 days, so this waits until the child
                ' exits, which ExitCode needs.
                proc.WaitForExit(Int32.MaxValue)

                ' Returning inside Using still disposes the Process, after ExitCode has been read.
                Return proc.ExitCode
            End Using
        Else
            Return E_FILENOTFOUND
        End If
    End Function

    ''' <summary>
    ''' On install it writes two keys, the extension pointing at the ProgID and the ProgID's open
    ''' command. Any exception gives E_FAIL, so if the second write throws, the first stays in
    ''' place.
    ''' </summary>
    Private Shared Function registerFileType(ByVal iExtension As String, _
                    ByVal iKey As String, _
                    ByVal iFileName As String, _
                    ByVal iUninstall As Boolean) As Integer
        If Not iUninstall Then
            Try
                Dim subkey As RegistryKey = Registry.ClassesRoot.CreateSubKey(iExtension, RegistryKeyPermissionCheck.Default)

                ' The extension's default value names the ProgID key, e.g. ".cvm" points to
                ' "BrateTix.CVViewer.Media".
                subkey.SetValue(String.Empty, iKey, RegistryValueKind.String)
                subkey.Close()

                ' CreateSubKey makes the missing Shell and Open keys along the way.
                subkey = Registry.ClassesRoot.CreateSubKey(iKey & "\Shell\Open\Command", RegistryKeyPermissionCheck.ReadWriteSubTree)

                ' The program's path and the opened file's path ("%1") are quoted, so spaces survive.
                subkey.SetValue(String.Empty, """" & iFileName & """ ""%1""", RegistryValueKind.String)
                subkey.Close()

                Return S_OK
            Catch expType As Exception
                Return E_FAIL
            End Try
        Else
            Try
                ' Only this program's entries go: the extension's default value while it still
                ' names iKey, the extension key once it is left empty, and the ProgID key. Other
                ' entries of a shared extension such as .p7s stay, and a key that is already
                ' gone is no failure.
                Dim subkey As RegistryKey = Registry.ClassesRoot.OpenSubKey(iExtension, True)
                If subkey IsNot Nothing Then
                    ' With no default value GetValue gives Nothing, iKey.Equals(Nothing) is False,
                    ' and nothing is deleted.
                    If iKey.Equals(subkey.GetValue(String.Empty)) Then subkey.DeleteValue(String.Empty)
                    ' The counts are read before Close, while the key is still open.
                    Dim isEmpty As Boolean = subkey.ValueCount = 0 AndAlso subkey.SubKeyCount = 0
                    subkey.Close()
                    If isEmpty Then Registry.ClassesRoot.DeleteSubKey(iExtension)
                End If
                Registry.ClassesRoot.DeleteSubKeyTree(iKey, False)

                Return S_OK
            Catch expType As Exception
                Return E_FAIL
            End Try
        End If
    End Function

    ''' <summary>
    ''' Makes iProtocolKey a URL scheme whose links launch iHostFileName; uninstall removes the
    ''' whole key tree, and a key that is already gone is no failure.
    ''' </summary>
    Private Shared Function registerProtocol(ByVal iProtocolKey As String, _
            ByVal iHostFileName As String, _
            ByVal iUninstall As Boolean) As Integer
        If Not iUninstall Then
            Try
                Dim subkey As RegistryKey = Registry.ClassesRoot.CreateSubKey(iProtocolKey, RegistryKeyPermissionCheck.Default)

                ' The presence of an empty "URL Protocol" value is what marks the key as a URL
                ' protocol handler.
                subkey.SetValue("URL Protocol", String.Empty, RegistryValueKind.String)

                Dim subkey1 As RegistryKey = subkey.CreateSubKey("Shell\Open\Command", RegistryKeyPermissionCheck.ReadWriteSubTree)

                ' A "bratetix:..." link then runs the host as "<dir>\BrateTix.exe" "bratetix:...",
                ' with the whole URL as its argument.
                subkey1.SetValue(String.Empty, """" & iHostFileName & """ ""%1""", RegistryValueKind.String)
                subkey1.Close()
                subkey.Close()
                Return S_OK
            Catch expType As Exception
                Return E_FAIL
            End Try
        Else
            Try
                Registry.ClassesRoot.DeleteSubKeyTree(iProtocolKey, False)

                Return S_OK
            Catch expType As Exception
                Return E_FAIL
            End Try
        End If
    End Function

    ''' <summary>
    ''' /s suppresses regsvr32's dialogs and /u unregisters, e.g. uninstalling gives /s /u
    ''' "C:\App\dsofile.dll". Only the DLL's existence is checked, and regsvr32's exit code becomes
    ''' the step's result.
    ''' </summary>
    Private Shared Function registerCOMComponent(ByVal iFileName As String, ByVal iUninstall As Boolean) As Integer
        Dim args As String = If(iUninstall, "/s /u ", "/s ") & """" & iFileName & """"

        If File.Exists(iFileName) Then
            Dim start As New System.Diagnostics.ProcessStartInfo()

            With start
                .FileName = "regsvr32.exe"
                .Arguments = args
                .CreateNoWindow = True
                .UseShellExecute = True
            End With

            Using proc As Process = Process.Start(start)
                proc.WaitForExit(Int32.MaxValue)

                Return proc.ExitCode
            End Using
        Else
            Return E_FILENOTFOUND
        End If
    End Function

    ''' <summary>
    ''' Writes an Office add-in entry under
    ''' HKLM\Software\Microsoft\Office\&lt;app&gt;\Addins\&lt;key&gt;; a LoadBehavior of 3 loads the
    ''' add-in when the Office application starts.
    ''' </summary>
    Private Shared Function registerOfficeAddin(ByVal iApplicationName As String, _
        ByVal iKey As String, _
        ByVal iDescription As String, _
        ByVal iFriendlyName As String, _
        ByVal iUninstall As Boolean) As Integer
        If Not iUninstall Then
            Try
                Dim subkey As RegistryKey = Registry.LocalMachine _
                .CreateSubKey("Software\Microsoft\Office\" & iApplicationName & "\Addins")

                Dim subkey1 As RegistryKey = subkey.CreateSubKey(iKey)

                subkey1.SetValue("Description", iDescription, RegistryValueKind.String)
                subkey1.SetValue("FriendlyName", iFriendlyName, RegistryValueKind.String)
                subkey1.SetValue("LoadBehavior", 3, RegistryValueKind.DWord)

                Return S_OK
            Catch expType As Exception
                Return E_FAIL
            End Try
        Else
            Try
                ' Unlike the other removals, this overload throws when the key is missing, which
                ' gives E_FAIL.
                Registry.LocalMachine.DeleteSubKeyTree("Software\Microsoft\Office\" & iApplicationName & "\Addins\" & iKey)

                Return S_OK
            Catch expType As Exception
                Return E_FAIL
            End Try
        End If
    End Function

    ''' <summary>
    ''' If the path has no separator, LastIndexOf gives -1 and the result is an empty string.
    ''' </summary>
    Private Shared Function appPath() As String
        ' Keeps the trailing directory separator, e.g. "C:\App\Setup.exe" gives "C:\App\", so
        ' callers append bare file names.
        Return System.Windows.Forms.Application.ExecutablePath.Substring(0, System.Windows.Forms.Application.ExecutablePath.LastIndexOf(Path.DirectorySeparatorChar) + 1)
    End Function

    Private Shared Function getCVViewerPath() As String
        Return appPath() & "CVViewer.exe"
    End Function

    ''' <summary>
    ''' The installer sits in a Driver subfolder beside the executable.
    ''' </summary>
    Private Shared Function getPrinterInstallerPath() As String
        Return appPath() & "Driver\Install.exe"
    End Function

    ''' <summary>
    ''' Returns True or throws and never returns False. Success is logged as SuccessAudit; an
    ''' ignored failure returns without any log entry; any other failure is logged as FailureAudit
    ''' and thrown, which stops main's sequence.
    ''' </summary>
    Private Shared Function checkReturnValue(ByVal iName As String, _
        ByVal iValue As Integer, _
        ByVal iIgnore As Boolean) As Boolean
        If iValue.Equals(S_OK) Then
            outputMessageToNTEventLog("BrateTix Setup", "BrateTix", iName & " Success.", System.Diagnostics.EventLogEntryType.SuccessAudit)

            Return True
        ElseIf iIgnore Then
            Return True
        Else
            outputMessageToNTEventLog("BrateTix Setup", "BrateTix", iName & " Failed. Error code '" & iValue.ToString & "'.", EventLogEntryType.FailureAudit)

            Throw New SetupException(iValue)
        End If
    End Function

    Private Shared Sub outputMessageToNTEventLog(ByVal iSourceName As String, ByVal iLogName As String, ByVal iMessage As String, ByVal iType As EventLogEntryType)
        ' Creating an event source needs administrator rights. Without them this throws
        ' (UnauthorizedAccessException under Mono), and main returns E_FAIL.
        If Not EventLog.SourceExists(iSourceName) Then
            EventLog.CreateEventSource(iSourceName, iLogName)
        End If

        ' The static WriteEntry writes through the source, which is bound to the log named by
        ' iLogName.
        EventLog.WriteEntry(iSourceName, iMessage, iType)
    End Sub

    ''' <summary>
    ''' Writes or removes the marker file. File.Create empties a file that already exists, and
    ''' File.Delete on a missing file does not throw, so uninstalling without a marker still gives
    ''' S_OK.
    ''' </summary>
    Private Shared Function createFlagFile(ByVal iFileName As String, ByVal iUninstall As Boolean) As Integer
        Try
            If iUninstall Then
                File.Delete(iFileName)
            Else
                ' Close releases the handle that File.Create leaves open.
                File.Create(iFileName).Close()
            End If

            Return S_OK
        Catch expType As Exception
            Return E_FAIL
        End Try
    End Function

    ''' <summary>
    ''' Puts the shortcut in a BrateTix folder under the Start Menu's Programs folder; uninstall
    ''' deletes only the shortcut file and leaves the folder.
    ''' </summary>
    Private Shared Function createStartMenuShortcut(ByVal iName As String, _
            ByVal iDestinationFile As String, _
            ByVal iDescription As String, _
            ByVal iArguments As String, _
            ByVal iAltIcon As String, _
            ByVal iUninstall As Boolean) As Integer
        If iUninstall Then
            Try
                Dim startMenuPath As String = My.Computer.FileSystem.SpecialDirectories.Programs & "\BrateTix\"
                Dim shortcutPath As String = startMenuPath & iName

                File.Delete(shortcutPath)
                Return S_OK
            Catch expType As Exception
                Return E_FAIL
            End Try
        Else
            Try
                Dim shell As New WshShellClass()
                Dim startMenuPath As String = My.Computer.FileSystem.SpecialDirectories.Programs & "\BrateTix\"
                Dim shortcutPath As String = startMenuPath & iName

                ' The folder made is the directory that contains the shortcut path, so a name that
                ' includes subfolders gets its full path created.
                If Not Directory.Exists(startMenuPath) Then
                    Dim shortcutDetails As New FileInfo(shortcutPath)
                    Directory.CreateDirectory(shortcutDetails.Directory.FullName)
                End If

                Dim link As IWshShortcut = CType(shell.CreateShortcut(shortcutPath), IWshShortcut)

                link.TargetPath = iDestinationFile
                link.Description = iDescription

                ' With no alternate icon, the shortcut shows the target file's own icon.
                If Not String.IsNullOrEmpty(iAltIcon) Then
                    link.IconLocation = iAltIcon
                Else
                    link.IconLocation = iDestinationFile
                End If

                link.Arguments = iArguments
                link.Save()
                Return S_OK
            Catch expType As Exception
                Return E_FAIL
            End Try
        End If
    End Function

    ''' <summary>
    ''' A single-threaded apartment suits the COM objects (WshShellClass) and Windows Forms parts
    ''' used here.
    ''' </summary>
    <STAThread()> _
    Public Shared Function main(ByVal iArgs As String()) As Integer
        Dim ignoreFailures As Boolean
        Dim uninstall As Boolean
        Dim install As installMode = installMode.all

        ' Switches are matched without regard to case or order, and unknown ones are ignored; e.g.
        ' "/fileassoc /u" removes only the four associations.
        If iArgs.Length > 0 Then
            For i As Integer = 0 To iArgs.Length - 1
                Select Case iArgs(i).ToUpper
                    Case "/U"
                        uninstall = True
                    Case "/FILEASSOC"
                        install = installMode.fileAssoc
                    Case "/I"
                        ignoreFailures = True
                End Select
            Next
        End If

        Try
            Select Case install
                Case installMode.all
                    ' Steps run as protocols, extensions, the COM DLL, then the printer. A failure
                    ' that is not ignored leaves the earlier steps done and skips the rest.
                    checkReturnValue("BrateTix Protocol", registerProtocol("bratetix", appPath() & "BrateTix.exe", uninstall), ignoreFailures)
                    checkReturnValue("RPlayer Protocol", registerProtocol("cvviewer", appPath() & "CVViewer.exe", uninstall), ignoreFailures)

                    checkReturnValue("Extension CVM", registerFileType(".cvm", "BrateTix.CVViewer.Media", appPath() & "CVViewer.exe", uninstall), ignoreFailures)
                    checkReturnValue("Extension CVD", registerFileType(".cvd", "BrateTix.CVViewer.Document", appPath() & "CVViewer.exe", uninstall), ignoreFailures)
                    checkReturnValue("Extension CVC", registerFileType(".cvc", "BrateTix.CVViewer.Container", appPath() & "CVViewer.exe", uninstall), ignoreFailures)
                    checkReturnValue("Extension P7S", registerFileType(".p7s", "BrateTix.TimeStamp.Certificate", appPath() & "P7S Viewer.exe", uninstall), ignoreFailures)

                    checkReturnValue("DSOFile COM Reg", registerCOMComponent(appPath() & "dsofile.dll", uninstall), ignoreFailures)
                    ' Here the ignore flag is uninstall, not /I, so a failing printer removal is
                    ' ignored, while a failing printer install stops setup even with /I.
                    checkReturnValue("Printer Install", runApplication(getPrinterInstallerPath(), If(uninstall, My.Resources.uninstallprinterargs, My.Resources.installprinterargs)), uninstall)
                Case installMode.fileAssoc
                    ' In this mode failures are ignored exactly when uninstalling, and /I has no
                    ' effect.
                    checkReturnValue("Extension CVM", registerFileType(".cvm", "BrateTix.CVViewer.Media", appPath() & "CVViewer.exe", uninstall), uninstall)
                    checkReturnValue("Extension CVD", registerFileType(".cvd", "BrateTix.CVViewer.Document", appPath() & "CVViewer.exe", uninstall), uninstall)
                    checkReturnValue("Extension CVC", registerFileType(".cvc", "BrateTix.CVViewer.Container", appPath() & "CVViewer.exe", uninstall), uninstall)
                    checkReturnValue("Extension P7S", registerFileType(".p7s", "BrateTix.TimeStamp.Certificate", appPath() & "P7S Viewer.exe", uninstall), uninstall)
            End Select

            ' This runs only after every step has succeeded or been ignored. Its result, S_OK
            ' or E_FAIL, is the exit code.
            Return createFlagFile(appPath() & "cv.installed", uninstall)
        Catch ex As SetupException
            ' The failing step's own code comes back, e.g. E_FILENOTFOUND (2) when dsofile.dll is
            ' missing, or regsvr32's exit code.
            Return ex.retval
        Catch ex As Exception When TypeOf ex Is System.Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException
            Return E_FAIL
        End Try
    End Function

End Class
