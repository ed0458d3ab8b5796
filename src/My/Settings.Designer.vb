Namespace My

    ''' <summary>
    ''' The application-scoped settings the service reads, from the applicationSettings section of
    ''' app.config.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property TimeFrequency() As String
            Get
                Return CType(Me("TimeFrequency"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property ConnStr() As String
            Get
                Return CType(Me("ConnStr"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property GMDealerSelection() As String
            Get
                Return CType(Me("GMDealerSelection"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property GMDealerSelectionTimeMinutes() As String
            Get
                Return CType(Me("GMDealerSelectionTimeMinutes"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property PassPhrase() As String
            Get
                Return CType(Me("PassPhrase"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SaltValue() As String
            Get
                Return CType(Me("SaltValue"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property HashAlgorithm() As String
            Get
                Return CType(Me("HashAlgorithm"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property PasswordIterations() As String
            Get
                Return CType(Me("PasswordIterations"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property InitVector() As String
            Get
                Return CType(Me("InitVector"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property KeySize() As String
            Get
                Return CType(Me("KeySize"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property ServerId() As String
            Get
                Return CType(Me("ServerId"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property CopyToRepository() As String
            Get
                Return CType(Me("CopyToRepository"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property EmailServer() As String
            Get
                Return CType(Me("EmailServer"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property UnsubscribeServer() As String
            Get
                Return CType(Me("UnsubscribeServer"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property BBOUnsubscribeServer() As String
            Get
                Return CType(Me("BBOUnsubscribeServer"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property AppraisalMessenger_OfferManager_OfferManager() As String
            Get
                Return CType(Me("AppraisalMessenger_OfferManager_OfferManager"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.AppraisalMessenger.My.MySettings
            Get
                Return Global.AppraisalMessenger.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
