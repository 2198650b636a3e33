' Stand-in for user32.dll (a Windows DLL): the key state comes from the X server through
' XQueryKeymap of libX11; window locking and messages to controls are plain no-ops here.
Imports System.Runtime.InteropServices

Public Module User32

    <DllImport("libX11.so.6")>
    Private Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function

    <DllImport("libX11.so.6")>
    Private Function XQueryKeymap(display As IntPtr, keys As Byte()) As Integer
    End Function

    <DllImport("libX11.so.6")>
    Private Function XKeysymToKeycode(display As IntPtr, keysym As IntPtr) As Byte
    End Function

    Private ReadOnly sperre As New Object
    Private anzeige As IntPtr = IntPtr.Zero

    ' Windows virtual key → X keysym, for the keys the program polls.
    Private ReadOnly keysyms As New Dictionary(Of Integer, Integer) From {
        {&HA2, &HFFE3}, ' VK_LCONTROL → Control_L
        {&H64, &HFFB4}, ' VK_NUMPAD4 → KP_4
        {&H66, &HFFB6}, ' VK_NUMPAD6 → KP_6
        {&H21, &HFF55}, ' VK_PRIOR → Prior
        {&H22, &HFF56}  ' VK_NEXT → Next
    }

    ''' <summary>
    ''' High bit set while the key is held, as Windows reports it; 0 without an X display.
    ''' </summary>
    Public Function GetAsyncKeyState(vKey As Integer) As Short
        Dim keysym As Integer
        If Not keysyms.TryGetValue(vKey, keysym) Then Return 0
        Try
            SyncLock sperre
                If anzeige = IntPtr.Zero Then anzeige = XOpenDisplay(IntPtr.Zero)
                If anzeige = IntPtr.Zero Then Return 0
                Dim code As Integer = XKeysymToKeycode(anzeige, New IntPtr(keysym))
                Dim keymap(31) As Byte
                XQueryKeymap(anzeige, keymap)
                If code <> 0 AndAlso (keymap(code \ 8) And (1 << (code Mod 8))) <> 0 Then Return &H8000S
            End SyncLock
        Catch ex As DllNotFoundException
        End Try
        Return 0
    End Function

    Public Function LockWindowUpdate(hWnd As IntPtr) As Boolean
        Return True
    End Function

    Public Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Return IntPtr.Zero
    End Function

End Module
