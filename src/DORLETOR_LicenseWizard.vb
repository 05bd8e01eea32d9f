Imports QlmLicenseLib
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Public Class DORLETOR_LicenseWizard
    Protected Validator As QLM.LicenseValidator
    Public Shared connectError As String = String.Empty
    Public Shared noConnection As Boolean = False
    Private vendorName As String = String.Empty
	Private appProductName As String = String.Empty
	Private subFolder As String = String.Empty
	Private vendorKeyPath As String = String.Empty
	Private productKeyPath As String = String.Empty
	Private settingsKeyPath As String = String.Empty
	Private needsActivation As Boolean = False
	Private optionFlag As Boolean = True
	Private settingsFile As String
    Private licenseBinding As QlmLicenseLib.ELicenseBinding
    Private storedActivationKey As String = String.Empty
    Private storedComputerKey As String = String.Empty
    Private serialNumber As String = String.Empty ' Serial Number
    Private cipher As Simple3Des
    Private extraInfo As String = String.Empty
    Private licenseType As Integer
    Private machineName As String
    Sub New()
        ' Required by the Windows Form Designer
        InitializeComponent()
        Dim assemblyPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim appFolder As String = System.IO.Path.GetDirectoryName(assemblyPath)
        Dim configFile As String = System.IO.Path.Combine(appFolder, "DORLETORConfig.ini")
        Dim reader As New StreamReader(configFile)
        Dim line As String = reader.ReadLine
        Dim parts As String() = Split(line, "|")
        vendorName = parts(0)
        ' Product name
        appProductName = parts(1)
        ' Default SubFolder
        subFolder = parts(2)
        '   SharedAppPathPartial
        vendorKeyPath = "HKEY_CURRENT_USER\Software\" & vendorName
        productKeyPath = vendorKeyPath & "\" & appProductName
        settingsKeyPath = productKeyPath & "\" & subFolder
        settingsFile = System.IO.Path.Combine(appFolder, appProductName & "\" & subFolder & "\QLM.config")
        ' Initialize the LicenseValidator constructor.
        ' The LicenseValidator constructor requires the path to the settings file. You need to store the connection information (i.e. 
        ' the name of your license server and the port number it listens too) in a settings file that is deployed with your application.
        ' Please refer to the User Guide for more information on the settings file.
        Validator = New QLM.LicenseValidator(settingsFile)
        Validator.QlmLicenseObject.FavorMachineLevelLicenseKey = True
        Dim hardware As QlmHardware = New QlmHardware
        machineName = hardware.GetMachineName
        licenseBinding = CType(0, QlmLicenseLib.ELicenseBinding)
        licenseType = Registry.GetValue(settingsKeyPath, "LicenseType", Nothing)
        serialNumber = Registry.GetValue(vendorKeyPath, "SerialNumber", Nothing)
        Validator.CustomData1 = "DORLETOR_LicenseWizard"
        Validator.CustomData2 = "DORLETOR_LicenseWizard"
        Validator.CustomData3 = "DORLETOR_LicenseWizard_MainForm_Load"
    End Sub
    Private Sub DORLETOR_LicenseWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim activationNeeded As Boolean = False
		Dim errorMessage As String = String.Empty
        Dim isValid As Boolean
		DaysSinceBaseDate(Today)
        If String.IsNullOrEmpty(Registry.GetValue(settingsKeyPath, "LastRunDay", Nothing)) Then
            Registry.SetValue(settingsKeyPath, "LastRunDay", DateAdd(Microsoft.VisualBasic.DateInterval.Day, -1, Today).ToShortDateString)
        End If
        DaysSinceBaseDate(Registry.GetValue(settingsKeyPath, "LastRunDay", Nothing))
        If Registry.GetValue(settingsKeyPath, "LicensedOK", Nothing) = 0 Then
            If licenseType = 1 Or licenseType = 4 Then
                Validator.QlmLicenseObject.MaxDaysOffline = 90
                If licenseType = 4 Then
                    If Not MarkTrialLicense() Then
                        Validator.QlmLicenseObject.MaxDaysOffline = 0
                    End If
                End If

            End If
            ' Check internet connectivity (for floating or on-premise license key) and license key expiration
            isValid = Validator.ValidateLicenseAtStartup(licenseBinding, activationNeeded, errorMessage)
            If activationNeeded Or Not isValid Then
                ' Validate license at startup.
                If LaunchActivationWizard() = 4 Then
                    System.Environment.Exit(0)
                End If
                ' The user may need to enter the product key to let validation pass (depending on the manner in which the license server is configured).
                isValid = Validator.ValidateLicenseAtStartup(licenseBinding, activationNeeded, errorMessage)
                If Not isValid Then
                    ' Indicate that the application is running in restricted mode or as an evaluation instance only.
                    Registry.SetValue(settingsKeyPath, "LicenseType", 0)
                    System.Environment.Exit(0)
                End If
                ' Check the feature and take the appropriate action (e.g. disable functionality).
                If Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 1) Then
                    Registry.SetValue(settingsKeyPath, "LicenseType", 1)
                ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 2) Then
                    Registry.SetValue(settingsKeyPath, "LicenseType", 2)
                ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 4) Then
                    MarkTrialLicense()
                ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 8) Then
                    Registry.SetValue(settingsKeyPath, "LicenseType", 8)
                Else
                    Registry.SetValue(settingsKeyPath, "LicenseType", 0)
                End If
                Registry.SetValue(settingsKeyPath, "LastRunDay", Date.Today.ToShortDateString)
                System.Environment.Exit(0)
            End If
            Registry.SetValue(settingsKeyPath, "LastRunDay", Date.Today.ToShortDateString)
            System.Environment.Exit(0)
            Return
        End If
        Registry.SetValue(settingsKeyPath, "LicensedOK", 0)
        ' Validate license at startup.

        If LaunchActivationWizard() = 4 Then
            System.Environment.Exit(0)
        End If

        If licenseType = 1 Or licenseType = 4 Then
            ' For standalone systems, it is recommended to favor node-locked license keys because the MaxDaysOffline remains in effect even if the system date
            ' is reset to a prior date. This may not be the case for floating license keys if the problem of time tamper is not adequately addressed.
            Validator.QlmLicenseObject.MaxDaysOffline = 90
            If licenseType = 4 Then
                If Not MarkTrialLicense() Then
                    Validator.QlmLicenseObject.MaxDaysOffline = 0
                End If
            End If
        End If

        ' Check internet connectivity (for floating or on-premise license key) and license key expiration
        isValid = Validator.ValidateLicenseAtStartup(licenseBinding, activationNeeded, errorMessage)
        If Not isValid Then
            ' Indicate that the application is running in restricted mode or as an evaluation instance only.
            Registry.SetValue(settingsKeyPath, "LicenseType", 0)
            System.Environment.Exit(0)
        End If

        ' Check the feature and take the appropriate action (e.g. disable functionality).
        ' Retrieve the license key and lock code as saved by the StoreKeys function.
        Validator.QlmLicenseObject.ReadKeys(storedActivationKey, storedComputerKey)
        If Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 1) Then
            Registry.SetValue(settingsKeyPath, "LicenseType", 1)
        ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 2) Then
            Registry.SetValue(settingsKeyPath, "LicenseType", 2)
        ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 4) Then
            MarkTrialLicense()
        ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 8) Then
            Registry.SetValue(settingsKeyPath, "LicenseType", 8)
        Else
            Registry.SetValue(settingsKeyPath, "LicenseType", 0)
        End If
        System.Environment.Exit(0)
    End Sub
	
    ' Adapt the code below if you will be implementing your own user interface rather than leveraging
    ' the interface that is provided through the AppActivation wizard.
    Private Function LaunchActivationWizard() As Integer
        Dim msg As String = String.Empty
        Dim adminPath As String = CStr(Registry.GetValue(settingsKeyPath, "AdminPath", Nothing))
        If Validator.QlmLicenseObject.ValidateSettingsFile(settingsFile, msg) Then
            ' Launch the wizard in order to prompt for the product key to validate or to activate the instance if necessary.
            Dim strargs As String = String.Format("/T:2 /D:{0}", settingsFile)
			
            Validator.QlmLicenseObject.LaunchProcess(adminPath & "BrandInstallTool.exe", strargs, True, False)
            Return 0
        Else
            ' Please make sure that the ServerHostName, ServerPort and DistributionPath parameters are defined in the settings file (e.g. QLM.config).
            MessageBox.Show(Me, msg, appProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 4
        End If
    End Function

    Private Function ActivateFromKeyFile() As Boolean
        Dim keyFilePath As String = CStr(Registry.GetValue(settingsKeyPath, "AdminPath", Nothing))
        Dim storedKey As String = String.Empty
        Dim computerKey As String = String.Empty
        keyFilePath &= "vslm.dll"
		
        If Not File.Exists(keyFilePath) Then
            Return False
        Else
            Dim reader As New StreamReader(keyFilePath)
            Dim line As String = reader.ReadLine
            If String.IsNullOrEmpty(line) Then
                Return False
            Else
                Validator.QlmLicenseObject.ReadKeys(storedKey, computerKey)
                ' Validate floating, user, or online activation license key.
                If String.IsNullOrEmpty(storedKey) Then
                    ActivateLicenseKey(line)
                    Return True
                Else
                    If storedKey = line Then
                        Return True
                    Else
                        ActivateLicenseKey(line)
                        Return True

                    End If
                End If
            End If
        End If

    End Function
	
    Private Function ActivateLicenseKey(ByRef LicenseKey As String) As Boolean
        Dim licenseInfo As ILicenseInfo = New QlmLicenseLib.LicenseInfo
        Dim strError As String = String.Empty
        ' Validate floating, user, or online activation license key.
        Dim resultsXml As String = String.Empty
        Validator.QlmLicenseObject.ActivateLicense(String.Empty, LicenseKey, machineName, System.Environment.MachineName, String.Empty, String.Empty, resultsXml)

        If Validator.QlmLicenseObject.ParseResults(resultsXml, licenseInfo, strError) Then
            Validator.QlmLicenseObject.StoreKeys(LicenseKey, licenseInfo.ComputerKey)
            ' Process results (licenseInfo)
            If Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 1) Then
                Registry.SetValue(settingsKeyPath, "LicenseType", 1)
            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 2) Then
                Registry.SetValue(settingsKeyPath, "LicenseType", 2)
            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 4) Then
                Registry.SetValue(settingsKeyPath, "LicenseType", 4)
            ElseIf Validator.QlmLicenseObject.IsFeatureEnabledEx(0, 8) Then
                Registry.SetValue(settingsKeyPath, "LicenseType", 8)
            Else
                Registry.SetValue(settingsKeyPath, "LicenseType", 0)
            End If
        End If
        Return True
    End Function
	
    Private Function MarkTrialLicense() As Boolean
        Registry.SetValue(settingsKeyPath, "LicenseType", 4)
       
        Return True
    End Function
	
    Private Function ReadTrialDates() As String
        Dim tripleDes As Simple3Des = New Simple3Des("TRIAL_DATES_PASSWORD") ' Use appropriate password (must be the same used for generating the license key)
        Dim encrappname As String = CStr(Registry.GetValue(settingsKeyPath, "TrialDates", Nothing))
        Dim trialDates As String = tripleDes.DecryptData(encrappname)
        encrappname = Nothing
        Return trialDates
    End Function
	
    Private Function DaysSinceBaseDate(ByVal value As Date) As Integer
        Return value.Subtract(New Date(1951, 5, 31)).Days
    End Function
