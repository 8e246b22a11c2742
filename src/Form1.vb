' Plays a randomly chosen WAV clip from the Preflight, Cruise or Approach subfolders as a flight
' progresses, using simulator data read through FSUIPC and the destination taken from the user's
' latest SimBrief flight plan. Settings come from Sound.ini when the form is built. Load checks
' the SimBrief user, sets the volume, selects the audio device and fetches the destination.
' TimerConnection retries opening FSUIPC until it succeeds and then hands over to TimerSpeach. On
' each tick, TimerSpeach fires each phase sound once and returns to TimerConnection on any
' exception.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports FSUIPC
Imports NAudio
Imports NAudio.CoreAudioApi
Public Class Form1

    Private ReadOnly _random As New Random()

    Public Inipfad As String = My.Application.Info.DirectoryPath & "\Sound.ini"
    Public ini As New INIDatei(Inipfad)

    Dim AudioDevice As Integer = 0
    ''' <summary>
    ''' Val turns an empty or non-numeric ini entry into 0. Load clamps the value later, so
    ''' out-of-range numbers are tolerated here.
    ''' </summary>
    Dim AudioVolume As Integer = Val(ini.WertLesen("Config", "SoundVolume", "", 1024))
    Public MyIntervall As Integer = Val(ini.WertLesen("Config", "Intervall", "", 1024))
    ''' <summary>
    ''' The ini value is in minutes and is converted to milliseconds. For example, 5 gives 300000
    ''' ms.
    ''' </summary>
    Public SpeechTimer As Integer = 60000 * Val(ini.WertLesen("Config", "SpeechTimer", "", 1024))
    Dim SimbriefUser As String = ini.WertLesen("Config", "SimbriefUser", "", 1024)
    ''' <summary>
    ''' SchreibeLog writes nothing while this is 0.
    ''' </summary>
    Public logging As Integer = Val(ini.WertLesen("Config", "logging", "", 1024))

    Dim Headline = "Cabin Sound V1.1"
    Private ReadOnly audioPlayer As New AudioPlayer()
    Private ReadOnly deviceManager As New AudioDeviceManager()
    Dim selectedFile As String = ""
    ''' <summary>
    ''' Both position offsets share the "LatLonPoint" group, so TimerSpeach can refresh them alone
    ''' before the general Process call.
    ''' </summary>
    Dim playerLon As New Offset(Of FsLongitude)("LatLonPoint", &H568, 8)
    Dim playerLat As New Offset(Of FsLatitude)("LatLonPoint", &H560, 8)
    Dim IsOnGround As New Offset(Of UShort)(&H366) '0x0366
    Dim FlightPhase As New Offset(Of Byte)(&H73C0) '0x73C0
    Dim onBackLight As New Offset(Of UShort)(&H739A) 'Cabin Light
    Dim simState As New Offset(Of UShort)(&H3364)


    Dim AirportLat As String = ""
    Dim AirportLon As String = ""
    Dim URL As String = ""
    Public SequenzeID As String = ""
    ''' <summary>
    ''' A value of 0.0 means it has not been set yet. The first tick stores half of the distance to
    ''' the destination, and this becomes the threshold for the Cruise sound.
    ''' </summary>
    Dim FirstDistance As Double = 0.0
    ''' <summary>
    ''' The three phase flags are only ever set to True, so each phase sound plays at most once
    ''' while the form runs.
    ''' </summary>
    Dim Gate As Boolean = False
    Dim Cruise As Boolean = False
    Dim Approach As Boolean = False


    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a user the plan cannot be fetched, so the form closes and the rest of setup is
        ' skipped.
        If SimbriefUser = "" Then
            MessageBox.Show("Simbrief User not set. Please set your Simbrief User in the Sound.ini file.", "Simbrief", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        Me.Text = Headline

        'Setup of the Volume
        TrkVolume.Minimum = 0
        TrkVolume.Maximum = 100

        ' TrackBar.Value throws outside Minimum to Maximum, so the stored value is clamped first.
        If AudioVolume < TrkVolume.Minimum Then AudioVolume = TrkVolume.Minimum
        If AudioVolume > TrkVolume.Maximum Then AudioVolume = TrkVolume.Maximum

        TrkVolume.Value = AudioVolume

        ' Maps the 0 to 100 slider onto a 0.0 to 1.0 gain, so 75 becomes 0.75.
        audioPlayer.Volume = AudioVolume / 100.0F

        Me.WindowState = FormWindowState.Minimized

        ' TimerSpeach polls every 6 minutes until the gate sound switches it to SpeechTimer.
        TimerSpeach.Interval = 360000

        ' The log is deleted at startup, so it only covers the current session.
        If File.Exists(My.Application.Info.DirectoryPath & "\atcSound.log") Then File.Delete(My.Application.Info.DirectoryPath & "\atcSound.log")
        SchreibeLog("ATC Sound geladen")

        AudioDevice = Val(ini.WertLesen("Config", "SoundDevice", "", 1024))

        deviceManager.LoadPlaybackDevices(cboAudioDevice)

        ' An unknown stored index only produces a warning, and startup carries on.
        If Not deviceManager.SelectDevice(cboAudioDevice, AudioDevice) Then
            MessageBox.Show(String.Format("Das Audiogerät {0} wurde nicht gefunden.", AudioDevice), "Audio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            SchreibeLog("Soundkarte aktiviert: " & AudioDevice)
        End If
        ReadSimbrief()
    End Sub


    Private Sub cboAudioDevice_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboAudioDevice.SelectedIndexChanged
        Dim selectedIndex As Integer = deviceManager.GetSelectedDeviceIndex(cboAudioDevice)
        ' A negative index means no entry is selected.
        If selectedIndex < 0 Then Return

        ' FormClosing saves this index back to the ini.
        AudioDevice = selectedIndex

        Dim device As MMDevice = deviceManager.GetDevice(selectedIndex)
        If device Is Nothing Then Return

        Try
            audioPlayer.SetDevice(device)
        Catch ex As Exception
            MessageBox.Show("Das Audiogerät konnte nicht ausgewählt werden." & Environment.NewLine & Environment.NewLine & ex.Message, "Audio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub TrkVolume_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrkVolume.Scroll
        AudioVolume = TrkVolume.Value
        audioPlayer.Volume = AudioVolume / 100.0F
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only the device and the volume are written back. The other settings stay as edited in
        ' the file.
        ini.WertSchreiben("Config", "SoundDevice", AudioDevice)
        ini.WertSchreiben("Config", "SoundVolume", AudioVolume)
        audioPlayer.Dispose()
    End Sub


    Private Sub TimerConnection_Tick(sender As Object, e As EventArgs) Handles TimerConnection.Tick
        Try
            ' Open throws while the simulator cannot be reached, so the label shows disconnected
            ' and the next tick tries again.
            FSUIPCConnection.Open()
            Label1.Text = "FSUIPC: connected."
        Catch
            Label1.Text = "FSUIPC: disconnected."
        End Try

        ' Once connected, this timer stops itself and TimerSpeach takes over.
        If FSUIPCConnection.IsOpen Then
            FSUIPCConnection.Process()
            TimerConnection.Stop()
            TimerSpeach.Start()
        End If
    End Sub


    Private Sub TimerSpeach_Tick(sender As Object, e As EventArgs) Handles TimerSpeach.Tick
        Try
            FSUIPCConnection.Process("LatLonPoint")
            Dim PlayerPosition As New FsLatLonPoint(playerLat.Value, playerLon.Value)
            ' If SimBrief supplied no destination, Val("") gives 0, and the distance is measured
            ' to latitude 0, longitude 0.
            Dim DestinationPosition As New FsLatLonPoint(Val(AirportLat), Val(AirportLon))

            ' Distanz zum Zielflughafen in nautischen Meilen
            Dim DistanceNM As Double = PlayerPosition.DistanceFromInNauticalMiles(DestinationPosition)
            ' For example, if the first tick is 800 NM out, the Cruise threshold becomes 400 NM.
            If FirstDistance = 0.0 Then FirstDistance = DistanceNM / 2.0

            ' This refreshes the ground, phase, light and state offsets used by the checks below.
            FSUIPCConnection.Process()

            If IsOnGround.Value = 1 And FlightPhase.Value = 1 And simState.Value = 0 And Not Gate Then
                ' The gate sound needs the cabin light offset to read 1 or 9. Any other value
                ' postpones it to a later tick.
                If onBackLight.Value = 1 Or onBackLight.Value = 9 Then
                    Dim soundFile As String = ZufallsWav(My.Application.Info.DirectoryPath & "\Preflight")
                    audioPlayer.Play(soundFile)
                    Gate = True
                    SchreibeLog("Flightphase Gate")
                    SchreibeLog("Sound: " & soundFile)
                    ' After the gate sound, polling switches to the configured SpeechTimer
                    ' interval.
                    TimerSpeach.Interval = SpeechTimer
                End If
            End If

            ' The Cruise sound plays once the flight phase offset reads 4 and the aircraft is at
            ' or within half of its first measured distance.
            If FlightPhase.Value = 4 And DistanceNM <= FirstDistance And Not Cruise Then
                Dim soundFile As String = ZufallsWav(My.Application.Info.DirectoryPath & "\Cruise")
                audioPlayer.Play(soundFile)
                Cruise = True
                SchreibeLog("Flightphase Cruise")
                SchreibeLog("Sound: " & soundFile)
            End If

            ' The Approach sound needs phase value 6 and less than 20 NM to the destination.
            If FlightPhase.Value = 6 And DistanceNM < 20 And Not Approach Then
                Dim soundFile As String = ZufallsWav(My.Application.Info.DirectoryPath & "\Approach")
                audioPlayer.Play(soundFile)
                Approach = True
                SchreibeLog("Flightphase Approach")
                SchreibeLog("Sound: " & soundFile)
            End If
        Catch ex As Exception
            ' Any failure is treated as a lost connection, and control returns to the retry loop.
            TimerConnection.Start()
            TimerSpeach.Stop()
            Label1.Text = "FSUIPC: disconnected."
        End Try
    End Sub


    Private Sub ReadSimbrief()
        ' This local URL shadows the form field of the same name.
        Dim URL = "http://www.simbrief.com/api/xml.fetcher.php?username=" & SimbriefUser

        Dim doc As XDocument
        Try
            doc = XDocument.Load(URL)
        Catch ex As Exception
            MsgBox("SimBrief Alias or flight not found." & vbCrLf & "Please check your settings or create a flightplan in SimBrief. URL: " & URL, MsgBoxStyle.Information)
            Exit Sub
        End Try

        ' If the element is missing, Value is Nothing. VB compares Nothing equal to "", so a
        ' missing element also ends here.
        Dim userId As String = doc.<OFP>.<params>.<user_id>.Value
        If userId = "" Then
            MsgBox("No Simbrief Flightplan found.", MsgBoxStyle.Information)
            Exit Sub

        End If

        ' The destination is only replaced when the plan's sequence id changes. SequenzeID starts
        ' as "", so the first successful read always stores it.
        If SequenzeID <> doc.<OFP>.<params>.<sequence_id>.Value Then
            SequenzeID = doc.<OFP>.<params>.<sequence_id>.Value
            AirportLat = doc.<OFP>.<destination>.<pos_lat>.Value
            AirportLon = doc.<OFP>.<destination>.<pos_long>.Value

        End If
        SchreibeLog("Simbrief gelesen")
    End Sub

    ''' <summary>
    ''' Returns "" when the folder is missing or has no WAV files. Otherwise it returns one full
    ''' path chosen at random.
    ''' </summary>
    Private Function ZufallsWav(ordner As String) As String
        If Not Directory.Exists(ordner) Then
            Return "" ' Kein Fehler, aber kein Sound
        End If

        Dim wavDateien As String() = Directory.GetFiles(ordner, "*.wav")

        If wavDateien.Length = 0 Then
            Return "" ' Keine wav-Dateien gefunden
        End If

        ' Next(n) returns a value from 0 to n-1. With 3 files, the index is 0, 1 or 2.
        Dim zufallsIndex As Integer = _random.Next(wavDateien.Length)
        Return wavDateien(zufallsIndex)
    End Function

    Public Sub SchreibeLog(logText As String)
        If logging = 0 Then Exit Sub
        Dim dateipfad As String = My.Application.Info.DirectoryPath & "\atcSound.log"
        ' Example line: "05.03.2024 14:07:09 - Simbrief gelesen".
        Dim zeile As String = $"{Date.Now:dd.MM.yyyy HH:mm:ss} - {logText}"

        File.AppendAllText(dateipfad, zeile & Environment.NewLine)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Plays a random Cruise clip on demand without setting the Cruise flag.
        audioPlayer.Play(ZufallsWav(My.Application.Info.DirectoryPath & "\Cruise"))
    End Sub
End Class
