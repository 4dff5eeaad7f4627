' Stand-in for the maker's keyboard helper (NORVORA.VirtualKey): it reads the keys held on the X
' display that DISPLAY names, through libX11. Where no display opens, no key counts as held.
Imports System.Runtime.InteropServices

Namespace NORVORA

    Public Class VirtualKey

        Public Enum enumVKey
            VK_SHIFT = &H10
            VK_LCONTROL = &HA2
        End Enum

        Private Const XK_Shift_L As ULong = &HFFE1
        Private Const XK_Shift_R As ULong = &HFFE2
        Private Const XK_Control_L As ULong = &HFFE3

        <DllImport("libX11.so.6")>
        Private Shared Function XOpenDisplay(displayName As IntPtr) As IntPtr
        End Function
        <DllImport("libX11.so.6")>
        Private Shared Function XKeysymToKeycode(display As IntPtr, keysym As ULong) As Byte
        End Function
        <DllImport("libX11.so.6")>
        Private Shared Function XQueryKeymap(display As IntPtr, keys As Byte()) As Integer
        End Function

        ' Opened once, on the first call; Xlib is not thread-safe, so each query holds the lock.
        Private Shared ReadOnly oLock As New Object
        Private Shared ReadOnly oDisplay As IntPtr = OpenDisplay()
        Private Shared ReadOnly oKeyCodes As New Dictionary(Of enumVKey, Byte()) From {
            {enumVKey.VK_SHIFT, KeyCodes(XK_Shift_L, XK_Shift_R)},
            {enumVKey.VK_LCONTROL, KeyCodes(XK_Control_L)}}

        Private Shared Function OpenDisplay() As IntPtr
            Try
                Return XOpenDisplay(IntPtr.Zero)
            Catch ex As DllNotFoundException
                Return IntPtr.Zero
            End Try
        End Function

        Private Shared Function KeyCodes(ParamArray keysyms As ULong()) As Byte()
            If oDisplay = IntPtr.Zero Then Return {}
            Return keysyms.Select(Function(keysym) XKeysymToKeycode(oDisplay, keysym)).ToArray()
        End Function

        ''' <summary>
        ''' True while the key is held.
        ''' </summary>
        Public Shared Function KeyState(key As enumVKey) As Boolean
            If oDisplay = IntPtr.Zero Then Return False
            Dim keymap(31) As Byte
            SyncLock oLock
                XQueryKeymap(oDisplay, keymap)
            End SyncLock
            Return oKeyCodes(key).Any(Function(code) code <> 0 AndAlso (keymap(code \ 8) And (1 << (code Mod 8))) <> 0)
        End Function

    End Class

End Namespace
