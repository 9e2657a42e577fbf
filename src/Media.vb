' Wraps three Windows audio paths behind one class: MCI string commands for a file opened under
' the fixed alias MBuffer, sndPlaySound for fire-and-forget WAV playback, and the MIDAS library in
' midas11.dll for modules and up to nine sample slots. The MCI path runs LeseMID, then SpieleMID,
' then WiederholeMID polled repeatedly to loop, and finally StoppeMID or LoescheMID. The MIDAS
' path needs InitMidasEngine before any load or play call, and the Free methods before
' DeInitMidasEngine. Handles returned by MIDAS are kept in instance fields, and every call's
' return code lands in ER or F.
Imports System.Runtime.InteropServices


''' <summary>
''' The alias MBuffer is a fixed string used by every MCI method, so LoescheMID has to close one
''' file before LeseMID can open another under the same alias.
''' </summary>
Public Class Media
#Region "C-Type Declares"

    ''' <summary>
    ''' Structures default to sequential layout, so field order here is the native layout: a
    ''' 32-character inline string followed by four Integers. Reordering fields would shift every
    ''' value the DLL writes.
    ''' </summary>
    Private Structure MIDASmoduleInfo
        <VBFixedStringAttribute(32), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public songName As String
        Public songLength As Integer ' In pattern positions 
        Public numPatterns As Integer ' Number of patterns 
        Public numInstruments As Integer ' Number of instruments 
        Public numChannels As Integer ' Number of channels used 
    End Structure

    ''' <summary>
    ''' Filled through the ByRef argument of MIDASgetInstrumentInfo, which writes the name into the
    ''' fixed 32-character inline buffer.
    ''' </summary>
    Private Structure MIDASinstrumentInfo
        <VBFixedStringAttribute(32), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public instName As String
    End Structure

    ''' <summary>
    ''' Filled by MIDASgetPlayStatus through its ByRef parameter. The five Integer fields must stay
    ''' in this order to match what the DLL writes.
    ''' </summary>
    Private Structure MIDASplayStatus
        Public position As Integer ' Current position in pattern list.
        Public pattern As Integer ' Pattern that is currently played
        Public row As Integer ' Current row in the pattern
        Public syncInfo As Integer ' The last synchronization event.
        Public songLoopCount As Integer ' Updated once each time the module has looped.
    End Structure

    ''' <summary>
    ''' filterType takes one of the MIDAS_ECHO_FILTER_* values declared below.
    ''' </summary>
    Private Structure MIDASecho
        Public delay As Integer ' Echo delay in milliseconds. Range: 1-1000
        Public gain As Integer ' Echo gain. Range: 0-127
        Public reverseChannels As Integer ' Reverse channels. False=0, True=1
        Public filterType As Integer ' Filter type: MIDAS_ECHO_FILTER_NONE       = 0
    End Structure

    Private Structure MIDASechoSet
        Public feedback As Integer ' Echo feedback. Range: 0-127
        Public gain As Integer ' The gain of the dry signal. Range 0-127
        Public numEchoes As Integer ' Number of echoes in the echoes pointer. Range 1-8
        Public echoes As MIDASecho
    End Structure


    ''' <summary>
    ''' The ANSI entry point is used, so lpszSoundName is marshalled as an ANSI string. uFlags is a
    ''' bit combination of the SND_* constants below.
    ''' </summary>
    Private Declare Function sndPlaySound _
    Lib "winmm.dll" Alias "sndPlaySoundA" _
    (ByVal lpszSoundName As String, _
    ByVal uFlags As Integer) As Integer

    ''' <summary>
    ''' Each flag is a distinct bit, so adding them equals Or-ing them. SND_ASYNC + SND_LOOP gives
    ''' &amp;H9, and SND_ASYNC + SND_NOSTOP gives &amp;H11.
    ''' </summary>
    Private Const SND_ASYNC As Integer = &H1
    Private Const SND_LOOP As Integer = &H8
    Private Const SND_MEMORY As Integer = &H4
    Private Const SND_SYNC As Integer = &H0
    Private Const SND_NOSTOP As Integer = &H10

    ''' <summary>
    ''' lpstrReturnString must already hold at least uReturnLength characters, because the DLL
    ''' writes the reply into that buffer. StatusMID provides 40 spaces for a length of 40.
    ''' </summary>
    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

