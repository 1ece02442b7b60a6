' A plain stand-in for Managed DirectX (namespace Microsoft.DirectX.DirectInput), written for this project.
' The keyboard reads the keys held on the X display (XQueryKeymap); X keycode less 8 is the DirectInput key code.
Namespace Microsoft.DirectX.DirectInput

    Public Class SystemGuid
        Public Shared ReadOnly Keyboard As New Guid("6F1D2B61-D5A0-11CF-BFC7-444553540000")
    End Class

    Public Enum Key
        Escape = 1 : D1 : D2 : D3 : D4 : D5 : D6 : D7 : D8 : D9 : D0 : Minus : Equals : BackSpace : Tab
        Q = 16 : W : E : R : T : Y : U : I : O : P
        [Return] = 28 : LeftControl : A : S : D : F : G : H : J : K : L : SemiColon
        Grave = 41 : LeftShift : Z = 44 : X : C : V : B : N : M : Comma : Period
        RightShift = 54 : Space = 57
    End Enum

    Public Class KeyboardState
        Private ReadOnly keymap As Byte()
        Friend Sub New(keymap As Byte())
            Me.keymap = keymap
        End Sub
        Default Public ReadOnly Property Item(key As Key) As Boolean
            Get
                Dim k = CInt(key) + 8
                Return k < 256 AndAlso (keymap(k \ 8) And (1 << (k Mod 8))) <> 0
            End Get
        End Property
    End Class

    Public Class Device
        Implements IDisposable

        <System.Runtime.InteropServices.DllImport("libX11")>
        Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
        End Function
        <System.Runtime.InteropServices.DllImport("libX11")>
        Private Shared Function XQueryKeymap(display As IntPtr, <System.Runtime.InteropServices.Out> keys As Byte()) As Integer
        End Function

        Private Shared ReadOnly display As IntPtr = XOpenDisplay(IntPtr.Zero)

        ''' <summary>
        ''' The GUID is ignored, so every Device reads the X keyboard, whereas Managed DirectX opens
        ''' the device that the GUID names.
        ''' </summary>
        Public Sub New(deviceGuid As Guid)
        End Sub
        ''' <summary>
        ''' Empty here, so state reads work on an unacquired device; Managed DirectX throws on such
        ''' reads.
        ''' </summary>
        Public Sub Acquire()
        End Sub
        Public Sub Unacquire()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared Function QueryKeymap() As Byte()
            Dim keys(31) As Byte
            If display <> IntPtr.Zero Then XQueryKeymap(display, keys)
            Return keys
        End Function

        Public Function GetCurrentKeyboardState() As KeyboardState
            Return New KeyboardState(QueryKeymap())
        End Function

        Public Function GetPressedKeys() As Key()
            Dim keys = QueryKeymap(), held As New List(Of Key)
            For k = 8 To 255
                If (keys(k \ 8) And (1 << (k Mod 8))) <> 0 Then held.Add(CType(k - 8, Key))
            Next
            Return held.ToArray()
        End Function
    End Class

End Namespace
