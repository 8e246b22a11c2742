Imports System.IO
Imports System.Net
Imports System.Reflection
Imports CabinSpeech
Imports NAudio.Wave
Imports Xunit

' Each test starts Form1 as the program does, on the stand-ins in stubs/. The message boxes it shows
' are answered by a timer, and their texts are kept in messages.
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' All fixtures live next to the test assembly: the settings file, the log, the simulator file,
    ''' the phase sound folders and the plans served to the flight plan fetch.
    ''' </summary>
    Private Shared ReadOnly Folder As String = My.Application.Info.DirectoryPath
    Private Shared ReadOnly LogFile As String = Path.Combine(Folder, "atcSound.log")
    Private Shared ReadOnly Simulator As String = Path.Combine(Folder, "simulator.txt")
    Private ReadOnly messages As New List(Of String)
    Private ReadOnly forms As New List(Of Form1)
    ''' <summary>
    ''' Polls every 100 ms for message boxes so that none stays open and blocks a test.
    ''' </summary>
    Private ReadOnly answering As New Timer With {.Interval = 100}

    Shared Sub New()
        ' The plan server runs on a background thread for the whole test run, so it ends with the
        ' test process. Port 18089 must match the proxy set below.
        Dim server As New Threading.Thread(Sub() SimBrief.Program.Main({"18089", Path.Combine(Folder, "plans")})) With {.IsBackground = True}
        server.Start()
        ' Every WebRequest without its own proxy now goes to the local server, which answers
        ' according to the username in the URL.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:18089")
        ' FSUIPCConnection.Open treats the simulator as running only while this file exists, so
        ' each test starts without one.
        Environment.SetEnvironmentVariable("FSUIPC_SIM", Simulator)
        ' A plan that exists but has an empty user_id, for the "No Simbrief Flightplan found."
        ' case.
        File.WriteAllText(Path.Combine(Folder, "plans", "noid.xml"), "<OFP><params><user_id></user_id></params></OFP>")
    End Sub

    Public Sub New()
        ' Removes the previous test's log, simulator and rendered sounds, so a file's presence
        ' proves that this test made it.
        For Each leftover In {LogFile, Simulator, Path.Combine(Path.GetTempPath(), "Speakers.wav"), Path.Combine(Path.GetTempPath(), "Headphones.wav")}
            File.Delete(leftover)
        Next
        For Each phase In {"Preflight", "Cruise", "Approach"}
            Directory.CreateDirectory(Path.Combine(Folder, phase))
            ' Four float samples of 0.5, mono at 8000 Hz. Rendered reads those four back, so any
            ' change in level shows up as a scaled value.
            Using writer As New WaveFileWriter(Path.Combine(Folder, phase, "sound.wav"), WaveFormat.CreateIeeeFloatWaveFormat(8000, 1))
                writer.WriteSamples({0.5F, 0.5F, 0.5F, 0.5F}, 0, 4)
            End Using
        Next
        AddHandler answering.Tick, Sub()
                                       ' Any open form other than Form1 is taken for a message
                                       ' box. Its text is read from the non-public msgbox_text
                                       ' field before the box is closed.
                                       For Each box In Application.OpenForms.OfType(Of Form).Where(Function(f) Not TypeOf f Is Form1).ToList()
                                           messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                           box.Close()
                                       Next
                                   End Sub
        answering.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answering.Dispose()
        forms.ForEach(Sub(form) form.Close())
    End Sub

    Private Function Start(Optional settings As String = "") As Form1
        ' The given settings land right after [Config], ahead of the defaults, so INIDatei's
        ' first-match lookup finds them instead. SoundDevice=9 sits in [Other] and is not a Config
        ' setting.
        File.WriteAllText(Path.Combine(Folder, "Sound.ini"), "[Config]" & vbLf & settings & vbLf & "SoundVolume=150" & vbLf & "SpeechTimer=2" & vbLf & "SimbriefUser=pilot" & vbLf & "logging=1" & vbLf & "[Other]" & vbLf & "SoundDevice=9")
        Dim form As New Form1()
        forms.Add(form)
        Try
            form.Show()
        Catch ex As ObjectDisposedException
            ' Mono's Show throws when Load has closed the form.
        End Try
        Return form
    End Function

    Private Shared Sub Raise(control As Object, method As String)
        ' Calls the protected On... method, such as OnScroll or OnTick, to fire the event the way
        ' user input or a timer would.
        control.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    Private Shared Function LogText() As String
        Return If(File.Exists(LogFile), File.ReadAllText(LogFile), "")
    End Function

    ' Writes the simulator: on the ground at the gate in phase 1, else airborne, the given miles south of the destination.
    Private Shared Sub Fly(phase As Integer, miles As Double)
        ' Latitude moves one minute south of 50.033306 per mile and is encoded as FsLatitude
        ' decodes it: 160 miles gives about 47.37 degrees. Longitude stays fixed, encoded as a
        ' fraction of 360 scaled by 2^64.
        File.WriteAllLines(Simulator, {"0366 " & If(phase = 1, 1, 0), "73C0 " & phase, "739A 1", "3364 0",
                                       "0560 " & CLng((50.033306 - miles / 60) * 10001750 * 65536.0 * 65536 / 90), "0568 " & CLng(8.570456 / 360 * 2 ^ 64)})
    End Sub

    Private Shared Sub AssertLink(form As Form1, connected As Boolean)
        Assert.Equal(If(connected, "FSUIPC: connected.", "FSUIPC: disconnected."), form.Label1.Text)
        ' Connected means the connection timer has stopped and the speech timer is running;
        ' disconnected is the reverse.
        Assert.Equal(Not connected, form.TimerConnection.Enabled)
        Assert.Equal(connected, form.TimerSpeach.Enabled)
    End Sub

    Private Shared Function Rendered(device As String) As Single()
        Dim samples(3) As Single
        Using reader As New WaveFileReader(Path.Combine(Path.GetTempPath(), device & ".wav"))
            reader.ToSampleProvider().Read(samples, 0, 4)
        End Using
        Return samples
    End Function

    <Fact>
    Public Sub StartReadsTheSettingsAndClearsTheLog()
        File.WriteAllText(LogFile, "old run")
        Dim form = Start()
        Assert.Equal("Cabin Sound V1.1", form.Text)
        ' SoundVolume=150 is expected to show as 100 on the slider, and -5 as 0.
        Assert.Equal(100, form.TrkVolume.Value)
        Assert.DoesNotContain("old run", LogText())
        Assert.Contains("ATC Sound geladen", LogText())

        File.Delete(LogFile)
        Assert.Equal(0, Start("SoundVolume=-5" & vbLf & "logging=0").TrkVolume.Value)
        Assert.False(File.Exists(LogFile))
        Start("logging=")
        Assert.False(File.Exists(LogFile))
    End Sub

    <Fact>
    Public Sub SoundDeviceIsSelectedAndCanBeChanged()
        Dim form = Start("SoundDevice=1")
        Assert.Equal({"Speakers", "Headphones"}, form.cboAudioDevice.Items.Cast(Of String)())
        form.Button1.PerformClick()
        ' SoundDevice=1 picks the second device, and at full volume the 0.5 sample comes through
        ' unchanged.
        Assert.Equal(0.5F, Rendered("Headphones")(0))

        form.cboAudioDevice.SelectedIndex = 0
        form.Button1.PerformClick()
        Assert.Equal(0.5F, Rendered("Speakers")(0))

        File.Delete(LogFile)
        ' Index 5 is past the two devices, so one message is expected, and start-up still goes on
        ' to read the plan.
        Start("SoundDevice=5")
        Assert.Equal({"Das Audiogerät 5 wurde nicht gefunden."}, messages)
        Assert.Contains("Simbrief gelesen", LogText())
    End Sub

    <Fact>
    Public Sub VolumeSliderSetsTheLoudness()
        Dim form = Start()
        form.TrkVolume.Value = 50
        Raise(form.TrkVolume, "OnScroll")
        form.Button1.PerformClick()
        ' Half volume halves the 0.5 sample to 0.25.
        Assert.Equal(0.25F, Rendered("Speakers")(0))
    End Sub

    <Fact>
    Public Sub SoundTestPlaysACruiseSoundWhenThereIsOne()
        Directory.Delete(Path.Combine(Folder, "Cruise"), True)
        Start().Button1.PerformClick()
        ' With no Cruise sound, the test button plays nothing and shows no message.
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "Speakers.wav")))
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub FlightPlanIsRead()
        Start()
        Assert.Contains("Simbrief gelesen", LogText())
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub FlightPlanErrorsAreShown()
        Start("SimbriefUser=nobody")
        Start("SimbriefUser=noid")
        Dim form = Start("SimbriefUser=")
        ' One message per failed start, in start order, and the form is hidden after the last one.
        Assert.Equal(3, messages.Count)
        Assert.StartsWith("SimBrief Alias or flight not found.", messages(0))
        Assert.Equal("No Simbrief Flightplan found.", messages(1))
        Assert.StartsWith("Simbrief User not set.", messages(2))
        Assert.False(form.Visible)
        Assert.DoesNotContain("Simbrief gelesen", LogText())
    End Sub

    <Fact>
    Public Sub ConnectionLoopWaitsForTheSimulator()
        Dim form = Start()
        Raise(form.TimerConnection, "OnTick")
        AssertLink(form, False)

        Fly(1, 160)
        Raise(form.TimerConnection, "OnTick")
        AssertLink(form, True)
    End Sub

    <Fact>
    Public Sub EachFlightPhaseIsAnnouncedOnce()
        Dim form = Start()
        Fly(1, 160)
        Raise(form.TimerConnection, "OnTick")
        Raise(form.TimerSpeach, "OnTick")
        Raise(form.TimerSpeach, "OnTick")
        ' SpeechTimer=2 gives an interval of 120000 ms, which is two minutes.
        Assert.Equal(120000, form.TimerSpeach.Interval)
        ' Cruise is expected at 60 miles out but not at 100, and Approach at 10 but not at 30.
        Fly(4, 100)
        Raise(form.TimerSpeach, "OnTick")
        Assert.DoesNotContain("Cruise", LogText())
        Fly(4, 60)
        Raise(form.TimerSpeach, "OnTick")
        Fly(6, 30)
        Raise(form.TimerSpeach, "OnTick")
        Assert.DoesNotContain("Approach", LogText())
        Fly(6, 10)
        Raise(form.TimerSpeach, "OnTick")
        Raise(form.TimerSpeach, "OnTick")
        For Each phase In {"Gate", "Cruise", "Approach"}
            ' Repeated ticks in the same phase must not log a phase or its sound twice.
            Assert.Single(File.ReadAllLines(LogFile).Where(Function(line) line.EndsWith("Flightphase " & phase)))
        Next
        For Each sounds In {"Preflight", "Cruise", "Approach"}
            Assert.Single(File.ReadAllLines(LogFile).Where(Function(line) line.EndsWith(sounds & Path.DirectorySeparatorChar & "sound.wav")))
        Next

        File.Delete(Simulator)
        ' Without the simulator file, the next speech tick drops the link and starts the
        ' connection loop again.
        Raise(form.TimerSpeach, "OnTick")
        AssertLink(form, False)
    End Sub

    <Fact>
    Public Sub ClosingWritesTheDeviceAndVolumeBack()
        Dim form = Start()
        form.cboAudioDevice.SelectedIndex = 1
        form.TrkVolume.Value = 50
        Raise(form.TrkVolume, "OnScroll")
        form.Close()
        Dim ini As New INIDatei(Path.Combine(Folder, "Sound.ini"))
        ' Closing stores the chosen device index and slider value in [Config]. Other keys and the
        ' [Other] section stay as they were.
        Assert.Equal("1", ini.WertLesen("Config", "SoundDevice", "", 1024))
        Assert.Equal("50", ini.WertLesen("Config", "SoundVolume", "", 1024))
        Assert.Equal("pilot", ini.WertLesen("Config", "SimbriefUser", "", 1024))
        Assert.Equal("9", ini.WertLesen("Other", "SoundDevice", "", 1024))
    End Sub
End Class
