' Stand-in for NAudio.Wasapi, whose Windows sound devices can't be had here, with only what
' CabinSpeech calls. It lists two playback endpoints, and its WasapiOut renders what it plays into
' a WAV file named after the endpoint in the temp folder.
Imports System.IO
Imports NAudio.CoreAudioApi

Namespace NAudio.CoreAudioApi
    Public Enum DataFlow
        Render
    End Enum

    Public Enum DeviceState
        Active
    End Enum

    Public Enum Role
        Multimedia
    End Enum

    Public Enum AudioClientShareMode
        [Shared]
    End Enum

    Public Class MMDevice
        Public ReadOnly Property FriendlyName As String

        Friend Sub New(friendlyName As String)
            Me.FriendlyName = friendlyName
        End Sub
    End Class

    Public Class MMDeviceEnumerator
        Private Shared ReadOnly devices As MMDevice() = {New MMDevice("Speakers"), New MMDevice("Headphones")}

        Public Function EnumerateAudioEndPoints(dataFlow As DataFlow, stateMask As DeviceState) As MMDevice()
            Return devices
        End Function

        Public Function GetDefaultAudioEndpoint(dataFlow As DataFlow, role As Role) As MMDevice
            Return devices(0)
        End Function
    End Class
End Namespace

Namespace NAudio.Wave
    Public Class WasapiOut
        Private ReadOnly device As MMDevice
        Private waveProvider As IWaveProvider

        Public Sub New(device As MMDevice, shareMode As AudioClientShareMode, useEventSync As Boolean, latency As Integer)
            Me.device = device
        End Sub

        Public Sub Init(waveProvider As IWaveProvider)
            Me.waveProvider = waveProvider
        End Sub

        Public Sub Play()
            WaveFileWriter.CreateWaveFile(Path.Combine(Path.GetTempPath(), device.FriendlyName & ".wav"), waveProvider)
        End Sub

        Public Sub Dispose()
        End Sub
    End Class
End Namespace
