Namespace My
    ''' <summary>
    ''' My.Settings の既定インスタンス (MySettings.Default) を Settings として渡すモジュール
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.Game.My.MySettings
            Get
                Return Global.Game.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
