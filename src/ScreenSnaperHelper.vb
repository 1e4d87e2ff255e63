Module ScreenSnaperHelper
    ''' <summary>
    ''' Passed as plain integers to Helper.dll, so the numbers must match the helper.
    ''' </summary>
    Public Enum eSnapType
        CT_DESKTOP = 0           ' Whole desktop
        CT_WINDOW = 1            ' Active window
        CT_REGION = 2            ' User selected region
    End Enum

    Public Declare Function SetPrintScreen Lib "Helper.dll" (ByVal pDelegate As MulticastDelegate, _
                                                             ByVal SnapMode As Wrapper.eSnapMode) As Boolean

    ''' <summary>
    ''' Returns a native bitmap handle that Wrapper turns into a Bitmap with Image.FromHbitmap and
    ''' then frees with DeleteObject.
    ''' </summary>
    Public Declare Function GetSnapType Lib "Helper.dll" (ByVal SnapType As eSnapType) As IntPtr

    Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

    Public Declare Function RegisterListener Lib "Helper.dll" (ByVal bRegister As Boolean) As Boolean

    Public Declare Function ShowSettings Lib "Helper.dll" () As Boolean
End Module
