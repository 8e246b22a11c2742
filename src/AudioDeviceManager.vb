Imports NAudio.CoreAudioApi

Public Class AudioDeviceManager
    ''' <summary>
    ''' Replaced on each LoadPlaybackDevices call. Its order matches the combo box items, so a combo
    ''' index is also an index into this list.
    ''' </summary>
    Private devices As New List(Of MMDevice)

    Public Sub LoadPlaybackDevices(comboBox As ComboBox)
        devices = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList()
        comboBox.Items.Clear()
        For Each device In devices
            comboBox.Items.Add(device.FriendlyName)
        Next
    End Sub

    Public Function SelectDevice(comboBox As ComboBox, index As Integer) As Boolean
        If index < 0 OrElse index >= comboBox.Items.Count Then Return False
        comboBox.SelectedIndex = index
        Return True
    End Function

    Public Function GetSelectedDeviceIndex(comboBox As ComboBox) As Integer
        Return comboBox.SelectedIndex
    End Function

    Public Function GetDevice(index As Integer) As MMDevice
        ' An index past the end gives Nothing. Given to AudioPlayer.SetDevice, that makes Play
        ' fall back to the default render endpoint.
        If index >= devices.Count Then Return Nothing
        Return devices(index)
    End Function
End Class