#End Region


#Region "Constants"

#Region "Option constants"
    ''' <summary>
    ''' Option identifiers for MIDASsetOption. InitMidasEngine sets them after MIDASstartup and
    ''' before MIDASinit.
    ''' </summary>
    Private Const MIDAS_OPTION_NONE As Int16 = 0
    Private Const MIDAS_OPTION_MIXRATE As Int16 = 1
    Private Const MIDAS_OPTION_OUTPUTMODE As Int16 = 2
    Private Const MIDAS_OPTION_MIXBUFLEN As Int16 = 3
    Private Const MIDAS_OPTION_MIXBUFBLOCKS As Int16 = 4
    Private Const MIDAS_OPTION_DSOUND_MODE As Int16 = 5
    Private Const MIDAS_OPTION_DSOUND_HWND As Int16 = 6
    Private Const MIDAS_OPTION_DSOUND_OBJECT As Int16 = 7
    Private Const MIDAS_OPTION_DSOUND_BUFLEN As Int16 = 8
    Private Const MIDAS_OPTION_16BIT_ULAW_AUTOCONVERT As Int16 = 9
    Private Const MIDAS_OPTION_FILTER_MODE As Int16 = 10
    Private Const MIDAS_OPTION_MIXING_MODE As Int16 = 11
    Private Const MIDAS_OPTION_DEFAULT_STEREO_SEPARATION As Int16 = 12
    Private Const MIDAS_OPTION_FORCE_NO_SOUND As Int16 = 13
#End Region

#Region "Output mode constants"
    ''' <summary>
    ''' One channel flag is combined with one width flag. For example, MIDAS_MODE_16BIT_STEREO = 8
    ''' Or 2 = 10.
    ''' </summary>
    Private Const MIDAS_MODE_NONE As Int16 = 0
    Private Const MIDAS_MODE_MONO As Int16 = 1
    Private Const MIDAS_MODE_STEREO As Int16 = 2
    Private Const MIDAS_MODE_8BIT As Int16 = 4
    Private Const MIDAS_MODE_16BIT As Int16 = 8
    Private Const MIDAS_MODE_8BIT_MONO As Int16 = MIDAS_MODE_8BIT Or MIDAS_MODE_MONO
    Private Const MIDAS_MODE_8BIT_STEREO As Int16 = MIDAS_MODE_8BIT Or MIDAS_MODE_STEREO
    Private Const MIDAS_MODE_16BIT_MONO As Int16 = MIDAS_MODE_16BIT Or MIDAS_MODE_MONO
    Private Const MIDAS_MODE_16BIT_STEREO As Int16 = MIDAS_MODE_16BIT Or MIDAS_MODE_STEREO
#End Region

#Region "Sample type constants"
    Private Const MIDAS_SAMPLE_NONE As Int16 = 0
    Private Const MIDAS_SAMPLE_8BIT_MONO As Int16 = 1
    Private Const MIDAS_SAMPLE_16BIT_MONO As Int16 = 2
    Private Const MIDAS_SAMPLE_8BIT_STEREO As Int16 = 3
    Private Const MIDAS_SAMPLE_16BIT_STEREO As Int16 = 4
    Private Const MIDAS_SAMPLE_ADPCM_MONO As Int16 = 5
    Private Const MIDAS_SAMPLE_ADPCM_STEREO As Int16 = 6
    Private Const MIDAS_SAMPLE_ULAW_MONO As Int16 = 7
    Private Const MIDAS_SAMPLE_ULAW_STEREO As Int16 = 8
#End Region

#Region "Loop constants"
    Private Const MIDAS_LOOP_NO As Int16 = 0
    Private Const MIDAS_LOOP_YES As Int16 = 1
#End Region

