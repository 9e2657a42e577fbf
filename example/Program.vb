''' <summary>
''' The library's example: does a game's part on the files named on the command line,
''' Example.exe song.mid sound.wav seconds, and prints each step.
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
    End Sub

End Module
