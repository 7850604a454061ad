' Stand-in for the commercial QlmLicenseLib licensing library, which no registry serves here.
' It holds only the members that TeldeDex calls. The licence check stays in force: the licence
' server always refuses, no key validates and no feature is enabled.
Imports System.IO

Public Enum ELicenseBinding
    UserDefined
End Enum

Public Class QlmHardware
    Public Function GetMachineName() As String
        Return Environment.MachineName
    End Function
End Class

Public Interface ILicenseInfo
    Property ComputerKey As String
End Interface

Public Class LicenseInfo
    Implements ILicenseInfo
    Public Property ComputerKey As String Implements ILicenseInfo.ComputerKey
End Class

Public Class QlmLicense
    Public Property FavorMachineLevelLicenseKey As Boolean
    Public Property MaxDaysOffline As Integer

    Private Shared ReadOnly keysFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "QlmLicenseLib.keys")

    Public Sub StoreKeys(ByVal activationKey As String, ByVal computerKey As String)
        Directory.CreateDirectory(Path.GetDirectoryName(keysFile))
        File.WriteAllLines(keysFile, {activationKey, computerKey})
    End Sub

    Public Sub ReadKeys(ByRef activationKey As String, ByRef computerKey As String)
        Dim lines() As String = If(File.Exists(keysFile), File.ReadAllLines(keysFile), New String() {})
        activationKey = If(lines.Length > 0, lines(0), String.Empty)
        computerKey = If(lines.Length > 1, lines(1), String.Empty)
    End Sub

    Public Function ValidateSettingsFile(ByVal settingsFile As String, ByRef message As String) As Boolean
        Try
            Dim settings As New Xml.XmlDocument
            settings.Load(settingsFile)
            Return True
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Xml.XmlException
            message = "The settings file " & settingsFile & " is not valid: " & ex.Message
            Return False
        End Try
    End Function

    Public Sub LaunchProcess(ByVal fileName As String, ByVal arguments As String, ByVal waitForExit As Boolean, ByVal hidden As Boolean)
        Dim startInfo As New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False}
        If hidden Then startInfo.WindowStyle = ProcessWindowStyle.Hidden
        Using started As Process = Process.Start(startInfo)
            If waitForExit Then started.WaitForExit()
        End Using
    End Sub

    ' The licence server: it always refuses.
    Public Sub ActivateLicense(ByVal webServiceUrl As String, ByVal activationKey As String, ByVal computerID As String, ByVal computerName As String, ByVal version As String, ByVal userData As String, ByRef response As String)
        Dim refusal As New XElement("error", "The licence server refused to activate the key for " & computerName & ".")
        response = New XElement("result", refusal).ToString()
    End Sub

    Public Function ParseResults(ByVal response As String, ByRef info As ILicenseInfo, ByRef message As String) As Boolean
        Dim result As XElement = XElement.Parse(response)
        If result.Element("error") IsNot Nothing Then
            message = result.Element("error").Value
            Return False
        End If
        info.ComputerKey = result.Element("computerKey").Value
        Return True
    End Function

    ' No key algorithm is known here, so no key is valid.
    Public Function ValidateLicense(ByVal activationKey As String, ByVal computerKey As String, ByVal computerID As String, ByRef message As String) As Boolean
        message = "The licence key stored for " & computerID & " is not valid."
        Return False
    End Function

    Public Function IsFeatureEnabledEx(ByVal featureSet As Integer, ByVal feature As Integer) As Boolean
        Return False
    End Function
End Class