#Region "Panning constants"
    ''' <summary>
    ''' Panning runs from -64 (left) through 0 to 64 (right). The Fade arguments of PlayMidasWave
    ''' and FadeMidasWave are passed on as this panning value.
    ''' </summary>
    Private Const MIDAS_PAN_LEFT As Int16 = -64
    Private Const MIDAS_PAN_MIDDLE As Int16 = 0
    Private Const MIDAS_PAN_RIGHT As Int16 = 64
    Private Const MIDAS_PAN_SURROUND As Int16 = 128
#End Region

#Region "Channel constants"
    ''' <summary>
    ''' Kanal in PlayMidasWave is a Byte, so this -1 value cannot be passed through that method.
    ''' </summary>
    Private Const MIDAS_CHANNEL_AUTO As Int16 = -1
#End Region

#Region "Illegal Channel constants"
    Private Const MIDAS_ILLEGAL_CHANNEL As Int16 = -1
#End Region

#Region "DirectSound constants"
    Private Const MIDAS_DSOUND_DISABLED As Int16 = 0
    Private Const MIDAS_DSOUND_STREAM As Int16 = 1
    Private Const MIDAS_DSOUND_PRIMARY As Int16 = 2
    Private Const MIDAS_DSOUND_FORCE_STREAM As Int16 = 3
#End Region

#Region "Position constants"
    ''' <summary>
    ''' PlayMidasWave passes this value in the priority argument of MIDASplaySample.
    ''' </summary>
    Private Const MIDAS_POSITION_DEFAULT As Int32 = -1
#End Region

#Region "Filter constants"
    Private Const MIDAS_FILTER_NONE As Int16 = 0
    Private Const MIDAS_FILTER_LESS As Int16 = 1
    Private Const MIDAS_FILTER_MORE As Int16 = 2
    Private Const MIDAS_FILTER_AUTO As Int16 = 3
#End Region

#Region "Echo filter constants"
    Private Const MIDAS_ECHO_FILTER_NONE As Int16 = 0
    Private Const MIDAS_ECHO_FILTER_LOWPASS As Int16 = 1
    Private Const MIDAS_ECHO_FILTER_HIGHPASS As Int16 = 2
#End Region

#Region "Mixing mode constants"
    Private Const MIDAS_MIX_NORMAL_QUALITY As Int16 = 0
    Private Const MIDAS_MIX_HIGH_QUALITY As Int16 = 1
#End Region

#Region "Play status constants"
    Private Const MIDAS_SAMPLE_STOPPED As Int16 = 0
    Private Const MIDAS_SAMPLE_PLAYING As Int16 = 1
#End Region

