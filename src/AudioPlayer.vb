Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Public Class AudioPlayer
    Implements IDisposable

    ''' <summary>
    ''' Kept apart from volumeProvider so that a volume set before the first Play, or between plays,
    ''' is applied when Play builds the next chain.
    ''' </summary>
    Private _volume As Single = 1.0F
    Private device As MMDevice
    Private reader As WaveFileReader
    Private volumeProvider As VolumeSampleProvider
    Private output As WasapiOut

    Public Property Volume As Single
        Get
            Return _volume
        End Get
        Set(value As Single)
            _volume = value
            If volumeProvider IsNot Nothing Then volumeProvider.Volume = value
        End Set
    End Property

    Public Sub SetDevice(device As MMDevice)
        Me.device = device
    End Sub

    Public Sub Play(path As String)
        If path = "" Then Return
        ' Disposing first frees any sound still playing, so each Play replaces the previous one.
        ' An empty path returns above without touching it.
        Dispose()
        reader = New WaveFileReader(path)
        ' The provider scales each sample by Volume: a 0.5 sample at Volume 0.5 comes out as 0.25.
        volumeProvider = New VolumeSampleProvider(reader.ToSampleProvider()) With {.Volume = _volume}
        output = New WasapiOut(If(device, New MMDeviceEnumerator().GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)), AudioClientShareMode.Shared, True, 200)
        output.Init(volumeProvider.ToWaveProvider())
        output.Play()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        output?.Dispose()
        reader?.Dispose()
    End Sub
End Class
