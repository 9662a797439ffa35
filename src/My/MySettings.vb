Namespace My

  ''' <summary>The application's own settings class that My.Settings returns.</summary>
  Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the single instance so its settings can be read and written from several
    ''' threads; every Default call returns this same wrapped object.
    ''' </summary>
    Private Shared ReadOnly defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
      Get
        Return defaultInstance
      End Get
    End Property

  End Class

End Namespace
