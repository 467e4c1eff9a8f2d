' The program's jobs, through Form1 and mdx9a as the program joins them.
Public Class ProveForm1

    ' Form1 with OnKeyDown in reach, so that a key goes through the form's own KeyDown handling.
    Private Class FormProva
        Inherits Form1

        ''' <summary>
        ''' Presses pile up on the same form, so each expected value depends on the presses before
        ''' it. The field comes back as Object, and callers read .X, .Y or .Z from it late-bound.
        ''' </summary>
        Public Function Premi(ByVal tasto As Keys, ByVal campo As String) As Object
            OnKeyDown(New KeyEventArgs(tasto))
            Return GetType(Form1).GetField(campo, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me)
        End Function
    End Class

    ''' <summary>
    ''' Runs before each test and sets the shared mdx9a.device, which muoviObj, creaMesh and the
    ''' shader helpers all use.
    ''' </summary>
    Public Sub New()
        Using finestra As New Form
            mdx9a.creaSchermo(800, 600, 32, finestra.Handle, True, False, 0, True)
        End Using
    End Sub

    <Fact>
    Public Sub ITastiMuovonoIlPuntoCambianoMEScelgonoLaVista()
        Using f As New FormProva
            ' Each arrow key, Q or A moves punto2 by 5 on one axis. W and S change m by 50, and
            ' keys 1 to 3 set tipo to 0 to 2.
            Assert.Equal(-95.0F, f.Premi(Keys.Up, "punto2").Z)
            Assert.Equal(-90.0F, f.Premi(Keys.Down, "punto2").Z)
            Assert.Equal(-5.0F, f.Premi(Keys.Left, "punto2").X)
            Assert.Equal(0.0F, f.Premi(Keys.Right, "punto2").X)
            Assert.Equal(20.0F, f.Premi(Keys.Q, "punto2").Y)
            Assert.Equal(15.0F, f.Premi(Keys.A, "punto2").Y)
            Assert.Equal(1650.0F, f.Premi(Keys.W, "m"))
            Assert.Equal(1700.0F, f.Premi(Keys.S, "m"))
            Assert.Equal(1, f.Premi(Keys.D2, "tipo"))
            Assert.Equal(2, f.Premi(Keys.D3, "tipo"))
            Assert.Equal(0, f.Premi(Keys.D1, "tipo"))
        End Using
    End Sub

    ' Scaling, then X, Y and Z rotations in degrees, in that order, then translation.
    <Fact>
    Public Sub MuoviObjScalaRuotaInGradiETrasla()
        mdx9a.muoviObj(2, 2, 2, 90, 90, 90, 10, 0, 0)
        ' (0,1,0) is scaled to (0,2,0), then RotationX turns it to (0,0,2), RotationY to (2,0,0)
        ' and RotationZ to (0,2,0), and the translation gives (10,2,0).
        Dim p As Vector3 = Vector3.TransformCoordinate(New Vector3(0, 1, 0), mdx9a.device.Transform.World)
        Assert.Equal(10, p.X, 3)
        Assert.Equal(2, p.Y, 3)
        Assert.Equal(0, p.Z, 3)
    End Sub

    <Fact>
    Public Sub CreaMeshCaricaIMaterialiELeTextureDeiFileDelProgramma()
        Dim mondo As mdx9a.oggX = mdx9a.creaMesh(mdx9a.AppPath & "\mondo.x", True, True, mdx9a.AppPath)
        ' numX 0 means exactly one material. With ambiente set, its ambient copies the diffuse.
        Assert.Equal(0, mondo.numX)
        Assert.Equal(mondo.mat(0).Diffuse, mondo.mat(0).Ambient)
        Assert.NotNull(mondo.tex(0))

        mondo = mdx9a.creaMesh(mdx9a.AppPath & "\mondo.x", False, False, mdx9a.AppPath)
        Assert.Null(mondo.tex(0))
        Assert.NotEqual(mondo.mat(0).Diffuse, mondo.mat(0).Ambient)

        Dim sfera As mdx9a.oggX = mdx9a.creaMesh(mdx9a.AppPath & "\sfera.x", True, True, mdx9a.AppPath)
        Assert.Equal(Color.FromArgb(255, 255, 0, 0), sfera.mat(0).Diffuse)
        Assert.Null(sfera.tex(0))
    End Sub

    <Fact>
    Public Sub UnoShaderMancanteFallisce()
        Assert.NotNull(mdx9a.CompilaPixelShader(mdx9a.AppPath & "\depthPS.txt", "Main", "ps_2_0"))
        ' The missing file's exception comes out of CompilaVertexShader unwrapped.
        Assert.Throws(Of IO.FileNotFoundException)(Function() mdx9a.CompilaVertexShader(mdx9a.AppPath & "\manca.txt", "Main", "vs_2_0"))
    End Sub

End Class
