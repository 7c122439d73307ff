' Stand-in for the Windows shell library: the CSIDL numbers of the special folders, and the
' registration of a TVDragWrapper as the drop target of a window.
Public Class ShellDll

    Public Enum CSIDL As Integer
        DESKTOP = 0
        PROGRAMS = 2
        CONTROLS = 3
        PRINTERS = 4
        PERSONAL = 5
        FAVORITES = 6
        STARTUP = 7
        RECENT = 8
        SENDTO = 9
        STARTMENU = 11
        MYDOCUMENTS = 12
        MYMUSIC = 13
        MYVIDEO = 14
        DESKTOPDIRECTORY = 16
        DRIVES = 17
        NETWORK = 18
        APPDATA = 26
        INTERNET_CACHE = 32
        COOKIES = 33
        HISTORY = 34
        WINDOWS = 36
        SYSTEM = 37
        PROGRAM_FILES = 38
        MYPICTURES = 39
        PROFILE = 40
        SYSTEMX86 = 41
        ADMINTOOLS = 48
    End Enum

    Private Const DRAGDROP_E_NOTREGISTERED As Integer = &H80040100
    Private Const DRAGDROP_E_ALREADYREGISTERED As Integer = &H80040101
    Private Shared Targets As New Dictionary(Of IntPtr, TVDragWrapper)

    ''' <summary>
    ''' OLE's RegisterDragDrop calls the target's IDropTarget methods itself. This stub only
    ''' attaches the target to the control's Windows Forms drag events.
    ''' </summary>
    Public Shared Function RegisterDragDrop(ByVal hwnd As IntPtr, ByVal target As TVDragWrapper) As Integer
        If Targets.ContainsKey(hwnd) Then Return DRAGDROP_E_ALREADYREGISTERED
        Targets(hwnd) = target
        target.Hook(Control.FromHandle(hwnd))
        Return 0
    End Function

    Public Shared Function RevokeDragDrop(ByVal hwnd As IntPtr) As Integer
        Dim target As TVDragWrapper = Nothing
        If Not Targets.TryGetValue(hwnd, target) Then Return DRAGDROP_E_NOTREGISTERED
        Targets.Remove(hwnd)
        target.Unhook()
        Return 0
    End Function

End Class
