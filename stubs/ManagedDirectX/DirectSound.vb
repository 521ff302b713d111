' Stand-in for Managed DirectX 9 (Microsoft.DirectX.DirectSound). It plays nothing: a buffer
' reads its sample rate from the WAV file's header and keeps the values set on it.

Namespace Microsoft.DirectX.DirectSound

    Public Enum CooperativeLevel
        Normal = 1
    End Enum

    <Flags()> Public Enum BufferPlayFlags
        [Default] = 0
        Looping = 1
    End Enum

    Public Class Device
        Public Sub SetCooperativeLevel(ByVal owner As Control, ByVal level As CooperativeLevel)
        End Sub
    End Class

    Public Class BufferDescription
        Public Control3D, GlobalFocus, ControlEffects, ControlFrequency, ControlVolume As Boolean
    End Class

    Public Structure WaveFormat
        Public SamplesPerSecond As Integer
    End Structure

    Public Structure BufferStatus
        Public Playing As Boolean
    End Structure

    Public Structure EffectDescription
        Public GuidEffectClass As Guid
    End Structure

    Public NotInheritable Class DSoundHelper
        Public Shared ReadOnly StandardCompressorGuid As New Guid("ef011f79-4000-406d-87af-bffb3fc39d57")
    End Class

    Public Class SecondaryBuffer
        Public ReadOnly Format As WaveFormat
        Public Frequency As Integer
        Private playing As Boolean
        Private effects() As EffectDescription

        ''' <summary>Finds the RIFF file's "fmt " chunk; the sample rate follows its format tag
        ''' and channel count.</summary>
        Public Sub New(ByVal fileName As String, ByVal desc As BufferDescription, ByVal parent As Device)
            Using r As New BinaryReader(File.OpenRead(fileName))
                r.BaseStream.Position = 12
                Do
                    Dim id As String = New String(r.ReadChars(4))
                    Dim size As Integer = r.ReadInt32()
                    If id = "fmt " Then Exit Do
                    r.BaseStream.Position += size
                Loop
                r.ReadInt32()
                Format.SamplesPerSecond = r.ReadInt32()
            End Using
            Frequency = Format.SamplesPerSecond
        End Sub

        Public ReadOnly Property Status() As BufferStatus
            Get
                Return New BufferStatus With {.Playing = playing}
            End Get
        End Property

        Public Sub SetCurrentPosition(ByVal newPosition As Integer)
        End Sub

        ''' <summary>
        ''' Playing stays true until Stop is called, even without Looping, whereas a real
        ''' non-looping buffer stops reporting Playing once it reaches its end.
        ''' </summary>
        Public Sub Play(ByVal priority As Integer, ByVal flags As BufferPlayFlags)
            playing = True
        End Sub

        Public Sub [Stop]()
            playing = False
        End Sub

        Public Sub SetEffects(ByVal effects() As EffectDescription)
            Me.effects = effects
        End Sub
    End Class

    Public Class Buffer3D
        Public Position As Vector3

        Public Sub New(ByVal buffer As SecondaryBuffer)
        End Sub
    End Class

End Namespace
