Imports QlmLicenseLib
Namespace QLM
    ' The program's own licence validation: the settings file, then the stored key, checked by the licence server.
    Public Class LicenseValidator
        Private settingsFile As String
        Public Property QlmLicenseObject As QlmLicense
        Public Property CustomData1 As String
        Public Property CustomData2 As String
        Public Property CustomData3 As String

        Public Sub New(ByVal settingsFile As String)
            Me.settingsFile = settingsFile
            QlmLicenseObject = New QlmLicense
        End Sub

        ''' <summary>
        ''' Returns True only when ParseResults accepts the server's response. needsActivation is
        ''' only ever set to True, when no key is stored, so otherwise the caller's own value comes
        ''' back unchanged. errorMessage is filled by whichever step fails.
        ''' </summary>
        Public Function ValidateLicenseAtStartup(ByVal licenseBinding As ELicenseBinding, ByRef needsActivation As Boolean, ByRef errorMessage As String) As Boolean
            Dim activationKey As String = String.Empty
            Dim computerKey As String = String.Empty
            Dim response As String = String.Empty
            ' The settings check comes first, so a missing or incomplete file returns False before
            ' any key is read and leaves needsActivation untouched.
            If Not QlmLicenseObject.ValidateSettingsFile(settingsFile, errorMessage) Then
                Return False
            End If
            QlmLicenseObject.ReadKeys(activationKey, computerKey)
            ' A null or empty key means nothing is stored, so activation is requested without
            ' asking the server.
            If String.IsNullOrEmpty(activationKey) Then
                needsActivation = True
                errorMessage = "No license key is stored on this computer."
                Return False
            End If
            QlmLicenseObject.ActivateLicense(String.Empty, activationKey, New QlmHardware().GetMachineName, Environment.MachineName, String.Empty, String.Empty, response)
            ' ParseResults returns False and sets errorMessage whenever the response has an error
            ' element.
            Return QlmLicenseObject.ParseResults(response, New LicenseInfo, errorMessage)
        End Function
    End Class
End Namespace
