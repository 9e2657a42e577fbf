''' <summary>
''' Runs each job through Media as a game calls it, on tiny files written here, against the stand-ins
''' in stubs/. Media keeps its state and Declares private, so the tests reach them by reflection.
''' </summary>
Public Class MediaTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new MediaTests for each test and disposes it afterwards, so every test starts
    ''' with its own Media and nothing opened by an earlier test.
    ''' </summary>
    Private ReadOnly Sound As New Media()

    ''' <summary>
    ''' Runs after every test, whether or not it opened a MIDI piece, a WAV or the engine, so that
    ''' no piece, sound or engine state carries over into the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Sound.LoescheMID()
        Sound.StopWAV()
        Sound.DeInitMidasEngine()
    End Sub

    ''' <summary>A Standard MIDI File of 384 ticks at 96 a quarter and 500000 µs a quarter: 2000 ms.</summary>
    Private Shared Function MidiFile() As String
        ' The name is fixed, so each call rewrites the same temp file rather than making a new
        ' one.
        Dim Datei As String = Path.Combine(Path.GetTempPath(), "cMediaTest.mid")
        File.WriteAllBytes(Datei, New Byte() {&H4D, &H54, &H68, &H64, 0, 0, 0, 6, 0, 0, 0, 1, 0, 96,
            &H4D, &H54, &H72, &H6B, 0, 0, 0, 20, 0, &HFF, &H51, 3, 7, &HA1, &H20,
            0, &H90, 60, 64, &H83, 0, &H80, 60, 64, 0, &HFF, &H2F, 0})
        Return Datei
    End Function

    ''' <summary>A PCM WAV file of 8000 one-byte mono frames a second.</summary>
    Private Shared Function WaveFile(ByVal Name As String, ByVal Millisekunden As Integer) As String
        Dim Datei As String = Path.Combine(Path.GetTempPath(), Name)
        ' At 8000 one-byte frames a second each millisecond takes 8 bytes, so 300 ms gives 2400
        ' data bytes.
        Dim Bytes As Integer = Millisekunden * 8
        Using w As New BinaryWriter(File.Create(Datei))
            ' The RIFF size counts everything after that field: the 36 bytes of header that follow
            ' plus the data, e.g. 36 + 2400 for 300 ms.
            w.Write("RIFF".ToCharArray()) : w.Write(36 + Bytes) : w.Write("WAVEfmt ".ToCharArray()) : w.Write(16)
            w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
            w.Write("data".ToCharArray()) : w.Write(Bytes) : w.Write(New Byte(Bytes - 1) {})
        End Using
        Return Datei
    End Function

    ''' <summary>A module that the engine knows by its XM signature.</summary>
    Private Shared Function ModuleFile() As String
        Dim Datei As String = Path.Combine(Path.GetTempPath(), "cMediaTest.xm")
        File.WriteAllText(Datei, "Extended Module: cMedia test" & Space(60))
        Return Datei
    End Function

    Private Function Field(ByVal Name As String) As Object
        ' Reads a private instance field of this test's Sound by name; the returned Object is
        ' compared as is, or indexed for the slot arrays.
        Return GetType(Media).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Sound)
    End Function

    Private Shared Function CallDeclare(ByVal Name As String, ByVal Args() As Object) As Object
        ' Calls a private Shared member of Media with no instance; Status reads the reply back out
        ' of the same argument array afterwards.
        Return GetType(Media).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Args)
    End Function

    ''' <summary>A status item of the open MIDI piece, or -1 when the MCI refuses it.</summary>
    Private Shared Function Status(ByVal Item As String) As Integer
        ' Asks the device opened under the alias MBuffer, with a 40-character reply buffer, its
        ' length and no callback window.
        Dim Args() As Object = {"status MBuffer " & Item, Space(40), 40, 0}
        ' A nonzero MCI result becomes -1, which the tests read as "no piece is open", as after
        ' LoescheMID or a missing file.
        If CallDeclare("mciSendString", Args) <> 0 Then Return -1
        ' Val takes the leading digits and stops at the padding, so a reply of "2000" followed by
        ' spaces gives 2000.
        Return Val(Args(1))
    End Function

    ''' <summary>True when a sound still plays; else it starts Datei, as SpieleWAV(Datei, False) does.</summary>
    Private Shared Function SoundPlays(ByVal Datei As String) As Boolean
        ' Flags 1 and 16 are SND_ASYNC and SND_NOSTOP: the call fails with 0 while another sound
        ' plays, so True means something was playing, and False leaves Datei playing until Dispose
        ' calls StopWAV.
        Return CallDeclare("sndPlaySound", New Object() {Datei, 1 + 16}) = 0
    End Function

    <Fact>
    Public Sub SpieleMID_plays_the_piece_from_its_start()
        Sound.LeseMID(MidiFile())
        Sound.SpieleMID()
        Threading.Thread.Sleep(400)
        Assert.Equal(2000, Status("length"))
        Assert.InRange(Status("position"), 400, 1999)
        Sound.SpieleMID()
        ' A second SpieleMID must rewind: after 400 ms of play the position drops back to at most
        ' 300.
        Assert.InRange(Status("position"), 0, 300)
    End Sub

    <Fact>
    Public Sub StoppeMID_holds_the_position()
        Sound.LeseMID(MidiFile())
        Sound.SpieleMID()
        Threading.Thread.Sleep(300)
        Sound.StoppeMID()
        Dim Position As Integer = Status("position")
        Threading.Thread.Sleep(300)
        Assert.InRange(Position, 300, 1999)
        ' Equal readings 300 ms apart show that StoppeMID pauses at the position instead of
        ' rewinding or playing on.
        Assert.Equal(Position, Status("position"))
    End Sub

    <Fact>
    Public Sub WiederholeMID_starts_the_piece_again_once_it_has_ended()
        Sound.LeseMID(MidiFile())
        Sound.SpieleMID()
        Threading.Thread.Sleep(300)
        Sound.WiederholeMID()
        ' While the piece is still playing, WiederholeMID leaves it alone, so the position stays
        ' at least 300.
        Assert.InRange(Status("position"), 300, 1999)
        Threading.Thread.Sleep(2000)
        ' 300 ms plus 2000 ms is past the 2000 ms length, so the piece has ended and rests at its
        ' end.
        Assert.Equal(2000, Status("position"))
        Sound.WiederholeMID()
        Threading.Thread.Sleep(200)
        ' Now that the piece has ended, WiederholeMID restarts it, so 200 ms later it is back
        ' between 200 and 1999.
        Assert.InRange(Status("position"), 200, 1999)
    End Sub

    <Fact>
    Public Sub LoescheMID_closes_the_piece()
        Sound.LeseMID(MidiFile())
        Sound.LoescheMID()
        Assert.Equal(-1, Status("position"))
    End Sub

    <Fact>
    Public Sub A_missing_MIDI_file_opens_and_plays_nothing()
        Sound.LeseMID(Path.Combine(Path.GetTempPath(), "cMediaMissing.mid"))
        Sound.SpieleMID()
        Assert.Equal(-1, Status("position"))
    End Sub

    <Fact>
    Public Sub SpieleWAV_once_plays_to_the_end_and_does_not_cut_into_a_playing_sound()
        Dim Kurz As String = WaveFile("cMediaShort.wav", 300)
        Sound.SpieleWAV(WaveFile("cMediaLong.wav", 2000), False)
        Sound.SpieleWAV(Kurz, False)
        Threading.Thread.Sleep(1000)
        ' At 1000 ms only the 2000 ms sound can still be playing, so the short one neither
        ' replaced nor queued behind it.
        Assert.True(SoundPlays(Kurz))
        Threading.Thread.Sleep(1500)
        Assert.False(SoundPlays(Kurz))
    End Sub

    <Fact>
    Public Sub SpieleWAV_looped_plays_until_StopWAV()
        Dim Kurz As String = WaveFile("cMediaShort.wav", 300)
        Sound.SpieleWAV(Kurz, True)
        Threading.Thread.Sleep(1000)
        ' A 300 ms sound is still heard after 1000 ms only because it loops.
        Assert.True(SoundPlays(Kurz))
        Sound.StopWAV()
        Assert.False(SoundPlays(Kurz))
    End Sub

    <Fact>
    Public Sub InitMidasEngine_starts_the_engine_and_DeInitMidasEngine_shuts_it_down()
        Sound.InitMidasEngine()
        ' The tests read ER = -1 as a successful MIDAS call and 0 as a refused one.
        Assert.Equal(-1, Field("ER"))
        Sound.DeInitMidasEngine()
        Assert.Equal(-1, Field("ER"))
    End Sub

    <Fact>
    Public Sub LoadMidasModul_plays_a_module_and_FreeMidasModul_stops_and_frees_it()
        Sound.InitMidasEngine()
        Sound.LoadMidasModul(ModuleFile(), 48, True)
        Assert.NotEqual(0, Field("ModuleHandle"))
        Assert.NotEqual(0, Field("PlayHandle"))
        Assert.Equal(-1, Field("ER"))
        Sound.FreeMidasModul()
        Assert.Equal(-1, Field("ER"))
    End Sub

    <Fact>
    Public Sub A_MIDAS_wave_plays_in_its_slot_changes_while_it_plays_stops_and_is_freed()
        Sound.InitMidasEngine()
        Sound.LoadMidasWave(8, WaveFile("cMediaShort.wav", 300), True)
        ' Slot 8 is the highest slot the tests use without an exception.
        Assert.NotEqual(0, Field("Wave_Sample")(8))
        Sound.PlayMidasWave(8, 7, 22050, -64, 64)
        Assert.NotEqual(0, Field("Wave_Handle")(8))
        Sound.VolumeMidasWave(8, 32)
        Assert.Equal(-1, Field("ER"))
        Sound.FadeMidasWave(8, 64)
        Assert.Equal(-1, Field("ER"))
        Sound.FrequenzMidasWave(8, 11025)
        Assert.Equal(-1, Field("ER"))
        Sound.StoppMidasWave(8)
        Assert.Equal(-1, Field("ER"))
        Sound.VolumeMidasWave(8, 32)
        ' Once the wave has been stopped, a volume change on the slot is refused and ER becomes 0.
        Assert.Equal(0, Field("ER"))
        Sound.FreeMidasWave(8)
        Assert.Equal(-1, Field("ER"))
    End Sub

    <Fact>
    Public Sub Missing_MIDAS_files_load_nothing_and_a_slot_above_8_is_out_of_range()
        Dim Fehlt As String = Path.Combine(Path.GetTempPath(), "cMediaMissing.xm")
        Sound.InitMidasEngine()
        Sound.LoadMidasModul(Fehlt, 48, True)
        Assert.Equal(0, Field("PlayHandle"))
        ' A missing module leaves no play handle and ER at 0.
        Assert.Equal(0, Field("ER"))
        Sound.LoadMidasWave(0, Fehlt, False)
        Sound.PlayMidasWave(0, 0, 22050, 0, 64)
        Assert.Equal(0, Field("Wave_Handle")(0))
        ' The test expects no exception from VolumeMidasWave at slot 9, while FadeMidasWave and
        ' FrequenzMidasWave throw IndexOutOfRangeException there.
        Sound.VolumeMidasWave(9, 64)
        Assert.Throws(Of IndexOutOfRangeException)(Sub() Sound.FadeMidasWave(9, 0))
        Assert.Throws(Of IndexOutOfRangeException)(Sub() Sound.FrequenzMidasWave(9, 22050))
    End Sub

End Class
