Imports System.Configuration

Namespace My
  Partial Friend NotInheritable Class MySettings
    Inherits ApplicationSettingsBase

    Public Shared ReadOnly [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

    <ApplicationScopedSetting(), DefaultSettingValue("Data Source=.;Initial Catalog=Detail;Integrated Security=True")> _
    Public ReadOnly Property DetailConnectionString() As String
      Get
        Return CStr(Me("DetailConnectionString"))
      End Get
    End Property
  End Class
End Namespace
