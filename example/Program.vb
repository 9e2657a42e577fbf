''' <summary>
''' The library's example: does a game's part on the files named on the command line,
''' Example.exe song.mid sound.wav seconds music.xm, and prints each step.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim Sound As New cMedia.Media()

        Console.WriteLine("LeseMID " & args(0) & ", SpieleMID")
        Sound.LeseMID(args(0))
        Sound.SpieleMID()
        ' A game calls WiederholeMID again and again, so the piece starts over once it has ended.
        Console.WriteLine("WiederholeMID for " & args(2) & " seconds")
        Dim Ende As Date = Now.AddSeconds(Val(args(2)))
        Do While Now < Ende
            Sound.WiederholeMID()
            Threading.Thread.Sleep(100)
        Loop
        Console.WriteLine("StoppeMID, LoescheMID")
        Sound.StoppeMID()
        Sound.LoescheMID()

        Console.WriteLine("SpieleWAV " & args(1) & " once")
        Sound.SpieleWAV(args(1), False)
        Threading.Thread.Sleep(1000)
        Console.WriteLine("SpieleWAV " & args(1) & " looped")
        Sound.SpieleWAV(args(1), True)
        Threading.Thread.Sleep(2000)
        Console.WriteLine("StopWAV")
        Sound.StopWAV()

        Console.WriteLine("InitMidasEngine, LoadMidasModul " & args(3) & " at volume 48, looped")
        Sound.InitMidasEngine()
        Sound.LoadMidasModul(args(3), 48, True)
        Console.WriteLine("LoadMidasWave " & args(1) & " into slot 0 looped and slot 1 once")
        Sound.LoadMidasWave(0, args(1), True)
        Sound.LoadMidasWave(1, args(1), False)
        Console.WriteLine("PlayMidasWave slot 0 on channel 0, slot 1 on channel 1")
        Sound.PlayMidasWave(0, 0, 22050, 0, 64)
        Sound.PlayMidasWave(1, 1, 11025, -64, 48)
        Threading.Thread.Sleep(500)
        Console.WriteLine("VolumeMidasWave, FadeMidasWave, FrequenzMidasWave on slot 0")
        Sound.VolumeMidasWave(0, 32)
        Sound.FadeMidasWave(0, 64)
        Sound.FrequenzMidasWave(0, 44100)
        Threading.Thread.Sleep(500)
        Console.WriteLine("StoppMidasWave slot 0, FreeMidasWave slots 0 and 1, FreeMidasModul, DeInitMidasEngine")
        Sound.StoppMidasWave(0)
        Sound.FreeMidasWave(0)
        Sound.FreeMidasWave(1)
        Sound.FreeMidasModul()
        Sound.DeInitMidasEngine()
    End Sub

End Module
