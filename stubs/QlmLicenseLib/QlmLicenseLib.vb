' Stand-in for the QLM licensing library (QlmLicenseLib), which no registry serves here: only the members that the
' program calls. Its licence server refuses every key, so no licence is ever valid and no feature is enabled.

Public Enum ELicenseBinding
    None = 0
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
    ' The stand-in's own store of the activation and computer keys.
    Private Const KeyStore As String = "HKEY_CURRENT_USER\Software\QlmLicenseLib"
    Public Property FavorMachineLevelLicenseKey As Boolean
    Public Property MaxDaysOffline As Integer

    Public Function ValidateSettingsFile(ByVal settingsFile As String, ByRef message As String) As Boolean
        Dim missing As String() = {"ServerHostName", "ServerPort", "DistributionPath"}
        Try
            Dim settings As XElement = XElement.Parse(File.ReadAllText(settingsFile))
            missing = missing.Where(Function(name) String.IsNullOrEmpty(CStr(settings.Element(name)))).ToArray
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is XmlException
            message = "The settings file " & settingsFile & " cannot be read: " & ex.Message
            Return False
        End Try
        If missing.Length = 0 Then Return True
        message = "The settings file " & settingsFile & " lacks " & String.Join(", ", missing) & "."
        Return False
    End Function

    ' Starts the program beside this one when its path is relative, and waits for it when asked.
    ' Mono splits the arguments as a shell does, so their backslashes are escaped to reach the program.
    Public Sub LaunchProcess(ByVal program As String, ByVal arguments As String, ByVal waitForExit As Boolean, ByVal hidden As Boolean)
        Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program), arguments.Replace("\", "\\"))
        info.UseShellExecute = False
        info.CreateNoWindow = hidden
        Using started As Process = Process.Start(info)
            If waitForExit Then started.WaitForExit()
        End Using
    End Sub

    Public Sub StoreKeys(ByVal activationKey As String, ByVal computerKey As String)
        Registry.SetValue(KeyStore, "ActivationKey", activationKey)
        Registry.SetValue(KeyStore, "ComputerKey", computerKey)
    End Sub

    Public Sub ReadKeys(ByRef activationKey As String, ByRef computerKey As String)
        activationKey = CStr(Registry.GetValue(KeyStore, "ActivationKey", String.Empty))
        computerKey = CStr(Registry.GetValue(KeyStore, "ComputerKey", String.Empty))
    End Sub

    ' The licence server stand-in: it refuses every key.
    Public Sub ActivateLicense(ByVal webServiceUrl As String, ByVal licenseKey As String, ByVal computerID As String, ByVal computerName As String, ByVal qlmVersion As String, ByVal userData As String, ByRef response As String)
        response = New XElement("result", New XElement("error", "The license server refused the license key " & licenseKey & " for " & computerID & ".")).ToString
    End Sub

    Public Function ParseResults(ByVal response As String, ByRef licenseInfo As ILicenseInfo, ByRef errorMessage As String) As Boolean
        Dim result As XElement = XElement.Parse(response)
        errorMessage = CStr(result.Element("error"))
        If errorMessage IsNot Nothing Then Return False
        licenseInfo.ComputerKey = CStr(result.Element("computerKey"))
        Return True
    End Function

    ' Answers from the features of a licence that the licence server accepted: it accepts none.
    Public Function IsFeatureEnabledEx(ByVal featureSet As Integer, ByVal feature As Integer) As Boolean
        Return False
    End Function
End Class
