' The Managed DirectX helpers that Form1 calls: the device, the meshes, the shaders and the font.
Public Module mdx9a

    Public device As Device

    ' The program's folder, without a trailing separator.
    Public AppPath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)

    ' Position, normal and one texture coordinate.
    Public standardVertexD As VertexDeclaration

    ' A mesh with its materials and, for each subset, the texture that its material names.
    Public Class oggX
        Public mesh As Mesh
        ' The last subset index.
        Public numX As Integer
        Public mat() As Material
        Public tex() As Texture
    End Class

    Public Sub creaSchermo(ByVal larghezza As Integer, ByVal altezza As Integer, ByVal bit As Integer, ByVal handle As IntPtr, ByVal finestra As Boolean, ByVal vsync As Boolean, ByVal adattatore As Integer, ByVal zbuffer As Boolean)
        Dim parametri As New PresentParameters
        parametri.BackBufferWidth = larghezza
        parametri.BackBufferHeight = altezza
        parametri.BackBufferFormat = IIf(bit = 32, Format.X8R8G8B8, Format.R5G6B5)
        parametri.Windowed = finestra
        parametri.SwapEffect = SwapEffect.Discard
        parametri.PresentationInterval = IIf(vsync, PresentInterval.One, PresentInterval.Immediate)
        parametri.EnableAutoDepthStencil = zbuffer
        parametri.AutoDepthStencilFormat = DepthFormat.D16
        device = New Device(adattatore, DeviceType.Hardware, handle, CreateFlags.SoftwareVertexProcessing, parametri)
    End Sub

    ' What Form1 relies on but never sets: the projection (the camera stands about 500 units from
    ' the scene), the z-buffer and standardVertexD.
    Public Sub iniziatutto()
        device.Transform.Projection = Matrix.PerspectiveFovLH(Math.PI / 4, device.Viewport.Width / device.Viewport.Height, 1, 1000)
        device.RenderState.ZBufferEnable = True
        standardVertexD = New VertexDeclaration(device, New VertexElement() {
            New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0),
            New VertexElement(0, 12, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0),
            New VertexElement(0, 24, DeclarationType.Float2, DeclarationMethod.Default, DeclarationUsage.TextureCoordinate, 0),
            VertexElement.VertexDeclarationEnd})
    End Sub

    Public Function CompilaVertexShader(ByVal file As String, ByVal entrata As String, ByVal profilo As String) As VertexShader
        Return New VertexShader(device, ShaderLoader.CompileShaderFromFile(file, entrata, Nothing, profilo, ShaderFlags.None))
    End Function

    Public Function CompilaPixelShader(ByVal file As String, ByVal entrata As String, ByVal profilo As String) As PixelShader
        Return New PixelShader(device, ShaderLoader.CompileShaderFromFile(file, entrata, Nothing, profilo, ShaderFlags.None))
    End Function

    ' With texture, each material's texture is loaded from cartella. With ambiente, each material's
    ' ambient takes its diffuse colour, so that the ambient light lights it.
    Public Function creaMesh(ByVal file As String, ByVal texture As Boolean, ByVal ambiente As Boolean, ByVal cartella As String) As oggX
        Dim ogg As New oggX
        Dim materiali() As ExtendedMaterial = Nothing
        ogg.mesh = Mesh.FromFile(file, MeshFlags.Managed, device, materiali)
        ogg.numX = materiali.Length - 1
        ReDim ogg.mat(ogg.numX), ogg.tex(ogg.numX)
        For i As Integer = 0 To ogg.numX
            ogg.mat(i) = materiali(i).Material3D
            If ambiente Then ogg.mat(i).Ambient = ogg.mat(i).Diffuse
            If texture AndAlso materiali(i).TextureFilename <> "" Then ogg.tex(i) = TextureLoader.FromFile(device, IO.Path.Combine(cartella, materiali(i).TextureFilename))
        Next
        Return ogg
    End Function

    Public Function creaFont(ByVal carattere As System.Drawing.Font) As Direct3D.Font
        Return New Direct3D.Font(device, carattere)
    End Function

    ' Scaling, then rotation about X, Y and Z (in degrees), then translation.
    Public Sub muoviObj(ByVal sx As Single, ByVal sy As Single, ByVal sz As Single, ByVal rx As Single, ByVal ry As Single, ByVal rz As Single, ByVal tx As Single, ByVal ty As Single, ByVal tz As Single)
        Dim radianti As Single = Math.PI / 180
        device.Transform.World = Matrix.Scaling(sx, sy, sz) * Matrix.RotationX(rx * radianti) * Matrix.RotationY(ry * radianti) * Matrix.RotationZ(rz * radianti) * Matrix.Translation(tx, ty, tz)
    End Sub

End Module
