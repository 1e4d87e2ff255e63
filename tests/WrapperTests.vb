''' <summary>
''' Drives Wrapper as the gadget's script does, on the X display; dialogs and keys come from xdotool.
''' </summary>
Public Class WrapperTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance of this class and so its own Wrapper, which Dispose releases
    ''' after the test.
    ''' </summary>
    Private ReadOnly Gadget As Object = CreateObject("ScreenSnaperGadget.Wrapper")
    ''' <summary>
    ''' This resolves to Images/PreviewImage.png one folder above the test binaries, where the
    ''' preview snapshots are read from.
    ''' </summary>
    Private ReadOnly Preview As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "Images", "PreviewImage.png"))
    ''' <summary>
    ''' A fresh folder under a unique Guid name, removed with its contents in Dispose.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    ''' <summary>Runs xdotool with these arguments once a window with this title is shown.</summary>
    Private Shared Sub Answer(Title As String, Arguments As String)
        ' This runs in the background without waiting. After a second it waits for a visible
        ' window matching Title, focuses it, pauses a second, then runs Arguments, which may chain
        ' further xdotool commands with && inside the sh -c string.
        Process.Start("sh", "-c ""sleep 1; xdotool search --sync --onlyvisible --name '" & Title & "' windowfocus sleep 1 " & Arguments & """")
    End Sub

    ''' <summary>Names this file in the save dialog that Save opens, and gives the format written.</summary>
    Private Function SaveAs(Name As String, Save As Func(Of Object)) As ImageFormat
        ' The answer is scheduled before Save runs, because Save does not return until its dialog
        ' is closed.
        Answer("Save To Image", "type " & Path.Combine(Folder, Name) & " && xdotool key Return")
        Assert.True(Save())
        ' RawFormat is the format the file actually decodes as, not its extension; Using frees the
        ' file so Dispose can delete the folder.
        Using Saved As Image = Image.FromFile(Path.Combine(Folder, Name))
            Return Saved.RawFormat
        End Using
    End Function

    <Fact>
    Public Sub WithoutPreviewExportsFailAndStateIsToClipBoard()
        ' With no preview file, both exports must fail.
        File.Delete(Preview)
        ' IsType checks the exact type, not a subclass.
        Assert.IsType(Of Wrapper)(Gadget)
        Assert.False(Gadget.SaveToImage())
        Assert.False(Gadget.CopyToClipboard())
        Assert.Equal(Wrapper.eSnapMode.ToClipBoard, Gadget.CheckPrintScreenState())
    End Sub

    <Fact>
    Public Sub SnapToPreviewWritesScreenAsPng()
        Assert.True(Gadget.GetSnap(0, Wrapper.eSnapMode.ToPreview))
        Using Shot As Image = Image.FromFile(Preview)
            Assert.Equal(ImageFormat.Png, Shot.RawFormat)
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, Shot.Size)
            ' Alpha 255 at the corner means the pixel is opaque.
            Assert.Equal(255, CType(Shot, Bitmap).GetPixel(0, 0).A)
        End Using
        ' A snap type outside 0 to 2 returns False.
        Assert.False(Gadget.GetSnap(7, Wrapper.eSnapMode.ToPreview))
    End Sub

    <Fact>
    Public Sub SnapRegionTakesTheDraggedRectangle()
        ' Dragging from (10,20) to (110,70) gives 110-10 by 70-20, that is 100 by 50. The drag
        ' starts a second later so GetSnap is already waiting.
        Process.Start("sh", "-c ""sleep 1 && xdotool mousemove 10 20 mousedown 1 mousemove 110 70 mouseup 1""")
        Assert.True(Gadget.GetSnap(2, Wrapper.eSnapMode.ToPreview))
        Using Shot As Image = Image.FromFile(Preview)
            Assert.Equal(New Size(100, 50), Shot.Size)
        End Using
    End Sub

    <Fact>
    Public Sub SnapToClipboard()
        Assert.True(Gadget.GetSnap(0, Wrapper.eSnapMode.ToClipBoard))
    End Sub

    <Fact>
    Public Sub SnapToImageFollowsExtension()
        ' Per these asserts, ".JPG" writes JPEG despite the upper case, while ".jpeg" writes PNG.
        Assert.Equal(ImageFormat.Jpeg, SaveAs("shot.JPG", Function() Gadget.GetSnap(0, Wrapper.eSnapMode.ToImage)))
        Assert.Equal(ImageFormat.Png, SaveAs("shot.jpeg", Function() Gadget.GetSnap(0, Wrapper.eSnapMode.ToImage)))
        ' Escape cancels the dialog, so the snap reports False.
        Answer("Save To Image", "key Escape")
        Assert.False(Gadget.GetSnap(0, Wrapper.eSnapMode.ToImage))
        ' An .emf name is refused: the snap returns False and no file appears.
        Answer("Save To Image", "type " & Path.Combine(Folder, "shot.emf") & " && xdotool key Return")
        Assert.False(Gadget.GetSnap(0, Wrapper.eSnapMode.ToImage))
        Assert.False(File.Exists(Path.Combine(Folder, "shot.emf")))
    End Sub

    <Fact>
    Public Sub ExportsActOnPreview()
        Assert.True(Gadget.GetSnap(0, Wrapper.eSnapMode.ToPreview))
        ' SaveToImage writes the preview taken just above, here as GIF.
        Assert.Equal(ImageFormat.Gif, SaveAs("saved.gif", Function() Gadget.SaveToImage()))
        Assert.True(Gadget.CopyToClipboard())
    End Sub

    <Fact>
    Public Sub PrintScreenKeyReachesHelper()
        Assert.True(Gadget.LoadPrintScreen(Wrapper.eSnapMode.ToPreview))
        Assert.True(Gadget.RegisterGadgetListener(True))
        ' The pauses give the listener time to start and the Print key time to be handled.
        Thread.Sleep(500)
        Process.Start("xdotool", "key Print").WaitForExit()
        Thread.Sleep(500)
        Assert.Equal(Wrapper.eSnapMode.ToClipBoard, Gadget.CheckPrintScreenState())
        Assert.True(Gadget.UnLoadPrintScreen())
        Assert.True(Gadget.RegisterGadgetListener(False))
    End Sub

    <Fact>
    Public Sub SettingsWindowCloses()
        ' Pressing "a" in the settings window closes it, so the call returns True.
        Answer("Helper settings", "key a")
        Assert.True(Gadget.ShowGadgetSettings())
    End Sub

    ''' <summary>
    ''' This runs after every test. File.Delete does not throw when the preview is already gone, and
    ''' the folder is removed recursively.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Gadget.Dispose()
        File.Delete(Preview)
        Directory.Delete(Folder, True)
    End Sub
End Class
