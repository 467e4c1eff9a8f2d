' Stand-in for Managed DirectX 9 (Microsoft.DirectX and Microsoft.DirectX.Direct3D), which needs
' Windows' Direct3D and a GPU. It holds only what depthOfFieldHLSL calls, under Managed DirectX's
' names. It runs no shader and fills no triangle: targets are System.Drawing bitmaps, a mesh is
' drawn as a dot at its world origin, and the matrix maths is System.Numerics'.
Namespace Microsoft.DirectX

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal valueX As Single, ByVal valueY As Single, ByVal valueZ As Single)
            X = valueX
            Y = valueY
            Z = valueZ
        End Sub

        Friend Function Numerico() As Numerics.Vector3
            Return New Numerics.Vector3(X, Y, Z)
        End Function

        ' (X, Y, Z, 1) times the matrix, divided by w.
        Public Shared Function TransformCoordinate(ByVal source As Vector3, ByVal sourceMatrix As Matrix) As Vector3
            Dim v As Numerics.Vector4 = Numerics.Vector4.Transform(source.Numerico(), sourceMatrix.m)
            Return New Vector3(v.X / v.W, v.Y / v.W, v.Z / v.W)
        End Function
    End Structure

    ' Row vectors times the matrix, as in Direct3D and System.Numerics alike.
    Public Structure Matrix
        Friend m As Numerics.Matrix4x4

        Public Shared ReadOnly Identity As New Matrix(Numerics.Matrix4x4.Identity)

        Friend Sub New(ByVal valore As Numerics.Matrix4x4)
            m = valore
        End Sub

        Public Sub Invert()
            Numerics.Matrix4x4.Invert(m, m)
        End Sub

        Public Sub MultiplyTranspose(ByVal source As Matrix)
            m = Numerics.Matrix4x4.Transpose(m * source.m)
        End Sub

        Public Shared Operator *(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Return New Matrix(left.m * right.m)
        End Operator

        Public Shared Function Multiply(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Return left * right
        End Function

        ' The right-handed look-at towards the target mirrored through the eye is the left-handed one.
        Public Shared Function LookAtLH(ByVal cameraPosition As Vector3, ByVal cameraTarget As Vector3, ByVal cameraUpVector As Vector3) As Matrix
            Dim occhio As Numerics.Vector3 = cameraPosition.Numerico()
            Return New Matrix(Numerics.Matrix4x4.CreateLookAt(occhio, 2 * occhio - cameraTarget.Numerico(), cameraUpVector.Numerico()))
        End Function

        ' Left-handed: z is flipped before the right-handed projection.
        Public Shared Function PerspectiveFovLH(ByVal fieldOfViewY As Single, ByVal aspectRatio As Single, ByVal znearPlane As Single, ByVal zfarPlane As Single) As Matrix
            Return New Matrix(Numerics.Matrix4x4.CreateScale(1, 1, -1) * Numerics.Matrix4x4.CreatePerspectiveFieldOfView(fieldOfViewY, aspectRatio, znearPlane, zfarPlane))
        End Function

        Public Shared Function Scaling(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Return New Matrix(Numerics.Matrix4x4.CreateScale(x, y, z))
        End Function

        Public Shared Function RotationX(ByVal angle As Single) As Matrix
            Return New Matrix(Numerics.Matrix4x4.CreateRotationX(angle))
        End Function

        Public Shared Function RotationY(ByVal angle As Single) As Matrix
            Return New Matrix(Numerics.Matrix4x4.CreateRotationY(angle))
        End Function

        Public Shared Function RotationZ(ByVal angle As Single) As Matrix
            Return New Matrix(Numerics.Matrix4x4.CreateRotationZ(angle))
        End Function

        Public Shared Function Translation(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Return New Matrix(Numerics.Matrix4x4.CreateTranslation(x, y, z))
        End Function
    End Structure

End Namespace

Namespace Microsoft.DirectX.Direct3D

    Public Enum Format
        X8R8G8B8
        R5G6B5
    End Enum

    Public Enum DepthFormat
        D16
    End Enum

    Public Enum Usage
        RenderTarget
    End Enum

    Public Enum Pool
        [Default]
    End Enum

    Public Enum TextureFilter
        Linear
    End Enum

    Public Enum LightType
        Directional
    End Enum

    <Flags()> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum Filter
        None
    End Enum

    Public Enum PrimitiveType
        TriangleList
    End Enum

    Public Enum DrawTextFormat
        WordBreak
    End Enum

    <Flags()> Public Enum VertexFormats
        Transformed = 4
        Texture1 = 256
    End Enum

    Public Enum MeshFlags
        Managed
    End Enum

    Public Enum ShaderFlags
        None
    End Enum

    Public Enum SwapEffect
        Discard
    End Enum

    Public Enum PresentInterval
        One
        Immediate
    End Enum

    Public Enum DeviceType
        Hardware
    End Enum

    Public Enum CreateFlags
        SoftwareVertexProcessing
    End Enum

    Public Enum DeclarationType
        Float2
        Float3
    End Enum

    Public Enum DeclarationMethod
        [Default]
    End Enum

    Public Enum DeclarationUsage
        Position
        Normal
        TextureCoordinate
    End Enum

    Public Structure Viewport
        Public Width, Height As Integer
        Public MaxZ As Single
    End Structure

    Public Structure Material
        Public Diffuse, Ambient As Color
    End Structure

    Public Structure ExtendedMaterial
        Public Material3D As Material
        Public TextureFilename As String
    End Structure

    Public NotInheritable Class CustomVertex
        Public Structure TransformedTextured
            Public X, Y, Z, Rhw, Tu, Tv As Single
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Texture1
        End Structure
    End Class

    Public Structure VertexElement
        Public DeclarationUsage As DeclarationUsage

        Public Shared ReadOnly VertexDeclarationEnd As VertexElement

        Public Sub New(ByVal stream As Short, ByVal offset As Short, ByVal declType As DeclarationType, ByVal declMethod As DeclarationMethod, ByVal declUsage As DeclarationUsage, ByVal usageIndex As Byte)
            DeclarationUsage = declUsage
        End Sub
    End Structure

    Public Class VertexDeclaration
        Public Sub New(ByVal device As Device, ByVal elements() As VertexElement)
        End Sub
    End Class

    Public Class PresentParameters
        Public Windowed, EnableAutoDepthStencil As Boolean
        Public SwapEffect As SwapEffect
        Public BackBufferWidth, BackBufferHeight As Integer
        Public BackBufferFormat As Format
        Public PresentationInterval As PresentInterval
        Public AutoDepthStencilFormat As DepthFormat
    End Class

    Public Class Light
        Public Enabled As Boolean
        Public Type As LightType
        Public Diffuse As Color
        Public Direction As Vector3

        Public Sub Commit()
        End Sub
    End Class

    Public Class SamplerStateManager
        Public MagFilter, MinFilter As TextureFilter
    End Class

    Public Class RenderStateManager
        Public Lighting, ZBufferEnable As Boolean
        Public Ambient As Color
    End Class

    Public Class Transforms
        Public World As Matrix = Matrix.Identity
        Public View As Matrix = Matrix.Identity
        Public Projection As Matrix = Matrix.Identity
    End Class

    Public Class Device
        Public Transform As New Transforms
        Public RenderState As New RenderStateManager
        Public Lights() As Light = {New Light}
        Public SamplerState() As SamplerStateManager = {New SamplerStateManager, New SamplerStateManager}
        Public Viewport As Viewport
        Public Material As Material
        Public VertexShader As VertexShader
        Public PixelShader As PixelShader
        Public VertexDeclaration As VertexDeclaration
        Public VertexFormat As VertexFormats
        Friend backBuffer, target As Bitmap
        Private finestra As IntPtr
        Private textures(1) As BaseTexture

        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindowHandle As IntPtr, ByVal behaviorFlags As CreateFlags, ByVal ParamArray presentationParameters() As PresentParameters)
            finestra = renderWindowHandle
            ' Only the back-buffer width and height are used, and the bitmap is always 32-bit
            ' ARGB. BackBufferFormat, the adapter, the device type and the flags are ignored,
            ' while Direct3D checks them against the hardware.
            backBuffer = New Bitmap(presentationParameters(0).BackBufferWidth, presentationParameters(0).BackBufferHeight)
            target = backBuffer
            Viewport.Width = backBuffer.Width
            Viewport.Height = backBuffer.Height
            Viewport.MaxZ = 1
        End Sub

        ''' <summary>
        ''' This paints only the current target. The ZBuffer flag, zdepth and stencil do nothing
        ''' here, while Direct3D also clears the depth buffer when ZBuffer is set.
        ''' </summary>
        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
            Using g As Graphics = Graphics.FromImage(target)
                g.Clear(color)
            End Using
        End Sub

        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As BaseTexture)
            ' Only stages 0 and 1 exist, so a higher stage throws IndexOutOfRangeException.
            ' Direct3D accepts every stage the hardware offers.
            textures(stage) = texture
        End Sub

        ''' <summary>
        ''' The body is empty, so no shader constant is stored. In Direct3D these registers feed the
        ''' vertex shader.
        ''' </summary>
        Public Sub SetVertexShaderConstant(ByVal startRegister As Integer, ByVal constantData As Array)
        End Sub

        ''' <summary>
        ''' BeginScene and EndScene do nothing and check nothing. Direct3D rejects a nested
        ''' BeginScene and an EndScene without one.
        ''' </summary>
        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        ' The stage-0 texture over the rectangle that the transformed vertices span.
        Public Sub DrawUserPrimitives(ByVal primitiveType As PrimitiveType, ByVal primitiveCount As Integer, ByVal vertexStreamZeroData As Object)
            Dim v() As CustomVertex.TransformedTextured = vertexStreamZeroData
            Dim x As Single = v.Min(Function(p) p.X), y As Single = v.Min(Function(p) p.Y)
            Using g As Graphics = Graphics.FromImage(target)
                g.DrawImage(textures(0).bmp, x, y, v.Max(Function(p) p.X) - x, v.Max(Function(p) p.Y) - y)
            End Using
        End Sub

        ' The back buffer, stretched over the window's client area.
        Public Sub Present()
            Dim controllo As Control = Control.FromHandle(finestra)
            Using g As Graphics = controllo.CreateGraphics()
                g.DrawImage(backBuffer, controllo.ClientRectangle)
            End Using
        End Sub
    End Class

    Public Class RenderToSurface
        Private device As Device

        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal format As Format, ByVal depthStencil As Boolean, ByVal depthStencilFormat As DepthFormat)
            Me.device = device
        End Sub

        Public Sub BeginScene(ByVal renderSurface As Surface, ByVal viewPort As Viewport)
            ' The viewport is ignored and drawing goes straight into the texture's own bitmap.
            ' EndScene's filter is ignored too, so no mip levels are made.
            device.target = renderSurface.bmp
        End Sub

        Public Sub EndScene(ByVal mipFilter As Filter)
            device.target = device.backBuffer
        End Sub
    End Class

    Public Class Surface
        Friend bmp As Bitmap
    End Class

    Public MustInherit Class BaseTexture
        Friend bmp As Bitmap
    End Class

    Public Class Texture
        Inherits BaseTexture

        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal numLevels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool)
            bmp = New Bitmap(width, height)
        End Sub

        Friend Sub New(ByVal immagine As Bitmap)
            bmp = immagine
        End Sub

        Public Function GetSurfaceLevel(ByVal level As Integer) As Surface
            Return New Surface With {.bmp = bmp}
        End Function
    End Class

    Public NotInheritable Class TextureLoader
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String) As Texture
            Return New Texture(New Bitmap(srcFile))
        End Function
    End Class

    Public Class Mesh
        Private device As Device

        ' Reads a text .x file: an ExtendedMaterial for each Material in it, in order, with the
        ' diffuse colour (its first four numbers, RGBA) and the texture file name.
        Public Shared Function FromFile(ByVal filename As String, ByVal options As MeshFlags, ByVal device As Device, ByRef materials() As ExtendedMaterial) As Mesh
            Dim trovati As MatchCollection = Regex.Matches(IO.File.ReadAllText(filename), "\bMaterial\b[^{]*\{([^{}]*)(?:\{\s*""([^""]*)"")?")
            ReDim materials(trovati.Count - 1)
            For i As Integer = 0 To trovati.Count - 1
                Dim c As MatchCollection = Regex.Matches(trovati(i).Groups(1).Value, "[-\d.]+")
                materials(i).Material3D.Diffuse = Color.FromArgb(Val(c(3).Value) * 255, Val(c(0).Value) * 255, Val(c(1).Value) * 255, Val(c(2).Value) * 255)
                materials(i).TextureFilename = trovati(i).Groups(2).Value
            Next
            Return New Mesh With {.device = device}
        End Function

        ' A small dot in the material's diffuse colour at the object's world origin.
        Public Sub DrawSubset(ByVal attributeId As Integer)
            Dim p As Vector3 = Vector3.TransformCoordinate(New Vector3, device.Transform.World * device.Transform.View * device.Transform.Projection)
            Dim t As Bitmap = device.target
            Using g As Graphics = Graphics.FromImage(t), pennello As New SolidBrush(device.Material.Diffuse)
                g.FillEllipse(pennello, (p.X + 1) * t.Width / 2 - 5, (1 - p.Y) * t.Height / 2 - 5, 10, 10)
            End Using
        End Sub
    End Class

    Public Class GraphicsStream
        Inherits IO.MemoryStream

        Public Sub New(ByVal dati() As Byte)
            MyBase.New(dati)
        End Sub
    End Class

    Public Class Include
    End Class

    ' Reads the HLSL source and compiles nothing.
    Public NotInheritable Class ShaderLoader
        Public Shared Function CompileShaderFromFile(ByVal sourceFile As String, ByVal functionName As String, ByVal includeFile As Include, ByVal profile As String, ByVal flags As ShaderFlags) As GraphicsStream
            Return New GraphicsStream(IO.File.ReadAllBytes(sourceFile))
        End Function
    End Class

    Public Class VertexShader
        ''' <summary>
        ''' Any stream is accepted, even the HLSL text that this stub's ShaderLoader returns.
        ''' Direct3D rejects code that is not compiled shader bytecode.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal functionCode As GraphicsStream)
        End Sub
    End Class

    Public Class PixelShader
        Public Sub New(ByVal device As Device, ByVal functionCode As GraphicsStream)
        End Sub
    End Class

    Public Class Sprite
    End Class

    Public Class Font
        Private device As Device
        Private carattere As System.Drawing.Font

        Public Sub New(ByVal device As Device, ByVal font As System.Drawing.Font)
            Me.device = device
            carattere = font
        End Sub

        ' System.Drawing wraps at word breaks within the rectangle.
        Public Sub DrawText(ByVal sprite As Sprite, ByVal text As String, ByVal rect As Rectangle, ByVal format As DrawTextFormat, ByVal color As Color)
            Using g As Graphics = Graphics.FromImage(device.target), pennello As New SolidBrush(color)
                g.DrawString(text, carattere, pennello, rect)
            End Using
        End Sub
    End Class

End Namespace
