' Stand-in for Managed DirectX 9 (Microsoft.DirectX.AudioVideoPlayback): the game only declares
' an Audio field, so the type is empty.
Namespace Microsoft.DirectX.AudioVideoPlayback

    Public Class Audio
    End Class

End Namespace
