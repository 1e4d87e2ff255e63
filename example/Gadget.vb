''' <summary>
''' Does the gadget's part: creates Wrapper by its ProgID and calls it, one command a line.
''' </summary>
Module Gadget
    <STAThread>
    Sub Main()
        ' The instance is held as Object, so every member call below is resolved by name at run
        ' time against whatever the ProgID creates.
        Dim Snaper As Object = CreateObject("ScreenSnaperGadget.Wrapper")
        Console.WriteLine("RegisterGadgetListener: " & Snaper.RegisterGadgetListener(True))
        Console.WriteLine("LoadPrintScreen: " & Snaper.LoadPrintScreen(Wrapper.eSnapMode.ToPreview))
        Dim Line As String = Console.ReadLine()
        ' Both end of input (ReadLine gives Nothing) and "quit" leave the loop, so the unload,
        ' unregister and Dispose steps below run either way.
        Do Until Line Is Nothing OrElse Line = "quit"
            Dim Words As String() = Line.Split(" "c)
            ' An empty line splits to one empty word and falls to the help text.
            Select Case Words(0)
                Case "snap"
                    ' "snap 2 0" takes a region into the preview; a missing or non-numeric TYPE or
                    ' MODE throws here.
                    Console.WriteLine(Snaper.GetSnap(CInt(Words(1)), CInt(Words(2))))
                Case "save"
                    Console.WriteLine(Snaper.SaveToImage())
                Case "copy"
                    Console.WriteLine(Snaper.CopyToClipboard())
                Case "state"
                    Console.WriteLine(Snaper.CheckPrintScreenState())
                Case "settings"
                    Console.WriteLine(Snaper.ShowGadgetSettings())
                Case Else
                    Console.WriteLine("Commands: snap TYPE MODE (TYPE 0 desktop, 1 active window, 2 region; MODE 0 preview, 1 clipboard, 2 image file), save, copy, state, settings, quit")
            End Select
            Line = Console.ReadLine()
        Loop
        ' Teardown runs in reverse order of the setup before Main's loop.
        Console.WriteLine("UnLoadPrintScreen: " & Snaper.UnLoadPrintScreen())
        Console.WriteLine("RegisterGadgetListener: " & Snaper.RegisterGadgetListener(False))
        Snaper.Dispose()
        Console.WriteLine("Disposed")
    End Sub
End Module