End Class
'   Wrapper class for the Triple-DES encryption algorithm (Strong encryption).
Public NotInheritable Class Simple3Des
    Private TripleDes As _
     New System.Security.Cryptography.TripleDESCryptoServiceProvider

    Private Function CreateHashBytes(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()
        Dim keyBytes As Byte()

        ' Convert the input string to a byte array.
        keyBytes = System.Text.Encoding.Unicode.GetBytes(key)
        ' Compute the hash value from the source.
        Dim hash As Byte() = sha1.ComputeHash(keyBytes)
        ReDim Preserve hash(length - 1)
        Return hash
    End Function
	
    Public Sub New(ByVal key As String)
        ' Initialize the crypto provider.
        TripleDes.Key = CreateHashBytes(key, TripleDes.KeySize \ 8)
        TripleDes.IV = CreateHashBytes("", TripleDes.BlockSize \ 8)
    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String

        Dim textBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(plaintext)
        Dim memoryStream As New System.IO.MemoryStream
        Dim cryptoStream As CryptoStream = _
          New CryptoStream(memoryStream, _
          TripleDes.CreateEncryptor(), _
          System.Security.Cryptography.CryptoStreamMode.Write)

        cryptoStream.Write(textBytes, 0, textBytes.Length)
        ' Don't forget to flush the buffer.
        cryptoStream.FlushFinalBlock()
        ' Convert back to string.
        Return System.Convert.ToBase64String(memoryStream.ToArray())
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        Dim textBytes As Byte() = System.Convert.FromBase64String(encryptedtext)
        Dim memoryStream As New System.IO.MemoryStream
        Dim cryptoStream As CryptoStream = _
          New CryptoStream(memoryStream, _
          TripleDes.CreateDecryptor(), _
          System.Security.Cryptography.CryptoStreamMode.Write)

        cryptoStream.Write(textBytes, 0, textBytes.Length)
        ' Don't forget to flush the buffer.
        cryptoStream.FlushFinalBlock()
        ' Convert back to string.
        Return System.Text.Encoding.Unicode.GetString(memoryStream.ToArray())
    End Function
End Class
