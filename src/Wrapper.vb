Option Strict On
Option Explicit On
Option Infer Off
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
<ComClass(Wrapper.ClassId, Wrapper.InterfaceId, Wrapper.EventsId)> _
Public Class Wrapper
    Implements IDisposable

    'This is the GUID that will be used by the visual basic script to recognize our class and it should match with the
    'value you define for ComClass attribute ClassID
    Public Const ClassId As String = "ed869c00-5e06-493c-9bc8-93d77c28195b" ' Public GUID for object.

    'This is the GUID that will be used by the visual basic script to recognize the interface your class implements and it should match with the
    'value you define for ComClass attribute InterfaceID.
    Public Const InterfaceId As String = "eaf8557c-94a2-4732-8b0b-de87afbdeb1e" ' Public GUID for interface.

    'This is the GUID that will be used by the visual basic script to recognize the events you intend to raise and it should match with the
    'value you define for ComClass attribute EventId
    Public Const EventsId As String = "3089529a-6501-428e-bd94-9be14faf7521" ' Public GUID for Events.

    ''' <summary>
    ''' These values cross into Helper.dll through SetPrintScreen and come back through the
    ''' callback, so their numbers must stay fixed.
    ''' </summary>
    Public Enum eSnapMode As Integer
        ToPreview = 0
        ToClipBoard = 1
        ToImage = 2
    End Enum

