' Stand-in for the sound device, which these machines lack: it keeps what was asked to play and
' plays nothing.
Public Module SoundMod
    Public LastWave As String = ""
    Public BackgroundWave As String = ""

    Public Sub PlayAWave(ByVal path As String, ByRef tEditObj As EditClass, Optional ByVal tloop As Boolean = False, Optional ByVal tchannel As Integer = 0)
        If tEditObj.SoundOn Then LastWave = path
    End Sub

    Public Sub PlayEventBackground(ByVal path As String, ByRef tEditObj As EditClass)
        BackgroundWave = path
    End Sub

    Public Sub STopEventWave()
        BackgroundWave = ""
    End Sub
End Module
