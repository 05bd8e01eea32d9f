Imports QlmLicenseLib
Imports Xunit

''' <summary>
''' xUnit makes a new instance for each test and calls Dispose after it, so every test gets its own
''' vendor name, folder and registry tree.
''' </summary>
Public Class LicenseWizardTests
    Implements IDisposable
    Private Const Settings As String = "<settings><ServerHostName>localhost</ServerHostName><ServerPort>80</ServerPort><DistributionPath>Updates</DistributionPath></settings>"
    ''' <summary>
    ''' The "N" format gives 32 hex digits with no hyphens, so the name is safe in both a path and a
    ''' registry key.
    ''' </summary>
    Private ReadOnly vendor As String = "TeldeDexTest" & Guid.NewGuid.ToString("N")
    Private ReadOnly programFolder As String = Path.Combine(Path.GetTempPath, vendor)
    ''' <summary>
    ''' These are the same three parts that RunProgram writes, separated by pipes, to the config
    ''' ini, so ReadValue looks where the program keeps its settings.
    ''' </summary>
    Private ReadOnly settingsKey As String = "Software\" & vendor & "\DORLETOR\Settings"

    ' Gives the form's validator to a test: the form is never shown, so its Load handler does not end the test run.
    Private Class WizardProbe
        Inherits DORLETOR_LicenseWizard
        Public ReadOnly Property LicenseValidator As QLM.LicenseValidator
            Get
                Return Validator
            End Get
        End Property
    End Class

    ' Starts the built program from a folder of its own, as the README does, with its own vendor in the registry.
    Private Function RunProgram(ByVal settingsText As String, ByVal values As Dictionary(Of String, Object), Optional ByVal pressOk As Boolean = False) As String
        ' Compiled files are copied from the test assembly's own output folder.
        Dim buildFolder As String = Path.GetDirectoryName(GetType(DORLETOR_LicenseWizard).Assembly.Location)
        Directory.CreateDirectory(Path.Combine(programFolder, "DORLETOR", "Settings"))
        ' LaunchProcess joins relative program paths to the base directory, so the wizard
        ' executable must sit beside the program.
        For Each name As String In {"TeldeDex.exe", "QlmLicenseLib.dll", "BrandInstallTool.exe"}
            File.Copy(Path.Combine(buildFolder, name), Path.Combine(programFolder, name))
        Next
        File.WriteAllText(Path.Combine(programFolder, "DORLETORConfig.ini"), vendor & "|DORLETOR|Settings")
        File.WriteAllText(Path.Combine(programFolder, "DORLETOR", "Settings", "QLM.config"), settingsText)
        ' Values are preset before start, and Flush writes them before the process reads them.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(settingsKey)
            For Each value In values
                key.SetValue(value.Key, value.Value)
            Next
            key.Flush()
        End Using
        Dim info As New ProcessStartInfo("mono", "TeldeDex.exe")
        info.WorkingDirectory = programFolder
        ' With MONO_IOMAP set to all, Mono matches paths without regard to case or backslashes.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.UseShellExecute = False
        ' The wizard runs without shell execute and shares this redirected output, so the
        ' arguments it prints appear in the returned text.
        info.RedirectStandardOutput = True
        Using program As Process = Process.Start(info)
            ' timeout caps the wait at 60 seconds. xdotool waits for a window with exactly that
            ' title and sends Return to dismiss it, letting the program exit.
            If pressOk Then Process.Start("timeout", "60 xdotool search --sync --name ^DORLETOR$ key --window %1 Return").WaitForExit()
            Assert.True(program.WaitForExit(60000))
            Assert.Equal(0, program.ExitCode)
            Return program.StandardOutput.ReadToEnd
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' False keeps a missing tree from throwing.
        Registry.CurrentUser.DeleteSubKeyTree("Software\" & vendor, False)
        If Directory.Exists(programFolder) Then Directory.Delete(programFolder, True)
    End Sub

    Private Function ReadValue(ByVal name As String) As Object
        ' Returns Nothing both when the key is absent and when the value is absent, which the Null
        ' assertions rely on.
        Return Registry.GetValue("HKEY_CURRENT_USER\" & settingsKey, name, Nothing)
    End Function

    <Fact>
    Public Sub StartFindsTheSettingsFileAndTheValidatorAsksForActivation()
        Dim needsActivation As Boolean
        Dim errorMessage As String = String.Empty
        Using wizard As New WizardProbe
            ' No key is stored in the library's registry store, so the validator stops at the key
            ' check and asks for activation.
            Assert.False(wizard.LicenseValidator.ValidateLicenseAtStartup(ELicenseBinding.None, needsActivation, errorMessage))
        End Using
        Assert.True(needsActivation, errorMessage)
    End Sub

    <Fact>
    Public Sub StartupCheckLaunchesTheWizardAndEndsUnlicensed()
        Dim output As String = RunProgram(Settings, New Dictionary(Of String, Object) From {{"LicenseType", 4}})
        ' The argument text that the wizard printed is matched literally, mixed separators
        ' included.
        Assert.Contains("/T:2 /D:" & programFolder & "/DORLETOR\Settings\QLM.config", output)
        Assert.Equal(0, ReadValue("LicenseType"))
        ' Compared as a short date string, so the expected text follows the current culture.
        Assert.Equal(Today.AddDays(-1).ToShortDateString, ReadValue("LastRunDay"))
        Assert.Null(ReadValue("LicensedOK"))
    End Sub

    <Fact>
    Public Sub RelicensingResetsLicensedOKAndKeepsLastRunDay()
        ' A fixed day shows that relicensing leaves LastRunDay alone.
        Dim lastRunDay As String = New Date(2026, 1, 2).ToShortDateString
        Dim output As String = RunProgram(Settings, New Dictionary(Of String, Object) From {{"LicensedOK", 1}, {"LicenseType", 1}, {"LastRunDay", lastRunDay}})
        Assert.Contains("/T:2 /D:", output)
        Assert.Equal(0, ReadValue("LicensedOK"))
        Assert.Equal(0, ReadValue("LicenseType"))
        Assert.Equal(lastRunDay, ReadValue("LastRunDay"))
    End Sub

    <Fact>
    Public Sub IncompleteSettingsFileShowsTheErrorAndLeavesLicenseType()
        ' Dropping ServerPort makes ValidateSettingsFile report it, the error dialog is dismissed
        ' by pressing OK, and the wizard never starts.
        Dim output As String = RunProgram(Settings.Replace("<ServerPort>80</ServerPort>", ""), New Dictionary(Of String, Object) From {{"LicenseType", 2}}, True)
        Assert.DoesNotContain("/T:2", output)
        Assert.Equal(2, ReadValue("LicenseType"))
    End Sub

    <Fact>
    Public Sub ValidatorRefusesAMissingSettingsFileAndAStoredKey()
        Dim needsActivation As Boolean
        Dim errorMessage As String = String.Empty
        Dim missing As String = Path.Combine(programFolder, "QLM.config")
        ' The missing file makes ReadAllText throw an IOException, so the message names the path
        ' and needsActivation stays False.
        Assert.False(New QLM.LicenseValidator(missing).ValidateLicenseAtStartup(ELicenseBinding.None, needsActivation, errorMessage))
        Assert.False(needsActivation)
        Assert.Contains(missing, errorMessage)
        Directory.CreateDirectory(programFolder)
        File.WriteAllText(missing, Settings)
        Dim validator As New QLM.LicenseValidator(missing)
        ' With a key stored, the server's refusal, which quotes the key, becomes the error
        ' message.
        validator.QlmLicenseObject.StoreKeys("TEST-KEY", String.Empty)
        Try
            Assert.False(validator.ValidateLicenseAtStartup(ELicenseBinding.None, needsActivation, errorMessage))
        Finally
            ' The library's key store is removed even when an assertion fails, so other tests find
            ' no stored key.
            Registry.CurrentUser.DeleteSubKeyTree("Software\QlmLicenseLib")
        End Try
        Assert.False(needsActivation)
        Assert.Contains("TEST-KEY", errorMessage)
    End Sub

    <Fact>
    Public Sub Simple3DesDecryptsOnlyWithTheSamePassword()
        Dim encrypted As String = New Simple3Des("password").EncryptData("2026-12-16")
        Dim wrong As String = Nothing
        Assert.Equal("2026-12-16", New Simple3Des("password").DecryptData(encrypted))
        Try
            ' A wrong password either throws, leaving wrong as Nothing, or yields other text. Both
            ' cases pass the final check.
            wrong = New Simple3Des("other").DecryptData(encrypted)
        Catch ex As CryptographicException
        End Try
        Assert.NotEqual("2026-12-16", wrong)
    End Sub
End Class
