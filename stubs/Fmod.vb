' Stand-in for FMOD, the native sound library that the program's own sound manager
' (ConfigData, src/ConfigData.vb) and its loader (EmptyBase.FmodSoundInstall, src/Game.vb) drive.
' FMOD and the sound files can't be had here: this silent stand-in keeps the registered sounds,
' the volumes and what is playing, and makes no sound.
Module Fmod
    Public Initialized As Boolean
    ''' <summary>Registered sounds: name -> True for a looping stream (BGM), False for an effect.</summary>
    Public ReadOnly Sounds As New Dictionary(Of String, Boolean)
    Public MusicVolume As Single = 1.0F
    Public EffectVolume As Single = 1.0F
    Public MusicPlaying As String = ""
    Public LastEffect As String = ""

    Public Sub Init()
        Initialized = True
    End Sub

    Public Sub CreateSound(ByVal name As String, ByVal looped As Boolean)
        Sounds(name) = looped
    End Sub

    ''' <summary>Starts a stream in place of the one playing; an unregistered name plays nothing.</summary>
    Public Sub PlayMusic(ByVal name As String)
        If Sounds.ContainsKey(name) Then MusicPlaying = name
    End Sub

    Public Sub StopMusic()
        MusicPlaying = ""
    End Sub

    Public Sub PlayEffect(ByVal name As String)
        If Sounds.ContainsKey(name) Then LastEffect = name
    End Sub
End Module
