''' <summary>
''' My.Settings の既定インスタンス (AppSettings.Default) を Settings として渡すモジュール
''' </summary>
<Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
Friend Module SettingsHolder
    Friend ReadOnly Property Settings() As Global.Hosting.AppSettings
        Get
            Return Global.Hosting.AppSettings.Default
        End Get
    End Property
End Module
