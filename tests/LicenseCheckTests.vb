Imports System.IO
Imports System.Resources
Imports Microsoft.Win32
Imports Xunit

' Starts the built TeldeDex.exe under Mono from an installation folder laid out by the test,
' with a string table whose values are made up for the test.
Public Class LicenseCheckTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own id, and with it its
    ''' own folder, registry key and settings file.
    ''' </summary>
    Private ReadOnly id As String = Guid.NewGuid().ToString("N")
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "TeldeDexTest" & id)
    Private ReadOnly licDesc As String = "Desc" & id
    ''' <summary>
    ''' The key path is built from the same three parts that name.txt lists. settingsFile joins the
    ''' last two with an underscore.
    ''' </summary>
    Private ReadOnly regpath As String = "Software\TeldeDexTests\Name" & id & "\" & licDesc & "\G1"
    Private ReadOnly settingsFile As String = Path.Combine(folder, licDesc & "_G1.xml")
    ''' <summary>
    ''' wizard.sh writes its arguments here, so this file exists only if the script ran, and its
    ''' text shows what it was given.
    ''' </summary>
    Private ReadOnly wizardArgs As String = Path.Combine(folder, "wizard.args")

    Private Function InstallAndStart(ByVal withSettings As Boolean, ByVal firstRun As Integer) As Process
        Directory.CreateDirectory(folder)
        For Each name In {"TeldeDex.exe", "QlmLicenseLib.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        ' Several values match what the test sets up: name.txt, the registry root above regpath,
        ' wizard.sh, and the value names FirstRun, LastStart and WizardFolder.
        Dim strings As New Dictionary(Of Integer, String) From {
            {50, "name.txt"}, {76, "|"}, {82, "HKEY_CURRENT_USER\Software\TeldeDexTests\"}, {140, "\"},
            {146, "_"}, {152, ".xml"}, {170, "Level"}, {180, "Files"}, {210, "d1"}, {226, "d2"}, {244, "d3"},
            {272, "LastStart"}, {284, "FirstRun"}, {300, "WizardFolder"}, {332, "/settings ""{0}"""},
            {368, "wizard.sh"}, {488, "TestForm"}, {526, "Test title"}}
        Using table As New ResourceWriter(Path.Combine(folder, "StringTable.resources"))
            For Each entry In strings
                table.AddResource(entry.Key.ToString(), entry.Value)
            Next
        End Using
        File.WriteAllText(Path.Combine(folder, "name.txt"), "Name" & id & "|" & licDesc & "|G1" & vbLf)
        If withSettings Then File.WriteAllText(settingsFile, "<settings />")
        File.WriteAllText(Path.Combine(folder, "wizard.sh"), "#!/bin/sh" & vbLf & "echo ""$@"" > '" & wizardArgs & "'" & vbLf)
        ' Without the execute bit the script could not be run as a program. WaitForExit ensures
        ' the mode is set before TeldeDex starts.
        Process.Start("chmod", "+x " & Path.Combine(folder, "wizard.sh")).WaitForExit()

        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(regpath)
            key.SetValue("WizardFolder", folder & "/")
            key.SetValue("FirstRun", firstRun)
        End Using
        Return Process.Start(New ProcessStartInfo("mono", "TeldeDex.exe") With {.WorkingDirectory = folder, .UseShellExecute = False})
    End Function

    ''' <summary>
    ''' Fails the test if the program runs longer than 60 seconds or exits with a nonzero code.
    ''' Returns the test's key opened read-only, which the caller must dispose.
    ''' </summary>
    Private Function RunToEnd(ByVal withSettings As Boolean, ByVal firstRun As Integer) As RegistryKey
        Using program As Process = InstallAndStart(withSettings, firstRun)
            Assert.True(program.WaitForExit(60000))
            Assert.Equal(0, program.ExitCode)
        End Using
        Return Registry.CurrentUser.OpenSubKey(regpath)
    End Function

    <Fact>
    Public Sub NormalStartWithoutLicenceLaunchesWizard()
        Using key As RegistryKey = RunToEnd(True, 0)
            Assert.Contains(settingsFile, File.ReadAllText(wizardArgs))
            Assert.Equal(0, key.GetValue("Level"))
            Assert.Equal(Date.Today.AddDays(-1).ToShortDateString(), key.GetValue("LastStart"))
        End Using
    End Sub

    <Fact>
    Public Sub FirstRunIsClearedAndLaunchesWizard()
        Using key As RegistryKey = RunToEnd(True, 1)
            Assert.True(File.Exists(wizardArgs))
            Assert.Equal(0, key.GetValue("FirstRun"))
            Assert.Equal(0, key.GetValue("Level"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingSettingsFileStaysOnErrorMessage()
        Using program As Process = InstallAndStart(False, 0)
            Dim shown As Boolean = False
            ' 60 rounds of at most 500 ms give the window about 30 seconds. If the program exits
            ' first, shown stays False and the test fails.
            For tries As Integer = 1 To 60
                If program.WaitForExit(500) Then Exit For
                Using windows As Process = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    ' xwininfo prints window names in double quotes, so keeping the quotes matches
                    ' only a window named exactly licDesc.
                    shown = windows.StandardOutput.ReadToEnd().Contains("""" & licDesc & """")
                End Using
                If shown Then Exit For
            Next
            Assert.True(shown)
            Assert.False(program.HasExited)
            Assert.False(File.Exists(wizardArgs))
            program.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub StoredKeyIsRefused()
        Dim validator As New QLM.LicenseValidator(settingsFile)
        Dim needsActivation As Boolean = True
        Dim message As String = String.Empty
        ' The stub keeps keys in one file under the user's application data, which the programs
        ' started by other tests also read.
        validator.QlmLicenseObject.StoreKeys("stored-key", "computer-key")
        Try
            Assert.False(validator.ValidateLicenseAtStartup(QlmLicenseLib.ELicenseBinding.UserDefined, needsActivation, message))
            Assert.False(needsActivation)
        Finally
            ' Storing empty strings makes ReadKeys return an empty activation key again, even
            ' after a failed assertion.
            validator.QlmLicenseObject.StoreKeys(String.Empty, String.Empty)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes from the Name plus id level, one above regpath. False lets tests that created no
        ' key finish without an error.
        Registry.CurrentUser.DeleteSubKeyTree("Software\TeldeDexTests\Name" & id, False)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub
End Class