#Region "Members"
    Private szPath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' The preview file sits in an Images folder beside the application folder, e.g.
    ''' "C:\Gadget\bin" gives "C:\Gadget\Images\PreviewImage.png", and "/opt/Gadget/bin" gives
    ''' "/opt/Gadget/Images/PreviewImage.png".
    ''' </summary>
    Private szPreviewImage As String = IO.Path.Combine(szPath.Substring(0, szPath.LastIndexOf(IO.Path.DirectorySeparatorChar)), "Images", "PreviewImage.png")
    Private obBitmapBackup As Bitmap = Nothing
    Private SnapModeBackup As eSnapMode = eSnapMode.ToClipBoard
#End Region

#Region "Wrapper Methods"
    Public Function RegisterGadgetListener(ByVal bRegister As Boolean) As Boolean
        Return RegisterListener(bRegister)
    End Function

    Public Function ShowGadgetSettings() As Boolean
        Return ShowSettings()
    End Function

    ''' <summary>
    ''' Returns the mode of the last Print Screen capture and resets it to ToClipBoard, so each
    ''' capture is reported once. With no capture since the last call it returns ToClipBoard.
    ''' </summary>
    Public Function CheckPrintScreenState() As eSnapMode
        Dim Mode As eSnapMode = SnapModeBackup
        SnapModeBackup = eSnapMode.ToClipBoard
        Return Mode
    End Function

    Public Function LoadPrintScreen(ByVal SnapMode As eSnapMode) As Boolean
        Dim bSucceeded As Boolean = True
        Try
            ' The delegate is held in a field so it stays reachable while the native helper keeps
            ' its function pointer. A local would let the garbage collector free it.
            obPrintScreenDelegate = New PrintScreenDelegate(AddressOf PrintScreen)
            bSucceeded = SetPrintScreen(obPrintScreenDelegate, SnapMode)
        Catch ex As Exception
            bSucceeded = False
        End Try
        Return bSucceeded
    End Function

    Public Delegate Sub PrintScreenDelegate(ByVal SnapMode As eSnapMode)
    <MarshalAs(UnmanagedType.FunctionPtr)> Private obPrintScreenDelegate As PrintScreenDelegate

    ''' <summary>
    ''' Callback from the native helper after Print Screen has put the image on the clipboard.
    ''' ToClipBoard needs no work because the image is already there. Exceptions are swallowed so
    ''' none reach the native caller.
    ''' </summary>
    Public Sub PrintScreen(ByVal SnapMode As eSnapMode)
        Try
            Dim iData As IDataObject = Clipboard.GetDataObject()
            If (iData.GetDataPresent(DataFormats.Bitmap) = True) Then
                If (obBitmapBackup IsNot Nothing) Then
                    obBitmapBackup.Dispose()
                End If
                ' Cloned so the kept bitmap is an independent copy of the clipboard object.
                obBitmapBackup = CType(CType(iData.GetData(DataFormats.Bitmap), Bitmap).Clone(), Bitmap)
                If (SnapMode = eSnapMode.ToPreview) Then
                    SnapToPreview(obBitmapBackup)
                ElseIf (SnapMode = eSnapMode.ToImage) Then
                    SnapToImage(obBitmapBackup)
                End If
                ' The mode is recorded only when a bitmap was found on the clipboard.
                SnapModeBackup = SnapMode
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function UnLoadPrintScreen() As Boolean
        Dim bSucceeded As Boolean = True
        Try
            ' A Nothing delegate is passed in place of the callback.
            bSucceeded = SetPrintScreen(Nothing, eSnapMode.ToPreview)
        Catch ex As Exception
            bSucceeded = False
        End Try
        Return bSucceeded
    End Function

    ''' <summary>
    ''' SnapType is passed through unchecked: 0 whole desktop, 1 active window, 2 user region. A
    ''' failed capture or a bad handle ends in an exception and returns False.
    ''' </summary>
    Public Function GetSnap(ByVal SnapType As Integer, ByVal SnapMode As eSnapMode) As Boolean
        Dim bSucceeded As Boolean = True
        Try
            If (obBitmapBackup IsNot Nothing) Then
                obBitmapBackup.Dispose()
            End If
            Dim hBitmap As IntPtr = ScreenSnaperHelper.GetSnapType(CType(SnapType, ScreenSnaperHelper.eSnapType))
            obBitmapBackup = Image.FromHbitmap(hBitmap)
            ' FromHbitmap copies the bitmap, so the helper's handle is freed here.
            ScreenSnaperHelper.DeleteObject(hBitmap)
            If (obBitmapBackup IsNot Nothing) Then
                Select Case (SnapMode)
                    Case eSnapMode.ToPreview
                        bSucceeded = SnapToPreview(obBitmapBackup)
                    Case eSnapMode.ToClipBoard
                        bSucceeded = SnapToClipboard(obBitmapBackup)
                    Case eSnapMode.ToImage
                        bSucceeded = SnapToImage(obBitmapBackup)
                    Case Else
                        bSucceeded = False
                End Select
            Else
                bSucceeded = False
            End If
        Catch ex As Exception
            bSucceeded = False
        End Try
        Return bSucceeded
    End Function

    ''' <summary>
    ''' Both exports reload the preview file, so they act on the last image saved as preview, not on
    ''' the last capture in memory. A missing preview file returns False.
    ''' </summary>
    Public Function SaveToImage() As Boolean
        Return LoadPreviewImage() AndAlso SnapToImage(obBitmapBackup)
    End Function

    Public Function CopyToClipboard() As Boolean
        Return LoadPreviewImage() AndAlso SnapToClipboard(obBitmapBackup)
    End Function

    Private Function LoadPreviewImage() As Boolean
        Dim bSucceeded As Boolean = True
        Try
            If (obBitmapBackup IsNot Nothing) Then
                obBitmapBackup.Dispose()
            End If
            ' Image.FromFile keeps the file open until this bitmap is disposed.
            obBitmapBackup = CType(Image.FromFile(szPreviewImage), Bitmap)
            If (obBitmapBackup Is Nothing) Then
                bSucceeded = False
            End If
        Catch ex As Exception
            bSucceeded = False
        End Try
        Return bSucceeded
    End Function
#End Region