#End Region


    Dim PMIDASmoduleInfo As MIDASmoduleInfo
    Dim PMIDASinstrumentInfo As MIDASinstrumentInfo
    Dim PMIDASplayStatus As MIDASplayStatus
    Dim PMIDASecho As MIDASecho
    Dim PMIDASechoSet As MIDASechoSet
    ''' <summary>
    ''' Receives the result of each MIDAS call. Boolean results are converted on assignment, so True
    ''' is stored as -1 and False as 0.
    ''' </summary>
    Dim ER As Integer
    ''' <summary>
    ''' Handle of the single loaded module, kept so that FreeMidasModul can free it.
    ''' </summary>
    Dim ModuleHandle As Integer
    ''' <summary>
    ''' Handle of the running module playback, used for setting the volume and for stopping.
    ''' </summary>
    Dim PlayHandle As Integer
    ''' <summary>
    ''' Index 0 to 8 gives nine slots, but Nummer is a Byte, so 9 to 255 raises
    ''' IndexOutOfRangeException. Wave_Sample keeps the loaded sample for FreeMidasWave, and
    ''' Wave_Handle keeps the playing instance for stop, volume, panning and rate.
    ''' </summary>
    Dim Wave_Sample(8) As Integer
    Dim Wave_Handle(8) As Integer
    ''' <summary>
    ''' Shared reply buffer for StatusMID. It is refilled with 40 spaces on each call so that
    ''' mciSendString has room to write.
    ''' </summary>
    Dim MIDIBuffer As String
    ''' <summary>
    ''' Return code of the latest mciSendString call. By MCI convention, 0 means success.
    ''' </summary>
    Dim F As Integer

    ''' <summary>
    ''' Reads the position and the length in milliseconds and returns False only when they are
    ''' equal, meaning the file has played to its end. If MBuffer is not open and both queries leave
    ''' the buffer as spaces, both Val results are 0 and the function also returns False.
    ''' </summary>
    Private Function StatusMID() As Boolean
        MIDIBuffer = "                                        "
        Dim Position, Laenge As Integer
        ' Val reads only the leading digits, so the NUL terminator and padding after the reply are
        ' ignored. For example, a reply of "61234" followed by padding gives 61234.
        F = mciSendString("status MBuffer position", MIDIBuffer, 40, 0)
        Position = Val(MIDIBuffer)
        ' The buffer is not reset between the two queries, so the length reply overwrites the
        ' position text that is already in it.
        F = mciSendString("status MBuffer length", MIDIBuffer, 40, 0)
        Laenge = Val(MIDIBuffer)
        ' This is an exact match. A position of 61234 against a length of 61234 reports stopped,
        ' while 61233 against 61234 reports still playing.
        If Position = Laenge Then
            StatusMID = False
        Else
            StatusMID = True
        End If
    End Function

    ''' <summary>
    ''' Namen is inserted into the command without quotes, so it has to be a path that MCI can read
    ''' as a single token. The device type is chosen by MCI from the file.
    ''' </summary>
    Sub LeseMID(ByVal Namen As String)
        F = mciSendString("open " & Namen & " alias MBuffer", "", 0, 0)
        ' StatusMID compares the position and length in the unit set here.
        F = mciSendString("set MBuffer time format milliseconds", "", 0, 0)
    End Sub

    ''' <summary>
    ''' Seeking to 0 first means playback always restarts from the beginning, including after the
    ''' file has reached its end. The play command is sent without wait, so it returns immediately.
    ''' </summary>
    Sub SpieleMID()
        F = mciSendString("seek MBuffer to 0", "", 0, 0)
        F = mciSendString("play MBuffer", "", 0, 0)
    End Sub

    ''' <summary>
    ''' The device stays open and keeps its position. After stopping midway, StatusMID returns True,
    ''' so WiederholeMID will not restart playback.
    ''' </summary>
    Sub StoppeMID()
        F = mciSendString("stop MBuffer", "", 0, 0)
    End Sub

    ''' <summary>
    ''' Closing frees the alias MBuffer for the next LeseMID call.
    ''' </summary>
    Sub LoescheMID()
        F = mciSendString("close MBuffer", "", 0, 0)
    End Sub

    ''' <summary>
    ''' Loops only if it is called repeatedly, for example from a timer. It restarts the file only
    ''' when StatusMID finds the position equal to the length.
    ''' </summary>
    Sub WiederholeMID()
        If StatusMID() = False Then
            SpieleMID()
        End If
    End Sub

