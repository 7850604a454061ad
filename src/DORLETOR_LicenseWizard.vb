Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports TeldeDex.QLM


Public Class DORLETOR_LicenseWizard

    ''' <summary>
    ''' Created in the constructor from the settings file path. Every license check, key read, key
    ''' store and activation in this form goes through its QlmLicenseObject.
    ''' </summary>
    Protected Validator As QLM.LicenseValidator
    Public Shared connectError As String = String.Empty
    Public Shared noConnection As Boolean = False

    ''' <summary>
    ''' Filled from the first line of the name file in the constructor. Together these build the
    ''' registry paths and the settings file name.
    ''' </summary>
    Private licName As String = String.Empty
    Private licDesc As String = String.Empty
    Private licGuid As String = String.Empty
    ''' <summary>
    ''' This is the deepest registry key, attributeRegKey plus licDesc plus licGuid. Almost every
    ''' value the form reads or writes, including the level value, lives here.
    ''' </summary>
    Private regpath As String = String.Empty

    Private regKey As String = String.Empty
    Private attributeRegKey As String = String.Empty
    Private requireLicense As Boolean = False
    Private validateAtStartup As Boolean = True
    Private settingsFilePath As String
    Private bindingOption As QlmLicenseLib.ELicenseBinding
    Private activationKey As String = String.Empty
    Private loginData As String = String.Empty
    Private filePath As String = String.Empty
    Private licDir As Simple3Des
    Private productVersion As String = String.Empty
    ''' <summary>
    ''' Read once in the constructor. If the registry value is missing, VB converts Nothing to 0.
    ''' Load compares this number with 1 and 4 to choose the offline allowance.
    ''' </summary>
    Private licLevel As Integer
    ''' <summary>
    ''' Machine name from the hardware helper. ActivateKey passes it as one of the identities for
    ''' activation.
    ''' </summary>
    Private regname As String

    ''' <summary>
    ''' The order of steps matters. The name file must be read first, because every registry path
    ''' and the settings path are built from its three fields. The Validator must exist before its
    ''' CustomData values are assigned.
    ''' </summary>
    Public Sub New()


        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim strexepath As String = Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location)

        ' The name file sits beside the executing assembly. Its first line is split on a resource
        ' separator. A line with fewer than three fields throws when fileData(2) is read.
        Dim nameloc As String = Path.Combine(strexepath, ResourceStrings.StringTable.GetString(50))
        Dim reader As New StreamReader(nameloc)
        Dim fileData() As String = Split(reader.ReadLine(), ResourceStrings.StringTable.GetString(76), -1, CompareMethod.Binary)

        licName = fileData(0)
        licDesc = fileData(1)
        licGuid = fileData(2)
        ' The keys nest. attributeRegKey is the root, regKey adds licDesc under it, and regpath
        ' adds licGuid under regKey.
        attributeRegKey = ResourceStrings.StringTable.GetString(82) + licName
        regKey = attributeRegKey + ResourceStrings.StringTable.GetString(140) + licDesc
        regpath = regKey + ResourceStrings.StringTable.GetString(140) + licGuid

        ' The settings file also lives in the executable's folder. Its name is made from licDesc
        ' and licGuid joined by resource pieces.
        settingsFilePath = Path.Combine(strexepath, licDesc + ResourceStrings.StringTable.GetString(146) + licGuid + ResourceStrings.StringTable.GetString(152))
        Validator = New LicenseValidator(settingsFilePath)
        Validator.QlmLicenseObject.FavorMachineLevelLicenseKey = True

        Dim hardware As New QlmLicenseLib.QlmHardware
        regname = hardware.GetMachineName()
        ' Every ValidateLicenseAtStartup call in Load uses this binding.
        bindingOption = QlmLicenseLib.ELicenseBinding.UserDefined
        licLevel = My.Computer.Registry.GetValue(regpath, ResourceStrings.StringTable.GetString(170), Nothing)
        filePath = My.Computer.Registry.GetValue(attributeRegKey, ResourceStrings.StringTable.GetString(180), Nothing)
        Validator.CustomData1 = ResourceStrings.StringTable.GetString(210)
        Validator.CustomData2 = ResourceStrings.StringTable.GetString(226)
        Validator.CustomData3 = ResourceStrings.StringTable.GetString(244)

    End Sub

    ''' <summary>
    ''' Load never shows the form. Every branch ends in Environment.Exit(0), so the form runs only
    ''' to update registry state: the last-start date and the level value. The flag value decides
    ''' the order. When it is zero, the license is validated first and the wizard opens only on
    ''' failure or when a user message is requested. Otherwise the flag is reset, the wizard opens
    ''' at once, and validation follows.
    ''' </summary>
    Private Sub DORLETOR_LicenseWizard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ret As Boolean
        Dim usermsg As Boolean = False
        Dim local As Boolean

        Dim result2 As String = String.Empty

        Dim nvalue As Integer = DaysSinceBaseDate(DateTime.Today)

        Dim roamingUserName As String = String.Empty
        Dim enforcementstr As String = String.Empty

        ' Seeds the last-start date with yesterday when the value is missing or empty, so the read
        ' below always has a date to convert.
        If String.IsNullOrEmpty(My.Computer.Registry.GetValue(regpath, ResourceStrings.StringTable.GetString(272), Nothing)) Then
            My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(272), DateAdd(DateInterval.Day, -1, DateTime.Today).ToShortDateString)
        End If

        ' The registry string is converted to Date implicitly. It was written with
        ' ToShortDateString, so it parses back under the same culture.
        Dim laststartvalue As Integer = DaysSinceBaseDate(My.Computer.Registry.GetValue(regpath, ResourceStrings.StringTable.GetString(272), Nothing))

        ' A missing value comes back as Nothing, and VB treats Nothing as equal to 0. A first run
        ' therefore takes this validate-first branch.
        If My.Computer.Registry.GetValue(regpath, ResourceStrings.StringTable.GetString(284), Nothing) = 0 Then
            ' Levels 1 and 4 get 90 offline days. For level 4, SetUnlimitedLevel rewrites the
            ' level as 4 and returns True, so the reset to 0 below is skipped.
            If licLevel = 1 Or licLevel = 4 Then
                Validator.QlmLicenseObject.MaxDaysOffline() = 90
                'unlimited users version
                If licLevel = 4 Then
                    local = SetUnlimitedLevel()
                    If Not local Then
                        Validator.QlmLicenseObject.MaxDaysOffline = 0
                    End If
                End If
            End If

            ret = Validator.ValidateLicenseAtStartup(bindingOption, usermsg, result2)

            ' LaunchLicenseWizard returns 4 only when the settings file fails its check. In that
            ' case the program exits without validating again.
            If usermsg Or Not ret Then
                If LaunchLicenseWizard() = 4 Then
                    Environment.Exit(0)
                End If
                ret = Validator.ValidateLicenseAtStartup(bindingOption, usermsg, result2)
                If Not ret Then
                    ' A second failed validation records level 0 before exiting.
                    My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 0)
                    Environment.Exit(0)
                End If

                ' The features are checked in the order 1, 2, 4, 8, and the first enabled one
                ' wins. A license with features 1 and 2 both enabled records level 1. Feature 4
                ' writes its level through SetUnlimitedLevel.
                If Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 1) Then
                    My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 1)

                ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 2) Then
                    My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 2)

                ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 4) Then
                    SetUnlimitedLevel()
                ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 8) Then
                    My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 8)

                Else
                    My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 0)
                End If

                ' The last-start date moves to today only after validation has succeeded.
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(272), DateTime.Today.ToShortDateString)
                Environment.Exit(0)
            End If

            My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(272), DateTime.Today.ToShortDateString)
            Environment.Exit(0)

        Else

            ' Clearing the flag sends the next start down the validate-first branch.
            My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(284), 0)

            If LaunchLicenseWizard() = 4 Then
                Environment.Exit(0)
            End If

            If licLevel = 1 Or licLevel = 4 Then
                Validator.QlmLicenseObject.MaxDaysOffline() = 90
                'unlimited users version
                If licLevel = 4 Then
                    local = SetUnlimitedLevel()
                    If Not local Then
                        Validator.QlmLicenseObject.MaxDaysOffline = 0
                    End If
                End If
            End If

            ret = Validator.ValidateLicenseAtStartup(bindingOption, usermsg, result2)

            If Not ret Then
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 0)
                Environment.Exit(0)
            End If

            Validator.QlmLicenseObject.ReadKeys(activationKey, loginData)

            If Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 1) Then
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 1)

            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 2) Then
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 2)

            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 4) Then
                SetUnlimitedLevel()

            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 8) Then
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 8)

            Else
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 0)
            End If

            Environment.Exit(0)
        End If

    End Sub

    ''' <summary>
    ''' Returns 4 after showing the settings file error with licDesc as the caption. Otherwise it
    ''' starts the wizard executable and returns 0. Load treats only 4 as a reason to stop.
    ''' </summary>
    Private Function LaunchLicenseWizard() As Integer
        Dim result2 As String = String.Empty
        ' The executable location is stored under regpath. A resource suffix is appended to it
        ' when the wizard is launched.
        Dim exeName As String = My.Computer.Registry.GetValue(regpath, ResourceStrings.StringTable.GetString(300), Nothing)
        Dim validate As Boolean = Validator.QlmLicenseObject.ValidateSettingsFile(settingsFilePath, result2)

        If validate = False Then
            Dim errormessage As String = result2

            MessageBox.Show(Me, errormessage, licDesc, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 4
        End If


        ' The resource format string receives the settings file path as its only argument.
        Dim arguments As String = String.Format(ResourceStrings.StringTable.GetString(332), settingsFilePath)
        Validator.QlmLicenseObject.LaunchProcess(exeName + ResourceStrings.StringTable.GetString(368), arguments, True, False)

        Return 0
    End Function

    ''' <summary>
    ''' Compares the key in a file on disk with the key the library has stored. It returns True when
    ''' they match. It activates the file key when no key is stored or the two keys differ. It
    ''' returns False when the file is missing or its first line is empty.
    ''' </summary>
    Private Function ValidateStoredKey() As Boolean
        Dim activationKey As String
        Dim boundKey As String = String.Empty
        Dim result2 As String = String.Empty

        ' The same registry value as the wizard location, with a different resource suffix, names
        ' the key file.
        Dim filedir As String = My.Computer.Registry.GetValue(regpath, ResourceStrings.StringTable.GetString(300), Nothing)

        filedir = filedir + ResourceStrings.StringTable.GetString(412)

        If File.Exists(filedir) = False Then
            Return False
        End If

        Dim licFilePath As String = New StreamReader(filedir).ReadLine()

        activationKey = licFilePath
        If String.IsNullOrEmpty(activationKey) Then 'if registry key corrupted or the user deleted license files
            Return False
        End If

        ' Fills boundKey with the stored activation key. Its empty result is what triggers a first
        ' activation below.
        Validator.QlmLicenseObject.ReadKeys(boundKey, result2)

        If String.IsNullOrEmpty(boundKey) Then
            Return ActivateKey(activationKey)
        End If

        If boundKey = activationKey Then
            Return True
        Else
            Return ActivateKey(activationKey)

        End If

    End Function

    ''' <summary>
    ''' Asks the library to activate the key for this machine, then parses the result. Only a result
    ''' that parses leads to the keys being stored and the level being recorded.
    ''' </summary>
    Private Function ActivateKey(ByRef actKey As String) As Boolean

        Dim result2 As String = String.Empty
        Validator.QlmLicenseObject.ActivateLicense(String.Empty, actKey, regname, System.Environment.MachineName, ResourceStrings.StringTable.GetString(444), String.Empty, result2)
        Dim licinfo As QlmLicenseLib.ILicenseInfo = New QlmLicenseLib.LicenseInfo
        Dim errms As String = String.Empty

        If Validator.QlmLicenseObject.ParseResults(result2, licinfo, errms) = True Then
            'Results parsed correctly
            Validator.QlmLicenseObject.StoreKeys(actKey, licinfo.ComputerKey)
            If Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 1) Then
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 1)

            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 2) Then
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 2)

            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 4) Then
                ' Writes 4 directly, the same value SetUnlimitedLevel would write from Load.
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 4)

            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 8) Then
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 8)

            Else
                My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 0)
            End If

        End If

        Return True

    End Function


    ''' <summary>
    ''' Writes level 4 and returns True unconditionally. In Load, the MaxDaysOffline reset depends
    ''' on this return value.
    ''' </summary>
    Private Function SetUnlimitedLevel() As Boolean
        My.Computer.Registry.SetValue(regpath, ResourceStrings.StringTable.GetString(170), 4)
        Return True

    End Function

    ''' <summary>
    ''' The cipher text is read from regpath and must be Base64. Decryption uses a Simple3Des built
    ''' from a resource key, so that key string must match the one used for encryption.
    ''' </summary>
    Private Function DecryptStoredValue() As String
        Dim tripleDes As New Simple3Des(ResourceStrings.StringTable.GetString(460))
        Dim cipherText As String = My.Computer.Registry.GetValue(regpath, ResourceStrings.StringTable.GetString(480), Nothing)
        Dim plainText As String
        plainText = tripleDes.DecryptData(cipherText)
        cipherText = Nothing
        Return plainText

    End Function

    ''' <summary>
    ''' Counts whole days from the fixed base date. For example, a dt of 10 June 1951 gives 10.
    ''' TimeSpan.Days drops any partial day, and dates before the base give negative numbers.
    ''' </summary>
    Private Function DaysSinceBaseDate(ByVal dt As Date) As Integer
        Dim baseDate As New DateTime(1951, 5, 31)

        Return dt.Subtract(baseDate).Days
    End Function

End Class

''' <summary>
''' Wraps a TripleDES provider whose key and IV are fixed in the constructor from SHA-1 hashes.
''' EncryptData and DecryptData are inverses: UTF-16 text goes to Base64 cipher text and back, for
''' instances built from the same key string.
''' </summary>
Public NotInheritable Class Simple3Des

    Private ReadOnly _tripleDes As New TripleDESCryptoServiceProvider

    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        ' Initialise the crypto service provider.

        Dim sha1 As New SHA1CryptoServiceProvider
        ' Hash the key. 
        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        ' SHA-1 always yields 20 bytes. ReDim Preserve then resizes to the requested length,
        ' truncating or padding with zero bytes.
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)
        ' Truncate or pad the hash. 
        ReDim Preserve hash(length - 1)
        Return hash

    End Function

    ''' <summary>
    ''' With the default sizes, the key takes 192\8 = 24 bytes, which is the 20 hash bytes plus 4
    ''' zeros. The IV takes 64\8 = 8 bytes, the first 8 hash bytes.
    ''' </summary>
    Sub New(ByVal key As String)
        ' Initialise the triple des crypto service provider

        ' Set the secret key for the tripleDES algorithm.
        _tripleDes.Key = TruncateHash(key, _tripleDes.KeySize \ 8)

        ' Set the initialization vector for the algorithm.
        _tripleDes.IV = TruncateHash("", _tripleDes.BlockSize \ 8)

    End Sub

    ''' <summary>
    ''' With the default CBC mode and PKCS7 padding, a 5-character string becomes 10 UTF-16 bytes.
    ''' That is padded to 16 cipher bytes, which give 24 Base64 characters.
    ''' </summary>
    Public Function EncryptData(ByVal plaintext As String) As String

        ' Convert the plaintext string to a byte array.
        Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)

        ' Create the stream.
        Dim ms As New System.IO.MemoryStream
        ' Create the encoder to write to the stream.
        Dim encStream As New CryptoStream(ms, _tripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        ' Writes the final padded block. Without it, the memory stream would be missing the last
        ' block and could not be decrypted.
        encStream.FlushFinalBlock()

        ' Convert the encrypted stream to a printable string.
        Return Convert.ToBase64String(ms.ToArray)

    End Function

    ''' <summary>
    ''' Invalid Base64 throws FormatException. A wrong key or altered text usually fails the padding
    ''' check with a CryptographicException.
    ''' </summary>
    Public Function DecryptData(ByVal encryptedtext As String) As String
        ' Convert the encrypted text string to a byte array.
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

        ' Create the stream.
        Dim ms As New System.IO.MemoryStream
        ' Create the decoder to write to the stream.
        Dim decStream As New CryptoStream(ms, _tripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        ' Flushing the final block removes the padding, so only the original UTF-16 bytes remain
        ' in the stream.
        decStream.FlushFinalBlock()

        ' Convert the plaintext stream to a string.
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)

    End Function

End Class
