' A plain stand-in for Managed DirectX (namespace Microsoft.DirectX.DirectSound), written for this project. It plays nothing.
Namespace Microsoft.DirectX.DirectSound

    Public Structure Speakers
        Public Surround As Boolean
    End Structure

    Public Class Device
        Implements IDisposable
        Public Property SpeakerConfig As Speakers
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Buffer
    End Class

End Namespace