#Region "Dll function declares"


    ''' <summary>
    ''' The aliases use stdcall decoration, where the number after @ is the byte count of the
    ''' arguments. For example, MIDASplaySample@24 takes six 4-byte arguments, and
    ''' MIDASgetLastError@0 takes none.
    ''' </summary>
    Private Declare Function MIDASgetLastError Lib "midas11.dll" Alias "_MIDASgetLastError@0" () As Integer
    Private Declare Function MIDASgetErrorMessage Lib "midas11.dll" Alias "_MIDASgetErrorMessage@4" (ByVal errorCode As Integer) As String
    Private Declare Function MIDASstartup Lib "midas11.dll" Alias "_MIDASstartup@0" () As Boolean
    Private Declare Function MIDASconfig Lib "midas11.dll" Alias "_MIDASconfig@0" () As Boolean
    Private Declare Function MIDASloadConfig Lib "midas11.dll" Alias "_MIDASloadConfig@4" (ByVal fileName As String) As Boolean
    Private Declare Function MIDASsaveConfig Lib "midas11.dll" Alias "_MIDASsaveConfig@4" (ByVal fileName As String) As Boolean
    Private Declare Function MIDASreadConfigRegistry Lib "midas11.dll" Alias "_MIDASreadConfigRegistry@8" (ByVal key As Integer, ByVal subKey As String) As Boolean
    Private Declare Function MIDASwriteConfigRegistry Lib "midas11.dll" Alias "_MIDASwriteConfigRegistry@8" (ByVal key As Integer, ByVal subKey As String) As Boolean
    Private Declare Function MIDASinit Lib "midas11.dll" Alias "_MIDASinit@0" () As Boolean
    Private Declare Function MIDASsetOption Lib "midas11.dll" Alias "_MIDASsetOption@8" (ByVal soption As Integer, ByVal value As Integer) As Boolean
    Private Declare Function MIDASgetOption Lib "midas11.dll" Alias "_MIDASgetOption@4" (ByVal soption As Integer) As Integer
    Private Declare Function MIDASclose Lib "midas11.dll" Alias "_MIDASclose@0" () As Boolean
    Private Declare Function MIDASsuspend Lib "midas11.dll" Alias "_MIDASsuspend@0" () As Boolean
    Private Declare Function MIDASresume Lib "midas11.dll" Alias "_MIDASresume@0" () As Boolean
    Private Declare Function MIDASopenChannels Lib "midas11.dll" Alias "_MIDASopenChannels@4" (ByVal numChannels As Integer) As Boolean
    Private Declare Function MIDAScloseChannels Lib "midas11.dll" Alias "_MIDAScloseChannels@0" () As Boolean
    Private Declare Function MIDASsetAmplification Lib "midas11.dll" Alias "_MIDASsetAmplification@4" (ByVal amplification As Integer) As Boolean
    Private Declare Function MIDASstartBackgroundPlay Lib "midas11.dll" Alias "_MIDASstartBackgroundPlay@4" (ByVal pollRate As Integer) As Boolean
    Private Declare Function MIDASstopBackgroundPlay Lib "midas11.dll" Alias "_MIDASstopBackgroundPlay@0" () As Boolean
    Private Declare Function MIDASpoll Lib "midas11.dll" Alias "_MIDASpoll@0" () As Boolean
    Private Declare Function MIDASlock Lib "midas11.dll" Alias "_MIDASlock@0" () As Boolean
    Private Declare Function MIDASunlock Lib "midas11.dll" Alias "_MIDASunlock@0" () As Boolean
    Private Declare Function MIDASgetVersionString Lib "midas11.dll" Alias "_MIDASgetVersionString@0" () As String
    Private Declare Function MIDASallocateChannel Lib "midas11.dll" Alias "_MIDASallocateChannel@0" () As Integer
    Private Declare Function MIDASfreeChannel Lib "midas11.dll" Alias "_MIDASfreeChannel@4" (ByVal channel As Integer) As Boolean
    Private Declare Function MIDASloadModule Lib "midas11.dll" Alias "_MIDASloadModule@4" (ByVal fileName As String) As Integer
    Private Declare Function MIDASplayModule Lib "midas11.dll" Alias "_MIDASplayModule@8" (ByVal [module] As Integer, ByVal loopSong As Boolean) As Integer
    Private Declare Function MIDASplayModuleSection Lib "midas11.dll" Alias "_MIDASplayModuleSection@20" (ByVal [module] As Integer, ByVal startPos As Integer, ByVal endPos As Integer, ByVal restartPos As Integer, ByVal loopSong As Boolean) As Integer
    Private Declare Function MIDASstopModule Lib "midas11.dll" Alias "_MIDASstopModule@4" (ByVal playHandle As Integer) As Boolean
    Private Declare Function MIDASfreeModule Lib "midas11.dll" Alias "_MIDASfreeModule@4" (ByVal [module] As Integer) As Boolean
    ''' <summary>
    ''' The ByRef structure is passed as a pointer, so the DLL fills the caller's MIDASplayStatus in
    ''' place.
    ''' </summary>
    Private Declare Function MIDASgetPlayStatus Lib "midas11.dll" Alias "_MIDASgetPlayStatus@8" (ByVal playHandle As Integer, ByRef status As MIDASplayStatus) As Boolean
    Private Declare Function MIDASsetPosition Lib "midas11.dll" Alias "_MIDASsetPosition@8" (ByVal playHandle As Integer, ByVal newPosition As Integer) As Boolean
    Private Declare Function MIDASsetMusicVolume Lib "midas11.dll" Alias "_MIDASsetMusicVolume@8" (ByVal playHandle As Integer, ByVal volume As Integer) As Boolean
    Private Declare Function MIDASgetModuleInfo Lib "midas11.dll" Alias "_MIDASgetModuleInfo@8" (ByVal [module] As Integer, ByRef info As MIDASmoduleInfo) As Boolean
    Private Declare Function MIDASgetInstrumentInfo Lib "midas11.dll" Alias "_MIDASgetInstrumentInfo@12" (ByVal [module] As Integer, ByVal instNum As Integer, ByRef info As MIDASinstrumentInfo) As Boolean
    Private Declare Function MIDASfadeMusicChannel Lib "midas11.dll" Alias "_MIDASfadeMusicChannel@12" (ByVal playHandle As Integer, ByVal channel As Integer, ByVal fade As Integer) As Boolean
    Private Declare Function MIDASloadRawSample Lib "midas11.dll" Alias "_MIDASloadRawSample@12" (ByVal fileName As String, ByRef sampleType As Integer, ByRef loopSample As Integer) As Integer
    Private Declare Function MIDASloadWaveSample Lib "midas11.dll" Alias "_MIDASloadWaveSample@8" (ByVal fileName As String, ByVal loopSample As Integer) As Integer
    Private Declare Function MIDASfreeSample Lib "midas11.dll" Alias "_MIDASfreeSample@4" (ByVal sample As Integer) As Boolean
    Private Declare Function MIDASallocAutoEffectChannels Lib "midas11.dll" Alias "_MIDASallocAutoEffectChannels@4" (ByVal numChannels As Integer) As Boolean
    Private Declare Function MIDASfreeAutoEffectChannels Lib "midas11.dll" Alias "_MIDASfreeAutoEffectChannels@0" () As Boolean
    Private Declare Function MIDASplaySample Lib "midas11.dll" Alias "_MIDASplaySample@24" (ByVal sample As Integer, ByVal channel As Integer, ByVal priority As Integer, ByVal rate As Integer, ByVal volume As Integer, ByVal panning As Integer) As Integer
    Private Declare Function MIDASstopSample Lib "midas11.dll" Alias "_MIDASstopSample@4" (ByVal sample As Integer) As Boolean
    Private Declare Function MIDASsetSampleRate Lib "midas11.dll" Alias "_MIDASsetSampleRate@8" (ByVal sample As Integer, ByVal rate As Integer) As Boolean
    Private Declare Function MIDASsetSampleVolume Lib "midas11.dll" Alias "_MIDASsetSampleVolume@8" (ByVal sample As Integer, ByVal volume As Integer) As Boolean
    Private Declare Function MIDASsetSamplePanning Lib "midas11.dll" Alias "_MIDASsetSamplePanning@8" (ByVal sample As Integer, ByVal panning As Integer) As Boolean
    Private Declare Function MIDASsetSamplePriority Lib "midas11.dll" Alias "_MIDASsetSamplePriority@8" (ByVal sample As Integer, ByVal priority As Integer) As Boolean
    Private Declare Function MIDASgetSamplePlayStatus Lib "midas11.dll" Alias "_MIDASgetSamplePlayStatus@4" (ByVal sample As Integer) As Integer
    Private Declare Function MIDASplayStreamFile Lib "midas11.dll" Alias "_MIDASplayStreamFile@20" (ByVal fileName As String, ByVal sampleType As Integer, ByVal sampleRate As Integer, ByVal bufferLength As Integer, ByVal loopStream As Integer) As Integer
    Private Declare Function MIDASplayStreamWaveFile Lib "midas11.dll" Alias "_MIDASplayStreamWaveFile@12" (ByVal fileName As String, ByVal bufferLength As Integer, ByVal loopStream As Integer) As Integer
    Private Declare Function MIDASstopStream Lib "midas11.dll" Alias "_MIDASstopStream@4" (ByVal stream As Integer) As Boolean
    Private Declare Function MIDASplayStreamPolling Lib "midas11.dll" Alias "_MIDASplayStreamPolling@12" (ByVal sampleType As Integer, ByVal sampleRate As Integer, ByVal bufferLength As Integer) As Integer
    Private Declare Function MIDASfeedStreamData Lib "midas11.dll" Alias "_MIDASfeedStreamData@16" (ByVal stream As Integer, ByVal data As Integer, ByVal numBytes As Integer, ByVal feedAll As Boolean) As Integer
    Private Declare Function MIDASremoveEchoEffect Lib "midas11.dll" Alias "_MIDASremoveEchoEffect@4" (ByRef echoHandle As Integer) As Boolean
    Private Declare Function MIDASsetStreamRate Lib "midas11.dll" Alias "_MIDASsetStreamRate@8" (ByVal stream As Integer, ByVal rate As Integer) As Boolean
    Private Declare Function MIDASsetStreamVolume Lib "midas11.dll" Alias "_MIDASsetStreamVolume@8" (ByVal stream As Integer, ByVal volume As Integer) As Boolean
    Private Declare Function MIDASsetStreamPanning Lib "midas11.dll" Alias "_MIDASsetStreamPanning@8" (ByVal stream As Integer, ByVal panning As Integer) As Boolean
    Private Declare Function MIDASgetStreamBytesBuffered Lib "midas11.dll" Alias "_MIDASgetStreamBytesBuffered@4" (ByVal stream As Integer) As Boolean
    Private Declare Function MIDASpauseStream Lib "midas11.dll" Alias "_MIDASpauseStream@4" (ByVal stream As Integer) As Boolean
    Private Declare Function MIDASresumeStream Lib "midas11.dll" Alias "_MIDASresumeStream@4" (ByVal stream As Integer) As Boolean

#End Region

    ''' <summary>
    ''' The order matters: startup, then options, then init, then background playback, then opening
    ''' 8 channels. On Error Resume Next swallows managed exceptions, such as a missing midas11.dll,
    ''' so the method returns normally even when every step fails.
    ''' </summary>
    Sub InitMidasEngine()
        On Error Resume Next
        ER = MIDASstartup()
        ' Sets the mixing rate to 22050 before MIDASinit, which is the point where the options
        ' take effect.
        ER = MIDASsetOption(MIDAS_OPTION_MIXRATE, 22050)
        ER = MIDASsetOption(MIDAS_OPTION_16BIT_ULAW_AUTOCONVERT, MIDAS_OPTION_NONE)
        ER = MIDASinit()
        ER = MIDASstartBackgroundPlay(100)
        ER = MIDASopenChannels(8)
    End Sub

    ''' <summary>
    ''' Reverses InitMidasEngine: closes the channels, stops background playback, then closes the
    ''' engine. Loaded modules and samples are not freed here, so FreeMidasModul and FreeMidasWave
    ''' belong before this call.
    ''' </summary>
    Sub DeInitMidasEngine()
        On Error Resume Next
        ER = MIDAScloseChannels()
        ER = MIDASstopBackgroundPlay()
        ER = MIDASclose()
    End Sub

    ''' <summary>
    ''' Volume is a Byte, so 0 to 255 is passed unchanged to MIDASsetMusicVolume.
    ''' </summary>
    Sub LoadMidasModul(ByVal DateiName As String, ByVal Volume As Byte, ByVal Loops As Boolean)
        On Error Resume Next
        ' One module slot: loading again overwrites ModuleHandle and PlayHandle, and the earlier
        ' module can no longer be stopped or freed here. The module starts playing as soon as it
        ' is loaded.
        ModuleHandle = MIDASloadModule(DateiName)
        PlayHandle = MIDASplayModule(ModuleHandle, Loops)
        ' The volume is applied to the play handle, so it takes effect only after playback has
        ' started on the line above.
        ER = MIDASsetMusicVolume(PlayHandle, Volume)
    End Sub

    ''' <summary>
    ''' Playback is stopped before the module is freed so that the running play handle never refers
    ''' to a freed module. The handles are not cleared, so a second call passes the same values
    ''' again.
    ''' </summary>
    Sub FreeMidasModul()
        On Error Resume Next
        ER = MIDASstopModule(PlayHandle)
        ER = MIDASfreeModule(ModuleHandle)
    End Sub

    ''' <summary>
    ''' Loops is converted to Integer on the way to the DLL, so True is passed as -1 and False as 0.
    ''' Reloading a slot overwrites its handle without freeing the sample that was there before.
    ''' </summary>
    Sub LoadMidasWave(ByVal Nummer As Byte, ByVal DateiName As String, ByVal Loops As Boolean)
        On Error Resume Next
        Wave_Sample(Nummer) = MIDASloadWaveSample(DateiName, Loops)
    End Sub

    ''' <summary>
    ''' The slot must already be loaded through LoadMidasWave. The returned playing handle replaces
    ''' the one in Wave_Handle(Nummer), so playing the same slot twice leaves the earlier instance
    ''' unreachable by the stop, volume, panning and rate methods.
    ''' </summary>
    Sub PlayMidasWave(ByVal Nummer As Byte, ByVal Kanal As Byte, ByVal Frequenz As Integer, ByVal Fade As Short, ByVal Volume As Byte)
        On Error Resume Next
        Wave_Handle(Nummer) = MIDASplaySample(Wave_Sample(Nummer), Kanal, MIDAS_POSITION_DEFAULT, Frequenz, Volume, Fade)
    End Sub

    ''' <summary>
    ''' Stops only the instance that was started most recently from this slot.
    ''' </summary>
    Sub StoppMidasWave(ByVal Nummer As Byte)
        On Error Resume Next
        ER = MIDASstopSample(Wave_Handle(Nummer))
    End Sub

    ''' <summary>
    ''' Frees the loaded sample but leaves both Wave_Sample(Nummer) and Wave_Handle(Nummer) holding
    ''' their old values.
    ''' </summary>
    Sub FreeMidasWave(ByVal Nummer As Byte)
        On Error Resume Next
        ER = MIDASfreeSample(Wave_Sample(Nummer))
    End Sub

    ''' <summary>
    ''' Acts on the playing instance, so it has no effect until PlayMidasWave has run for this slot.
    ''' </summary>
    Sub VolumeMidasWave(ByVal Nummer As Byte, ByVal Volume As Byte)
        On Error Resume Next
        ER = MIDASsetSampleVolume(Wave_Handle(Nummer), Volume)
    End Sub

    ''' <summary>
    ''' There is no On Error Resume Next here, so a Nummer from 9 to 255 raises
    ''' IndexOutOfRangeException to the caller instead of being swallowed.
    ''' </summary>
    Sub FadeMidasWave(ByVal Nummer As Byte, ByVal Fade As Short)
        ER = MIDASsetSamplePanning(Wave_Handle(Nummer), Fade)
    End Sub

    ''' <summary>
    ''' Like FadeMidasWave, this method has no error suppression. Frequenz replaces the rate given
    ''' to PlayMidasWave for the running instance.
    ''' </summary>
    Sub FrequenzMidasWave(ByVal Nummer As Byte, ByVal Frequenz As Integer)
        ER = MIDASsetSampleRate(Wave_Handle(Nummer), Frequenz)
    End Sub

    ''' <summary>
    ''' Both branches play asynchronously and return at once. Without Schleife, SND_NOSTOP leaves a
    ''' sound that is already playing uninterrupted. With Schleife, the file repeats until another
    ''' sndPlaySound call replaces it.
    ''' </summary>
    Sub SpieleWAV(ByVal Datei As String, ByVal Schleife As Boolean)
        If Schleife = False Then
            sndPlaySound(Datei, SND_ASYNC + SND_NOSTOP)
        Else
            sndPlaySound(Datei, SND_ASYNC + SND_LOOP)
        End If
    End Sub

    Sub StopWAV()
        sndPlaySound("", SND_MEMORY)
    End Sub

End Class
