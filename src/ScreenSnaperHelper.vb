Module ScreenSnaperHelper
    ''' <summary>
    ''' Returns a GDI bitmap handle that the caller frees with DeleteObject.
    ''' </summary>
    Public Declare Function GetSnapType Lib "ScreenSnaperHelper.dll" Alias "GetSnapType" (ByVal SnapType As eSnapType) As IntPtr
    Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean
    ''' <summary>
    ''' The type of Snap to perform
    ''' </summary>
    Public Enum eSnapType
        ''' <summary>
        ''' Get the desktop as a snap
        ''' </summary>
        CT_DESKTOP
        ''' <summary>
        ''' Get the active window as a snap
        ''' </summary>
        CT_WINDOW
        ''' <summary>
        ''' Get a users selected desktop region  
        ''' </summary>
        CT_REGION
    End Enum
End Module
