Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports Telvolia.SeltaVia.App.Core.Model
Imports log4net
Imports DalnoFen.Interfaces
Public Class SettingsService
    Private Shared _logger As ILog = LogManager.GetLogger(GetType(SettingsService))

    Public Shared ReadOnly Property RegistryName() As String
        Get
            Return "HKEY_CURRENT_USER\Software\Telvolia Center\PellaNia\"
        End Get
    End Property

    Public Shared ReadOnly Property ServerRegistryName() As String
        Get
            Return "HKEY_LOCAL_MACHINE\Software\Telvolia Center\PellaNia\"
        End Get
    End Property

    ''' <summary>
    ''' Saves the settings as one string value named "Settings" under the per-user key made by
    ''' appending app to RegistryName. The password is encrypted only while the XML is produced, so
    ''' the stored text never carries it in plain form.
    ''' </summary>
    Public Shared Sub SaveSettings(settings As Settings, app As String)

        Dim plainPassword As String = settings.Password
        If Not String.IsNullOrWhiteSpace(settings.Password) Then
            settings.Password = EncryptionService.Encrypt(settings.Password, "")
        End If

        Dim serialized As String = Nothing
        Try
            serialized = XmlService.XMLSerialize(settings)
        Finally
            ' The Finally puts the plain password back on the caller's object, so the caller sees
            ' it unchanged even when serialization throws.
            settings.Password = plainPassword
        End Try

        My.Computer.Registry.SetValue(RegistryName & app, "Settings", serialized,
                                      Microsoft.Win32.RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Returns a new default Settings when nothing is stored or when deserialization throws. If
    ''' only decryption throws, the deserialized object is returned with its password still in
    ''' stored form. Either error is logged.
    ''' </summary>
    Public Shared Function LoadSettings(app As String) As Settings
        Dim returnValue As New Settings
        ' Registry.GetValue returns the String.Empty default when the value is absent, and Nothing
        ' when the key is absent. The blank check below covers both.
        Dim settingsSerialized As String = CStr(
            My.Computer.Registry.GetValue(RegistryName & app, "Settings", String.Empty))

        If Not String.IsNullOrWhiteSpace(settingsSerialized) Then
            Try
                returnValue = CType(XmlService.XMLDeSerialize(Of Settings)(settingsSerialized), Settings)

                If Not String.IsNullOrWhiteSpace(returnValue.Password) Then
                    returnValue.Password = EncryptionService.Decrypt(returnValue.Password, "")
                End If

            Catch ex As Exception
                _logger.Error("Failed to load settings for " & app, ex)
            End Try
        End If

        Return returnValue
    End Function
End Class
