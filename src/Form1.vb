''' <summary>
''' Implements a depth-of-field style demo on the mdx9a helpers. Each frame, the world mesh and a
''' sphere are drawn twice into 512 by 512 render-target textures, then a screen-sized quad shows
''' one or both of them. The first pass uses fixed-function lighting and the meshes' own textures
''' and fills texture1. The second pass draws the same geometry through the normalVS vertex shader
''' into texture2, fed a transposed transform, a focus point and the value m. Form1_Load sets up the
''' device and enters mainloop, which never returns, while KeyDown edits punto2, m and tipo, which
''' the loop reads on its next frame.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' One RenderToSurface serves both offscreen passes; it owns the 16-bit depth buffer, and each
    ''' BeginScene points it at surface1 or surface2.
    ''' </summary>
    Private renderT1 As Microsoft.DirectX.Direct3D.RenderToSurface


    Private texture1 As Microsoft.DirectX.Direct3D.Texture
    ''' <summary>
    ''' Level 0 of texture1, so drawing into it fills the texture the screen quad later samples.
    ''' </summary>
    Private surface1 As Microsoft.DirectX.Direct3D.Surface

    Private vShad1 As Microsoft.DirectX.Direct3D.VertexShader
    Private pShad1 As Microsoft.DirectX.Direct3D.PixelShader

    Private texture2 As Microsoft.DirectX.Direct3D.Texture
    Private surface2 As Microsoft.DirectX.Direct3D.Surface

    ''' <summary>
    ''' Edge length in pixels of both render textures, the RenderToSurface and the offscreen
    ''' viewport; all of them must agree, so change it only here.
    ''' </summary>
    Private dime_T As Integer = 512

    Private oggetto As mdx9a.oggX

    ''' <summary>
    ''' Six pretransformed vertices forming two triangles that cover the back-buffer viewport, with
    ''' texture coordinates running from 0 to 1.
    ''' </summary>
    Private vertici(5) As Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured

    Private dichiar As Microsoft.DirectX.Direct3D.VertexDeclaration

    ''' <summary>
    ''' Focus value sent to vertex shader constant 6; W and S change it by 50, and it is printed on
    ''' screen.
    ''' </summary>
    Private m As Single = 1700
    ''' <summary>
    ''' Y rotation given to muoviObj for the world mesh in both passes, so the two textures line up.
    ''' </summary>
    Private angolo As Integer = -15

    Private punto As Microsoft.DirectX.Vector3
    ''' <summary>
    ''' Focus point in world space, moved 5 units per arrow, Q or A press; the sphere is drawn there
    ''' so its position can be seen.
    ''' </summary>
    Private punto2 As New Microsoft.DirectX.Vector3(0, 15, -90)
    'punto nello spazio
    Private sfera As mdx9a.oggX

    ''' <summary>
    ''' Chooses the final view: 0 combines both textures through pShad1, 1 shows texture1 and 2
    ''' shows texture2; keys 1 to 3 set it.
    ''' </summary>
    Private tipo As Integer

    ''' <summary>
    ''' Windows Forms needs the single-threaded apartment, hence STAThread on the entry point.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub 'Main 

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mdx9a.creaSchermo(800, 600, 32, Me.Handle, True, False, 0, True)
        mdx9a.iniziatutto()
        ' The Load handler never returns, because mainloop runs forever. Show and Focus come first
        ' so the window is visible and gets key presses. Under Mono, Show in a Load handler maps
        ' the window only after a Hide.
        Hide()
        Show()
        Focus()
        Me.mainloop()
    End Sub

    Public Sub mainloop()

        'inizializzo le superfici
        renderT1 = New Microsoft.DirectX.Direct3D.RenderToSurface(mdx9a.device, dime_T, dime_T, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, True, Microsoft.DirectX.Direct3D.DepthFormat.D16)
        'inizzializzo le texture
        texture1 = New Microsoft.DirectX.Direct3D.Texture(mdx9a.device, dime_T, dime_T, 1, Microsoft.DirectX.Direct3D.Usage.RenderTarget, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, Microsoft.DirectX.Direct3D.Pool.Default)
        surface1 = texture1.GetSurfaceLevel(0)


        vShad1 = mdx9a.CompilaVertexShader(mdx9a.AppPath & "\normalVS.txt", "Main", "vs_2_0")
        pShad1 = mdx9a.CompilaPixelShader(mdx9a.AppPath & "\depthPS.txt", "Main", "ps_2_0")

        texture2 = New Microsoft.DirectX.Direct3D.Texture(mdx9a.device, dime_T, dime_T, 1, Microsoft.DirectX.Direct3D.Usage.RenderTarget, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, Microsoft.DirectX.Direct3D.Pool.Default)
        ' Same size and format as texture1, so the same quad coordinates address both.
        surface2 = texture2.GetSurfaceLevel(0)

        ' Linear filtering on stages 0 and 1 smooths the stretch of the 512 texel textures onto
        ' the quad; for example, 512 texels across 800 pixels is about 1.56 pixels per texel.
        mdx9a.device.SamplerState(1).MagFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear
        mdx9a.device.SamplerState(1).MinFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear


        mdx9a.device.SamplerState(0).MagFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear
        mdx9a.device.SamplerState(0).MinFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear


        'custom vertex
        Dim vieport As Microsoft.DirectX.Direct3D.Viewport
        Dim contasogg As Integer


        Dim larghezza As Integer
        Dim altezza As Integer

        ' The quad is sized from the device viewport as read here, before any offscreen pass runs.
        Dim vieportOriginale As Microsoft.DirectX.Direct3D.Viewport = mdx9a.device.Viewport


        With vieportOriginale
            larghezza = .Width
            altezza = .Height

        End With

        ' Vertices 0, 1 and 2 are top-left, top-right and bottom-left; vertices 3, 4 and 5 are
        ' top-right, bottom-right and bottom-left. Both triangles run clockwise on screen, which
        ' the default Direct3D cull mode keeps, and an Rhw of 1 marks positions as already in
        ' screen pixels.
        vertici(0).X = 0
        vertici(0).Y = 0
        vertici(0).Z = 0
        vertici(0).Rhw = 1
        vertici(0).Tu = 0 'u1
        vertici(0).Tv = 0 'u1

        vertici(2).X = 0
        vertici(2).Y = altezza
        vertici(2).Z = 0
        vertici(2).Rhw = 1
        vertici(2).Tu = 0 'u1
        vertici(2).Tv = 1 'u2

        vertici(1).X = larghezza
        vertici(1).Y = 0
        vertici(1).Z = 0
        vertici(1).Rhw = 1
        vertici(1).Tu = 1 'u2
        vertici(1).Tv = 0 'u1

        vertici(3).X = larghezza
        vertici(3).Y = 0
        vertici(3).Z = 0
        vertici(3).Rhw = 1
        vertici(3).Tu = 1 'u2
        vertici(3).Tv = 0 'u1

        vertici(5).X = 0
        vertici(5).Y = altezza
        vertici(5).Z = 0
        vertici(5).Rhw = 1
        vertici(5).Tu = 0 'u1
        vertici(5).Tv = 1 'u2

        vertici(4).X = larghezza
        vertici(4).Y = altezza
        vertici(4).Z = 0
        vertici(4).Rhw = 1
        vertici(4).Tu = 1 'u2
        vertici(4).Tv = 1 'u2


        ' Offscreen viewport matching the 512 targets; X, Y and MinZ keep their default of 0.
        vieport.Height = dime_T
        vieport.Width = dime_T
        vieport.MaxZ = 1

        dichiar = mdx9a.standardVertexD

        oggetto = mdx9a.creaMesh(mdx9a.AppPath & "\mondo.x", True, True, mdx9a.AppPath)

        sfera = mdx9a.creaMesh(mdx9a.AppPath & "\sfera.x", True, True, mdx9a.AppPath)

        'settaggi
        With mdx9a.device.Transform
            ' A single fixed camera for every pass, so meshes and the focus point project
            ' identically into both textures.
            .View = Microsoft.DirectX.Matrix.LookAtLH(New Microsoft.DirectX.Vector3(-10, 20, -500), New Microsoft.DirectX.Vector3(-30, 0, 0), New Microsoft.DirectX.Vector3(0, 1, 0))
        End With

        Dim world As New Microsoft.DirectX.Matrix
        Dim font As Microsoft.DirectX.Direct3D.Font = mdx9a.creaFont(New System.Drawing.Font("arial", 12))

        mdx9a.device.RenderState.Lighting = True
        mdx9a.device.Lights(0).Enabled = True

        mdx9a.device.RenderState.Ambient = Color.FromArgb(127, 127, 127, 127)

        'settaggio fisso della luce
        mdx9a.device.Lights(0).Type = Microsoft.DirectX.Direct3D.LightType.Directional
        mdx9a.device.Lights(0).Diffuse = Color.White
        ' Directional light travelling toward +X and +Z; Commit applies the changed light settings
        ' to the device.
        mdx9a.device.Lights(0).Direction = New Microsoft.DirectX.Vector3(1, 0, 1)

        mdx9a.device.Lights(0).Commit()


        ' Endless frame loop: DoEvents lets KeyDown and Closed run between frames, and Closed ends
        ' the program because nothing breaks out of this loop.
        Do

            Application.DoEvents()

            ' Turned back on each frame because the final pass switches lighting off.
            mdx9a.device.RenderState.Lighting = True
            'renderizzo su texture1----------------------------------------------------------
            renderT1.BeginScene(surface1, vieport)


            'pulisco il bb ed lo z buffer in precedenza
            mdx9a.device.Clear(Microsoft.DirectX.Direct3D.ClearFlags.Target Or Microsoft.DirectX.Direct3D.ClearFlags.ZBuffer, Color.Blue, 1.0, 0)

            'renderizzo solo il plane

            mdx9a.muoviObj(1, 1, 1, 0, angolo, 0, 0, 0, 0)

            ' Runs numX + 1 times, so numX is treated as the last subset index; each subset gets
            ' its own texture and material.
            For contasogg = 0 To oggetto.numX
                mdx9a.device.SetTexture(0, oggetto.tex(contasogg))
                mdx9a.device.Material = oggetto.mat(contasogg)
                oggetto.mesh.DrawSubset(contasogg)
            Next

            'muovo la sfera per mostrare la sua posizione
            mdx9a.muoviObj(1, 1, 1, 0, 0, 0, punto2.X, punto2.Y, punto2.Z)

            For contasogg = 0 To sfera.numX
                mdx9a.device.SetTexture(0, sfera.tex(contasogg))
                mdx9a.device.Material = sfera.mat(contasogg)
                sfera.mesh.DrawSubset(contasogg)
            Next

            renderT1.EndScene(Microsoft.DirectX.Direct3D.Filter.None)

            'renderizzo su texture 2----------------------------------------------------

            mdx9a.device.VertexShader = vShad1
            mdx9a.device.PixelShader = Nothing
            mdx9a.device.VertexDeclaration = Nothing

            renderT1.BeginScene(surface2, vieport)


            'pulisco il bb ed lo z buffer in precedenza
            mdx9a.device.Clear(Microsoft.DirectX.Direct3D.ClearFlags.Target Or Microsoft.DirectX.Direct3D.ClearFlags.ZBuffer, Color.Black, 1.0, 0)


            mdx9a.muoviObj(1, 1, 1, 0, angolo, 0, 0, 0, 0)

            'inzializzo le costanti

            world = mdx9a.device.Transform.World
            ' The inverse world matrix carries the focus point into the mesh's local space, the
            ' same space as the vertex positions the shader receives.
            world.Invert()

            punto = Microsoft.DirectX.Vector3.TransformCoordinate(punto2, world)

            'world * view * projection trasposta
            world = Microsoft.DirectX.Matrix.Multiply(mdx9a.device.Transform.World, mdx9a.device.Transform.View)
            ' The combined matrix fills constant registers 0 to 3, one per row, which is why the
            ' focus point goes to 5 and m to 6.
            world.MultiplyTranspose(mdx9a.device.Transform.Projection)

            'associo alla costante 0 la matrice world * view * projection
            mdx9a.device.SetVertexShaderConstant(0, New Microsoft.DirectX.Matrix() {world})

            'associo alla costante 5 la posizione del punto di messa a fuoco
            mdx9a.device.SetVertexShaderConstant(5, New Single() {punto.X, punto.Y, punto.Z, 0})

            mdx9a.device.SetVertexShaderConstant(6, New Single() {m, 0, 0, 0})

            mdx9a.muoviObj(1, 1, 1, 0, angolo, 0, 0, 0, 0)

            'renderizzo solo il plane
            For contasogg = 0 To oggetto.numX
                ' The plane is drawn untextured in this pass.
                mdx9a.device.SetTexture(0, Nothing)

                oggetto.mesh.DrawSubset(contasogg)
            Next

            mdx9a.muoviObj(1, 1, 1, 0, 0, 0, punto2.X, punto2.Y, punto2.Z)



            ' Recomputed because the sphere has its own world transform; reusing the plane's
            ' values would put the focus point in the wrong space.
            world = mdx9a.device.Transform.World
            world.Invert()
            punto = Microsoft.DirectX.Vector3.TransformCoordinate(punto2, world)

            'world * view * projection trasposta
            world = Microsoft.DirectX.Matrix.Multiply(mdx9a.device.Transform.World, mdx9a.device.Transform.View)
            world.MultiplyTranspose(mdx9a.device.Transform.Projection)

            'associo alla costante 0 la matrice world * view * projection
            mdx9a.device.SetVertexShaderConstant(0, New Microsoft.DirectX.Matrix() {world})
            'associo alla costante 5 la posizione del punto di messa a fuoco
            mdx9a.device.SetVertexShaderConstant(5, New Single() {punto.X, punto.Y, punto.Z, 0})
            mdx9a.device.SetVertexShaderConstant(6, New Single() {m, 0, 0, 0})

            For contasogg = 0 To sfera.numX

                mdx9a.device.SetTexture(0, sfera.tex(contasogg))
                sfera.mesh.DrawSubset(contasogg)
            Next

            renderT1.EndScene(Microsoft.DirectX.Direct3D.Filter.None)

            'renderizzo la scena----------------------------------------------------------------

            mdx9a.device.RenderState.Lighting = False

            ' After RenderToSurface.EndScene the device draws to the back buffer again, so this
            ' clears the visible frame.
            mdx9a.device.Clear(Microsoft.DirectX.Direct3D.ClearFlags.Target Or Microsoft.DirectX.Direct3D.ClearFlags.ZBuffer, Color.Blue, 1.0, 0)

            mdx9a.device.BeginScene()


            Select Case tipo

                Case 0
                    'renderizzo nel bb principale l'immagine finale

                    mdx9a.device.VertexShader = Nothing
                    ' pShad1 is applied with texture1 on stage 0 and texture2 on stage 1, both
                    ' bound just below.
                    mdx9a.device.PixelShader = pShad1
                    mdx9a.device.VertexDeclaration = Nothing

                    mdx9a.device.SetTexture(0, texture1)
                    mdx9a.device.SetTexture(1, texture2)

                    ' The fixed vertex format matches TransformedTextured, so the quad needs no
                    ' vertex shader.
                    mdx9a.device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format


                    mdx9a.device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleList, 2, vertici)

                ' Cases 1 and 2 bypass both shaders and show a single texture through the fixed
                ' pipeline, so each stage can be viewed alone.
                Case 1
                    mdx9a.device.VertexShader = Nothing
                    mdx9a.device.PixelShader = Nothing
                    mdx9a.device.VertexDeclaration = Nothing

                    mdx9a.device.SetTexture(0, texture1)
                    mdx9a.device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

                    mdx9a.device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleList, 2, vertici)

                Case 2
                    mdx9a.device.VertexShader = Nothing
                    mdx9a.device.PixelShader = Nothing
                    mdx9a.device.VertexDeclaration = Nothing

                    mdx9a.device.SetTexture(0, texture2)
                    mdx9a.device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.TransformedTextured.Format

                    mdx9a.device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleList, 2, vertici)
            End Select

            'scrivo sul bb la scena
            mdx9a.device.VertexShader = Nothing
            mdx9a.device.PixelShader = Nothing
            mdx9a.device.VertexDeclaration = Nothing

            ' The 600-wide rectangle with WordBreak wraps the long help text, and m is appended so
            ' the current focus value is shown.
            font.DrawText(Nothing, "Premi le frecce direzionali,Q e A per modificare la posizione di messa a fuoco. Usa W e S per modificare la messa a fuoco. Premi 1,2,3 per vedere gli stage per la realizzazione. Valore di messa a fuoco: " & m, New Rectangle(0, 0, 600, 600), Microsoft.DirectX.Direct3D.DrawTextFormat.WordBreak, Color.White)

            mdx9a.device.EndScene()

            mdx9a.device.Present()

        Loop

    End Sub

    ''' <summary>
    ''' End stops the whole process, which is the only way out of mainloop's endless loop.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        End
    End Sub

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' Keys arrive between frames through DoEvents, and changes take effect on the next frame.
        Select Case e.KeyCode
            Case Keys.Up
                punto2.Z -= 5
            Case Keys.Down
                punto2.Z += 5
            Case Keys.Left
                punto2.X -= 5
            Case Keys.Right
                punto2.X += 5
            Case Keys.Q
                punto2.Y += 5
            Case Keys.A
                punto2.Y -= 5
            Case Keys.W
                ' W lowers m and S raises it, with no bounds, so m can reach zero or go negative.
                m -= 50
            Case Keys.S
                m += 50
            Case Keys.D1
                tipo = 0
            Case Keys.D2
                tipo = 1
            Case Keys.D3
                tipo = 2
        End Select
    End Sub
End Class