#Region "Snap"
    ''' <summary>
    ''' Overwrites the preview file each time. A Nothing bitmap fails inside the Try and returns
    ''' False.
    ''' </summary>
    Public Function SnapToPreview(ByRef obBitmap As Bitmap) As Boolean
        Dim bSucceeded As Boolean = True
        Try
            obBitmap.Save(szPreviewImage, Imaging.ImageFormat.Png)
        Catch ex As Exception
            bSucceeded = False
        End Try
        Return bSucceeded
    End Function

    Private Function SnapToClipboard(ByRef obBitmap As Bitmap) As Boolean
        Dim bSucceeded As Boolean = True
        Try
            If (obBitmap IsNot Nothing) Then
                'Write to clipboard the Snap
                Clipboard.SetDataObject(obBitmap, True)
            Else
                bSucceeded = False
            End If
        Catch ex As Exception
            bSucceeded = False
        End Try
        Return bSucceeded
    End Function

    ''' <summary>
    ''' Returns False when the user cancels, when no encoder writes the chosen format (the metafiles
    ''' .emf and .wmf), as well as on failure.
    ''' </summary>
    Private Function SnapToImage(ByRef obBitmap As Bitmap) As Boolean
        Dim bSucceeded As Boolean = True
        Dim SFD As SaveFileDialog = Nothing
        Dim Format As Imaging.ImageFormat = Nothing
        Try
            ' Save the member image
            SFD = New SaveFileDialog()
            With SFD
                .Title = "Screen Snaper (Save To Image)"
                .OverwritePrompt = True
                ' FilterIndex is 1-based, so the first entry, Bitmap, is preselected.
                .FilterIndex = 1
                .FileName = "Screen Snaper Image"
                .DefaultExt = "bmp"
                .Filter = "Bitmap Image (*.bmp)|*.bmp|Enhanced Metafile (*.emf)|*.emf|" & _
                          "Graphics Interchange Format (*.gif)|*.gif|Joint Photographic Experts Group (*.jpg)|*.jpg|" & _
                          "Portable Network Graphics (*.png)|*.png|Tag Image File Format (*.tif)|*.tif|Windows Metafile (*.wmf)|*.wmf"
            End With
            If (SFD.ShowDialog() = DialogResult.OK) Then
                Format = GetImageFormat(SFD.FileName)
                ' Saved with a format that has no encoder, the file would get PNG data.
                If (obBitmap IsNot Nothing AndAlso Array.Exists(Imaging.ImageCodecInfo.GetImageEncoders(), Function(Codec As Imaging.ImageCodecInfo) Codec.FormatID = Format.Guid)) Then
                    obBitmap.Save(SFD.FileName, Format)
                Else
                    bSucceeded = False
                End If
            Else
                bSucceeded = False
            End If
        Catch ex As Exception
            bSucceeded = False
        Finally
            If (SFD IsNot Nothing) Then
                SFD.Dispose()
                SFD = Nothing
            End If
        End Try
        Return bSucceeded
    End Function

    ''' <summary>
    ''' Matching is case-insensitive, e.g. "Shot.JPG" gives Jpeg. ".png" and any extension not
    ''' listed, such as ".jpeg", fall back to Png.
    ''' </summary>
    Private Function GetImageFormat(ByVal FileName As String) As Imaging.ImageFormat
        Dim Format As Imaging.ImageFormat = Imaging.ImageFormat.Png
        FileName = FileName.ToLower()
        With FileName
            If (.EndsWith(".bmp") = True) Then
                Format = Imaging.ImageFormat.Bmp
            ElseIf (.EndsWith(".emf") = True) Then
                Format = Imaging.ImageFormat.Emf
            ElseIf (.EndsWith(".gif") = True) Then
                Format = Imaging.ImageFormat.Gif
            ElseIf (.EndsWith(".jpg") = True) Then
                Format = Imaging.ImageFormat.Jpeg
            ElseIf (.EndsWith(".tif") = True) Then
                Format = Imaging.ImageFormat.Tiff
            ElseIf (.EndsWith(".wmf") = True) Then
                Format = Imaging.ImageFormat.Wmf
            End If
        End With
        Return Format
    End Function
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Is disposing then dispose our managed resources
                If (obBitmapBackup IsNot Nothing) Then
                    obBitmapBackup.Dispose()
                    obBitmapBackup = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so the bitmap is released at most once.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region
End Class
