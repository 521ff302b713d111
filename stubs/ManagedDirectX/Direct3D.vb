' Stand-in for Managed DirectX 9 (Microsoft.DirectX.Direct3D). It draws nothing but text: Clear
' fills a back buffer of the window's client size, Font.DrawText writes into it with GDI+ and
' Present copies it onto the window. Meshes and sprites draw nothing; the states keep their values.

Namespace Microsoft.DirectX.Direct3D

    Public Enum DeviceType
        Hardware = 1
    End Enum

    <Flags()> Public Enum CreateFlags
        PureDevice = &H10
        SoftwareVertexProcessing = &H20
        HardwareVertexProcessing = &H40
    End Enum

    Public Enum SwapEffect
        Discard = 1
    End Enum

    Public Enum DepthFormat
        D16 = 80
    End Enum

    ''' <summary>The value is the sample count.</summary>
    Public Enum MultiSampleType
        None = 0
    End Enum

    <Flags()> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum MeshFlags
        Managed = &H220
    End Enum

    <Flags()> Public Enum SpriteFlags
        None = 0
        ObjectSpace = 4
        AlphaBlend = 16
    End Enum

    <Flags()> Public Enum DrawTextFormat
        Center = 1
        VerticalCenter = 4
        SingleLine = 32
        NoClip = 256
    End Enum

    Public Enum TextureFilter
        None = 0
        Point = 1
        Linear = 2
        Anisotropic = 3
        PyramidalQuad = 6
        GaussianQuad = 7
    End Enum

    Public Enum FogMode
        Linear = 3
    End Enum

    Public Class PresentParameters
        Public Windowed As Boolean
        Public SwapEffect As SwapEffect
        Public AutoDepthStencilFormat As DepthFormat
        Public EnableAutoDepthStencil As Boolean
        Public MultiSample As MultiSampleType
    End Class

    Public Structure Material
        Public Diffuse, Ambient, Emissive As Color
    End Structure

    Public Structure ExtendedMaterial
        Public Material3D As Material
        Public TextureFilename As String
    End Structure

    Public Class Transforms
        Public World, View, Projection As Matrix
    End Class

    Public Class RenderStateManager
        Public StencilEnable, FogEnable, Lighting As Boolean
        Public FogColor As Color
        Public FogTableMode As FogMode
        Public FogStart, FogEnd As Single
    End Class

    Public Class SamplerStateManager
        Public MinFilter, MagFilter As TextureFilter
    End Class

    Public Class Device
        Public ReadOnly Transform As New Transforms
        Public ReadOnly RenderState As New RenderStateManager
        Public ReadOnly SamplerState() As SamplerStateManager = {New SamplerStateManager}
        Public ReadOnly PresentationParameters As PresentParameters
        Public Material As Material
        Public Event DeviceReset As EventHandler
        Private ReadOnly window As Control
        Private ReadOnly textures(7) As Texture
        Friend BackBuffer As Bitmap

        ''' <summary>
        ''' Only the window and the first presentation parameters are kept; the adapter, device type
        ''' and behavior flags are ignored, whereas the real constructor creates a Direct3D device
        ''' from them.
        ''' </summary>
        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindow As Control, ByVal behaviorFlags As CreateFlags, ByVal ParamArray presentationParameters() As PresentParameters)
            window = renderWindow
            Me.PresentationParameters = presentationParameters(0)
        End Sub

        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As Texture)
            textures(stage) = texture
        End Sub

        ''' <summary>
        ''' Only the Target flag has an effect here, and the depth and stencil values are ignored,
        ''' unlike Direct3D, which also clears the depth buffer when ZBuffer is set.
        ''' </summary>
        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
            If (flags And ClearFlags.Target) = 0 Then Return
            Dim size As Size = window.ClientSize
            If BackBuffer Is Nothing OrElse BackBuffer.Size <> size Then
                If BackBuffer IsNot Nothing Then BackBuffer.Dispose()
                BackBuffer = New Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height))
            End If
            Using g As Graphics = Graphics.FromImage(BackBuffer)
                g.Clear(color)
            End Using
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        Public Sub Present()
            If BackBuffer Is Nothing Then Return
            Using g As Graphics = window.CreateGraphics()
                g.DrawImageUnscaled(BackBuffer, 0, 0)
            End Using
        End Sub
    End Class

    Public Class Caps
    End Class

    Public Class AdapterInformation
        Public ReadOnly Adapter As Integer
    End Class

    Public Class AdapterListCollection
        Public ReadOnly [Default] As New AdapterInformation
    End Class

    Public NotInheritable Class Manager
        Public Shared ReadOnly Adapters As New AdapterListCollection

        Public Shared Function GetDeviceCaps(ByVal adapter As Integer, ByVal deviceType As DeviceType) As Caps
            Return New Caps
        End Function
    End Class

    Public Class Texture
        Public Sub GenerateMipSubLevels()
        End Sub
    End Class

    Public NotInheritable Class TextureLoader
        ''' <summary>
        ''' Only the file's existence is checked and its contents are never read, whereas the real
        ''' loader decodes the image.
        ''' </summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String) As Texture
            If Not File.Exists(srcFile) Then Throw New FileNotFoundException("Texture file not found.", srcFile)
            Return New Texture
        End Function
    End Class

    Public Class Mesh
        ''' <summary>
        ''' Whatever the file holds, this returns one empty material with no texture name, whereas
        ''' the real loader returns the materials stored in the mesh file.
        ''' </summary>
        Public Shared Function FromFile(ByVal filename As String, ByVal options As MeshFlags, ByVal device As Device, ByRef adjacency As GraphicsStream, ByRef materials As ExtendedMaterial()) As Mesh
            If Not File.Exists(filename) Then Throw New FileNotFoundException("Mesh file not found.", filename)
            adjacency = New GraphicsStream
            materials = New ExtendedMaterial() {New ExtendedMaterial}
            Return New Mesh
        End Function

        Public Shared Function TextFromFont(ByVal device As Device, ByVal font As System.Drawing.Font, ByVal text As String, ByVal deviation As Single, ByVal extrusion As Single) As Mesh
            Return New Mesh
        End Function

        Public Sub DrawSubset(ByVal attributeID As Integer)
        End Sub

        Public Sub ComputeNormals()
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class Sprite
        ''' <summary>A sprite is made on a device, so there has to be one.</summary>
        Public Sub New(ByVal device As Device)
            If device Is Nothing Then Throw New ArgumentNullException("device")
        End Sub

        Public Sub Begin(ByVal flags As SpriteFlags)
        End Sub

        Public Sub Draw(ByVal srcTexture As Texture, ByVal srcRectangle As Rectangle, ByVal center As Vector3, ByVal position As Vector3, ByVal color As Color)
        End Sub

        Public Sub [End]()
        End Sub
    End Class

    Public Class Font
        Private ReadOnly device As Device
        Private ReadOnly font As System.Drawing.Font

        Public Sub New(ByVal device As Device, ByVal font As System.Drawing.Font)
            Me.device = device
            Me.font = font
        End Sub

        ''' <summary>Writes the text into the device's back buffer.</summary>
        Public Function DrawText(ByVal sprite As Sprite, ByVal text As String, ByVal rect As Rectangle, ByVal format As DrawTextFormat, ByVal color As Color) As Integer
            ' The sprite argument is ignored, and the return value is the font's line height, not
            ' the height of the laid-out text that Direct3D returns.
            If device.BackBuffer Is Nothing Then Return 0
            Using g As Graphics = Graphics.FromImage(device.BackBuffer), brush As New SolidBrush(color), sf As New StringFormat
                If (format And DrawTextFormat.Center) <> 0 Then sf.Alignment = StringAlignment.Center
                If (format And DrawTextFormat.VerticalCenter) <> 0 Then sf.LineAlignment = StringAlignment.Center
                If (format And DrawTextFormat.SingleLine) <> 0 Then sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
                If (format And DrawTextFormat.NoClip) <> 0 Then sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoClip
                g.DrawString(text, font, brush, rect, sf)
            End Using
            Return font.Height
        End Function
    End Class

    Public Class Effect
    End Class

End Namespace
