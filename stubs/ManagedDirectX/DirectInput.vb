' Stand-in for Managed DirectX 9 (Microsoft.DirectX.DirectInput). The mouse is read through
' Windows Forms: X is the cursor's horizontal movement since the previous reading, and each of
' the left, right and middle buttons reads 128 while held, as DirectInput reports them.
Namespace Microsoft.DirectX.DirectInput

    Public NotInheritable Class SystemGuid
        Public Shared ReadOnly Mouse As New Guid("6f1d2b60-d5a0-11cf-bfc7-444553540000")
    End Class

    <Flags()> Public Enum CooperativeLevelFlags
        NonExclusive = 2
        Background = 8
    End Enum

    Public Structure MouseState
        Public X As Integer
        Private buttons() As Byte

        Friend Sub New(ByVal x As Integer, ByVal buttons() As Byte)
            Me.X = x
            Me.buttons = buttons
        End Sub

        Public Function GetMouseButtons() As Byte()
            Return buttons
        End Function
    End Structure

    Public Class Device
        Private lastX As Integer = Control.MousePosition.X

        Public Sub New(ByVal deviceGuid As Guid)
        End Sub

        Public Sub SetCooperativeLevel(ByVal owner As Control, ByVal flags As CooperativeLevelFlags)
        End Sub

        Public Sub Acquire()
            lastX = Control.MousePosition.X
        End Sub

        Public ReadOnly Property CurrentMouseState() As MouseState
            Get
                Dim x As Integer = Control.MousePosition.X
                Dim held As MouseButtons = Control.MouseButtons
                Dim buttons(7) As Byte
                If (held And MouseButtons.Left) <> 0 Then buttons(0) = 128
                If (held And MouseButtons.Right) <> 0 Then buttons(1) = 128
                If (held And MouseButtons.Middle) <> 0 Then buttons(2) = 128
                CurrentMouseState = New MouseState(x - lastX, buttons)
                lastX = x
            End Get
        End Property
    End Class

End Namespace
