''' <summary>
''' The program's sound manager (Painter.Config): the BGM and SE volumes (0-100) and playing by
''' name through the sound library (Fmod). It is built with Painter, before the sound library is
''' installed, and the title sliders set the volumes already then.
''' </summary>
Public Class ConfigData
    Private bgmGauge As Integer = 50
    Private seGauge As Integer = 50

    '* BGM音量
    Public Property SoundBgmGauge() As Integer
        Get
            Return bgmGauge
        End Get
        Set(ByVal value As Integer)
            bgmGauge = value
            Fmod.MusicVolume = value / 100.0F
        End Set
    End Property

    '* SE音量
    Public Property SoundSeGauge() As Integer
        Get
            Return seGauge
        End Get
        Set(ByVal value As Integer)
            seGauge = value
            Fmod.EffectVolume = value / 100.0F
        End Set
    End Property

    '* BGM開始(鳴っているBGMと入れ替える)
    Public Sub FmodSoundBgmStart(ByVal name As String)
        Fmod.PlayMusic(name)
    End Sub

    '* 名前で再生: BGMとして登録された名前(戦闘、探索)はBGMを切り替え、他は効果音
    Public Sub PlaySound(ByVal name As String)
        If Fmod.Sounds.ContainsKey(name) AndAlso Fmod.Sounds(name) Then
            FmodSoundBgmStart(name)
        Else
            Fmod.PlayEffect(name)
        End If
    End Sub

    '* タイトルへ戻る: BGMを止める
    Public Sub BeginTransition()
        Fmod.StopMusic()
    End Sub
End Class
