Namespace QLM

    ' Validates the licence of the product that a QLM settings file describes.
    Public Class LicenseValidator

        Public ReadOnly QlmLicenseObject As New QlmLicenseLib.QlmLicense
        Public Property CustomData1 As String
        Public Property CustomData2 As String
        Public Property CustomData3 As String
        Private ReadOnly settingsFile As String

        Public Sub New(ByVal settingsFile As String)
            Me.settingsFile = settingsFile
        End Sub

        ''' <summary>
        ''' Reads the stored keys first. An empty activation key means nothing was activated, so it
        ''' sets needsActivation and fails without validating. Otherwise needsActivation is False,
        ''' and the result and message come from ValidateLicense.
        ''' </summary>
        Public Function ValidateLicenseAtStartup(ByVal binding As QlmLicenseLib.ELicenseBinding, ByRef needsActivation As Boolean, ByRef message As String) As Boolean
            Dim activationKey As String = String.Empty
            Dim computerKey As String = String.Empty
            QlmLicenseObject.ReadKeys(activationKey, computerKey)

            needsActivation = String.IsNullOrEmpty(activationKey)
            If needsActivation Then
                message = "No licence is stored for " & settingsFile & "."
                Return False
            End If

            Dim computerID As String = String.Empty
            ' Only the UserDefined binding passes the machine name as the computer ID. Any other
            ' binding passes an empty string.
            If binding = QlmLicenseLib.ELicenseBinding.UserDefined Then
                computerID = New QlmLicenseLib.QlmHardware().GetMachineName()
            End If
            Return QlmLicenseObject.ValidateLicense(activationKey, computerKey, computerID, message)
        End Function

    End Class

End Namespace
