Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Public Class cMK3D
    ''' <summary>
    ''' World position of the camera. SchaueCam moves it along the view direction and BerechneCam
    ''' reads it.
    ''' </summary>
    Public camWeltPositionX, camWeltPositionY, camWeltPositionZ As Single
    Public camWeltPositionXBackup, camWeltPositionYBackup, camWeltPositionZBackup As Single
    ''' <summary>
    ''' Unit view direction set by SetzeViewCam. For example, angles 90 and 90 give (0, 0, 1).
    ''' </summary>
    Public camViewX, camViewY, camViewZ As Single
    ''' <summary>
    ''' Angles in degrees. camRotatedX turns round the Y axis, while camRotatedY is measured from
    ''' +Y, so 90 looks level and 0 looks straight up.
    ''' </summary>
    Public camRotatedX, camRotatedY As Short
    ''' <summary>
    ''' True from device loss until the reset has finished; MyForm_Activated retries the reset while
    ''' it is set.
    ''' </summary>
    Public MyLoosed As Boolean
    Public Event MyDeviceLoost(ByVal TheForm As Form)
    Public Event MyDeviceReset(ByVal TheForm As Form)
    ''' <summary>
    ''' Multiplying degrees by this gives radians.
    ''' </summary>
    Private Const Grad As Single = Math.PI / 180
    Private WithEvents MyForm As Form
    Private WithEvents MyDevice As Device
    Private MyPresent As PresentParameters
    Private MyFont As Direct3D.Font
    Private MyFrameStart As Integer
    ''' <summary>
    ''' Resource slots, each indexed 0 to 99 by the Nummer arguments of the methods below.
    ''' </summary>
    Private MyTexturen(99), MyMeshTexturen(99) As Texture
    Private MyMeshes(99) As Mesh
    Private MyVertexBuffer(99) As VertexBuffer
    ''' <summary>
    ''' Vertex arrays per buffer slot, kept for VertexStrahlCollisionCam, which reads these rather
    ''' than the buffers.
    ''' </summary>
    Private MyVertexDaten(99)() As D3DVERTEX
    Private MyLichter(99) As Light
    ''' <summary>
    ''' Held-key table set by KeyDown and KeyUp and polled by SchaueCam.
    ''' </summary>
    Private MyTasten(255) As Boolean
    ''' <summary>
    ''' Must run before anything that touches the device; the font and the projection both need it,
    ''' so they are made after it.
    ''' </summary>
    Public Sub Aktiviere(ByVal TheForm As Form)
        MyForm = TheForm
        MyPresent = New PresentParameters With {.Windowed = True, .SwapEffect = SwapEffect.Discard}
        MyDevice = New Device(0, DeviceType.Hardware, TheForm, CreateFlags.SoftwareVertexProcessing, MyPresent)
        MyFont = New Direct3D.Font(MyDevice, New Drawing.Font("Arial", 10))
        SetzeProjektion()
    End Sub
    Public Sub DeAktiviere()
        ' The font is released while its device still exists.
        MyFont.Dispose()
        MyDevice.Dispose()
    End Sub
    Private Sub SetzeProjektion()
        ' 45° field of view with the aspect taken from the client area (640 × 480 gives 1.333),
        ' near plane 0.01 and far plane 100; it is rerun after a reset so the shape follows the
        ' form.
        MyDevice.Transform.Projection = Matrix.PerspectiveFovLH(Math.PI / 4, MyForm.ClientSize.Width / MyForm.ClientSize.Height, 0.01, 100)
    End Sub
    ''' <summary>
    ''' Records the frame start for EndeSynchronisation. Only the colour target is cleared, and only
    ''' when Hintergrund is set.
    ''' </summary>
    Public Sub StartSynchronisation(ByVal Hintergrund As Boolean)
        MyFrameStart = Environment.TickCount
        If Hintergrund Then MyDevice.Clear(ClearFlags.Target, Color.Black, 1, 0)
        MyDevice.BeginScene()
    End Sub
    Public Sub EndeSynchronisation(ByVal Frames As FRAMES)
        MyDevice.EndScene()
        MyDevice.Present()
        ' Pumps window messages until 1000 \ Frames ms have passed since StartSynchronisation, so
        ' FPS40 gives 25 ms. The body runs at least once even when the frame took longer, so input
        ' is still handled.
        Do
            Application.DoEvents()
        Loop While Environment.TickCount - MyFrameStart < 1000 \ Frames
    End Sub
    Public Sub TextAusgabe(ByVal x As Integer, ByVal y As Integer, ByVal Text As String, ByVal Schatten As Boolean)
        ' The black copy one pixel down and right is drawn first so the white text covers it; call
        ' this between StartSynchronisation and EndeSynchronisation, while the scene is open.
        If Schatten Then MyFont.DrawText(Nothing, Text, x + 1, y + 1, Color.Black)
        MyFont.DrawText(Nothing, Text, x, y, Color.White)
    End Sub
    Private Sub MyDevice_DeviceLost() Handles MyDevice.DeviceLost
        MyLoosed = True
        RaiseEvent MyDeviceLoost(MyForm)
    End Sub
    ''' <summary>
    ''' The projection is rebuilt first, and MyLoosed is cleared only after MyDeviceReset has been
    ''' raised, so its handlers still see True.
    ''' </summary>
    Private Sub MyDevice_DeviceReset() Handles MyDevice.DeviceReset
        SetzeProjektion()
        RaiseEvent MyDeviceReset(MyForm)
        MyLoosed = False
    End Sub
    Public Sub ProgrammMaximieren(ByVal TheForm As Form)
        ' Set before the reset so that, if Reset throws DeviceLostException and the device stays
        ' lost, the next Activated tries again.
        MyLoosed = True
        TheForm.WindowState = FormWindowState.Normal
        Try
            MyDevice.Reset(MyPresent)
        Catch e As DeviceLostException
        End Try
    End Sub
    Private Sub MyForm_Activated() Handles MyForm.Activated
        If MyLoosed Then ProgrammMaximieren(MyForm)
    End Sub
    Private Sub MyForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyForm.KeyDown
        ' KeyCode indexes the 256-entry table directly.
        MyTasten(e.KeyCode) = True
    End Sub
    Private Sub MyForm_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyForm.KeyUp
        MyTasten(e.KeyCode) = False
    End Sub
    Public Sub SetzeViewCam(ByVal RotX As Single, ByVal RotY As Single)
        ' Spherical direction of length 1: RotY tilts away from the Y axis and RotX turns within
        ' the XZ plane.
        camViewX = Math.Cos(RotX * Grad) * Math.Sin(RotY * Grad)
        camViewY = Math.Cos(RotY * Grad)
        camViewZ = Math.Sin(RotX * Grad) * Math.Sin(RotY * Grad)
    End Sub
    Public Sub SchaueCam(ByVal Schritt As Single, ByVal Winkel As Short)
        ' VB Mod keeps the sign, so the angle stays between -359 and 359; for example, 355 + 10
        ' gives 5.
        If MyTasten(Keys.Left) Then camRotatedX = (camRotatedX + Winkel) Mod 360
        If MyTasten(Keys.Right) Then camRotatedX = (camRotatedX - Winkel) Mod 360
        SetzeViewCam(camRotatedX, camRotatedY)
        Dim Weg As Single = 0
        If MyTasten(Keys.Up) Then Weg = Schritt
        ' Up and Down together cancel to 0, while Down alone gives -Schritt and moves backwards.
        If MyTasten(Keys.Down) Then Weg -= Schritt
        camWeltPositionX += camViewX * Weg
        camWeltPositionY += camViewY * Weg
        camWeltPositionZ += camViewZ * Weg
    End Sub
    Public Sub BerechneCam()
        ' Looks from the position toward the point one unit along camView, with +Y up; call it
        ' after SchaueCam each frame so the move shows.
        MyDevice.Transform.View = Matrix.LookAtLH(New Vector3(camWeltPositionX, camWeltPositionY, camWeltPositionZ), New Vector3(camWeltPositionX + camViewX, camWeltPositionY + camViewY, camWeltPositionZ + camViewZ), New Vector3(0, 1, 0))
    End Sub
    Public Function VektorCollision(ByVal Min As Vector3, ByVal Max As Vector3, ByVal Punkt As Vector3) As Boolean
        ' Bounds are inclusive, so a point on the box surface, such as Max itself, counts as
        ' inside.
        Return Punkt.X >= Min.X And Punkt.X <= Max.X And Punkt.Y >= Min.Y And Punkt.Y <= Max.Y And Punkt.Z >= Min.Z And Punkt.Z <= Max.Z
    End Function
    Public Function RaumCollision(ByVal Min As Vector3, ByVal Max As Vector3, ByVal Punkt As Vector3) As Boolean
        ' True exactly when the point lies outside the box.
        Return Not VektorCollision(Min, Max, Punkt)
    End Function
    ''' <summary>
    ''' ÜbergabeDrawPrimitive must have stored the array for Nummer first. Anzahl triangles of three
    ''' vertices each are read from index 0 of that array.
    ''' </summary>
    Public Function VertexStrahlCollisionCam(ByVal Position As Vector3, ByVal Richtung As Vector3, ByVal Nummer As Integer, ByVal Anzahl As Integer) As Boolean
        Dim d() As D3DVERTEX = MyVertexDaten(Nummer)
        Dim Treffer As IntersectInformation
        For i As Integer = 0 To 3 * Anzahl - 1 Step 3
            ' A hit counts only when the triangle is nearer than 0.1 along Richtung: a wall at z =
            ' 1 seen from z = 0.95 is hit at 0.05, but from 0.85 it is missed at 0.15.
            If Geometry.IntersectTri(New Vector3(d(i).x, d(i).y, d(i).z), New Vector3(d(i + 1).x, d(i + 1).y, d(i + 1).z), New Vector3(d(i + 2).x, d(i + 2).y, d(i + 2).z), Position, Richtung, Treffer) AndAlso Treffer.Dist < 0.1 Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Horizontal rectangle at height y from (x, z) to (x + Breite, z + Tiefe) with normal +Y. Each
    ''' Make method writes six vertices, Puffer(Num) to Puffer(Num + 5), so Puffer needs Num + 6
    ''' elements.
    ''' </summary>
    Public Sub MakePlattformRechteck(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal Breite As Single, ByVal Tiefe As Single, ByVal Puffer() As D3DVERTEX, ByVal Num As Integer, ByVal Umgedreht As Boolean)
        MakeRechteck(New Vector3(x, y, z), New Vector3(0, 0, Tiefe), New Vector3(Breite, 0, 0), New Vector3(0, 1, 0), Puffer, Num, Umgedreht)
    End Sub
    ''' <summary>
    ''' Vertical rectangle in the plane at x, with Hoehe running up and Tiefe along Z, and normal
    ''' +X.
    ''' </summary>
    Public Sub MakeSeitenRechteck(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal Tiefe As Single, ByVal Hoehe As Single, ByVal Puffer() As D3DVERTEX, ByVal Num As Integer, ByVal Umgedreht As Boolean)
        MakeRechteck(New Vector3(x, y, z), New Vector3(0, Hoehe, 0), New Vector3(0, 0, Tiefe), New Vector3(1, 0, 0), Puffer, Num, Umgedreht)
    End Sub
    ''' <summary>
    ''' Vertical rectangle in the plane at z, with Breite along X and Hoehe running up, and normal
    ''' -Z.
    ''' </summary>
    Public Sub MakeBeschlagRechteck(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal Breite As Single, ByVal Hoehe As Single, ByVal Puffer() As D3DVERTEX, ByVal Num As Integer, ByVal Umgedreht As Boolean)
        MakeRechteck(New Vector3(x, y, z), New Vector3(0, Hoehe, 0), New Vector3(Breite, 0, 0), New Vector3(0, 0, -1), Puffer, Num, Umgedreht)
    End Sub
    ' Corners Ecke + a·U + b·V, U × V along Normal; Umgedreht swaps U and V and turns Normal round.
    Private Sub MakeRechteck(ByVal Ecke As Vector3, ByVal U As Vector3, ByVal V As Vector3, ByVal Normal As Vector3, ByVal Puffer() As D3DVERTEX, ByVal Num As Integer, ByVal Umgedreht As Boolean)
        ' Two triangles in (a, b), (0,0) (1,0) (1,1) and (0,0) (1,1) (0,1), both turning the same
        ' way, from U toward V.
        Dim a() As Single = {0, 1, 1, 0, 1, 0}, b() As Single = {0, 0, 1, 0, 1, 1}
        If Umgedreht Then
            ' Swapping U and V reverses the winding to match the reversed normal.
            Dim t As Vector3 = U : U = V : V = t
            Normal = New Vector3(-Normal.X, -Normal.Y, -Normal.Z)
        End If
        For i As Integer = 0 To 5
            With Puffer(Num + i)
                .x = Ecke.X + a(i) * U.X + b(i) * V.X
                .y = Ecke.Y + a(i) * U.Y + b(i) * V.Y
                .z = Ecke.Z + a(i) * U.Z + b(i) * V.Z
                .nx = Normal.X
                .ny = Normal.Y
                .nz = Normal.Z
                ' Texture u follows V and v follows U. For example, a platform at the origin with
                ' Breite 1 and Tiefe 2 has vertex 2 at (1, 0, 2) with tu = 1 and tv = 1.
                .tu = b(i)
                .tv = a(i)
            End With
        Next
    End Sub
    Public Sub ErstelleVertexBuffer(ByVal Nummer As Integer, ByVal Anzahl As Integer)
        ' Holds Anzahl vertices in the default pool, so unlike the managed-pool textures from
        ' LeseTextur and the managed meshes it does not survive a device reset.
        MyVertexBuffer(Nummer) = New VertexBuffer(GetType(D3DVERTEX), Anzahl, MyDevice, Usage.WriteOnly, D3DVERTEX.Format, Pool.Default)
    End Sub
    Public Sub ÜbergabeDrawPrimitive(ByVal Nummer As Integer, ByVal Daten() As D3DVERTEX, ByVal Start As Integer, ByVal Anzahl As Integer)
        ' Only Daten(Start) to Daten(Start + Anzahl - 1) are written, at byte offset Start × 32
        ' (eight Singles per vertex); Start 6 writes from byte 192, so the buffer needs room for
        ' Start + Anzahl vertices.
        Dim Teil(Anzahl - 1) As D3DVERTEX
        Array.Copy(Daten, Start, Teil, 0, Anzahl)
        MyVertexBuffer(Nummer).SetData(Teil, Start * Runtime.InteropServices.Marshal.SizeOf(GetType(D3DVERTEX)), LockFlags.None)
        ' The whole array is kept by reference, so later edits to Daten reach
        ' VertexStrahlCollisionCam but not the buffer until the next upload.
        MyVertexDaten(Nummer) = Daten
    End Sub
    Public Sub FreigabeVertexBuffer(ByVal Nummer As Integer)
        MyVertexBuffer(Nummer).Dispose()
    End Sub
    Public Sub RenderPolygon(ByVal Nummer As Integer, ByVal Start As Integer, ByVal Anzahl As Integer)
        ' The world matrix is the identity, so vertex coordinates are world coordinates.
        MyDevice.Transform.World = Matrix.Identity
        MyDevice.VertexFormat = D3DVERTEX.Format
        MyDevice.SetStreamSource(0, MyVertexBuffer(Nummer), 0)
        ' Start is a vertex index and Anzahl a triangle count. Start 6 with Anzahl 2 draws
        ' vertices 6 to 11 with whichever texture was set last, by SetzeTextur or
        ' RenderMeshSimple.
        MyDevice.DrawPrimitives(PrimitiveType.TriangleList, Start, Anzahl)
    End Sub
    Public Sub LeseTextur(ByVal Nummer As Integer, ByVal Datei As String, ByVal Breite As Integer, ByVal Hoehe As Integer, ByVal Transparent As Boolean)
        ' Loads one mip level with linear filtering. With Transparent, opaque black pixels become
        ' transparent through the colour key; otherwise 0 turns the key off.
        MyTexturen(Nummer) = TextureLoader.FromFile(MyDevice, Datei, Breite, Hoehe, 1, Usage.None, Format.Unknown, Pool.Managed, Filter.Linear, Filter.Linear, IIf(Transparent, Color.Black.ToArgb, 0))
    End Sub
    Public Sub LöscheTextur(ByVal Nummer As Integer)
        MyTexturen(Nummer).Dispose()
    End Sub
    Public Sub SetzeTextur(ByVal Nummer As Integer)
        MyDevice.SetTexture(0, MyTexturen(Nummer))
    End Sub
    Public Sub LeseMeshSimple(ByVal Nummer As Integer, ByVal Datei As String, ByVal TexturDatei As String)
        MyMeshes(Nummer) = Mesh.FromFile(Datei, MeshFlags.Managed, MyDevice)
        ' A mesh and its texture share the slot number and are freed together by LöscheMeshSimple.
        MyMeshTexturen(Nummer) = TextureLoader.FromFile(MyDevice, TexturDatei)
    End Sub
    Public Sub LöscheMeshSimple(ByVal Nummer As Integer)
        MyMeshes(Nummer).Dispose()
        MyMeshTexturen(Nummer).Dispose()
    End Sub
    Public Sub RenderMeshSimple(ByVal Nummer As Integer, ByVal Position As Vector3, ByVal Größe As Single, ByVal RotX As Single, ByVal RotY As Single, ByVal RotZ As Single)
        ' Größe is a percentage, so 100 keeps the file's size and 50 halves it. The mesh is
        ' scaled, then rotated (RotY yaw, RotX pitch, RotZ roll, in degrees), then moved to
        ' Position.
        MyDevice.Transform.World = Matrix.Scaling(Größe / 100, Größe / 100, Größe / 100) * Matrix.RotationYawPitchRoll(RotY * Grad, RotX * Grad, RotZ * Grad) * Matrix.Translation(Position)
        MyDevice.SetTexture(0, MyMeshTexturen(Nummer))
        ' Only subset 0 is drawn, and the mesh texture stays bound afterwards.
        MyMeshes(Nummer).DrawSubset(0)
    End Sub
    Public Sub SetzeAllgemeinesLicht(ByVal Farbe As Color)
        MyDevice.RenderState.Ambient = Farbe
    End Sub
    Public Sub ErstellePointLicht(ByVal Nummer As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal Farbe As Color, ByVal Reichweite As Single)
        ' Constant attenuation 1 keeps brightness from falling with distance inside Range.
        MyLichter(Nummer) = New Light With {.Type = LightType.Point, .Position = New Vector3(x, y, z), .Diffuse = Farbe, .Range = Reichweite, .Attenuation0 = 1}
    End Sub
    Public Sub SetzeLicht(ByVal Nummer As Integer, ByVal Index As Integer)
        ' Nummer picks a stored light and Index picks a device light slot; the two numberings are
        ' independent.
        MyDevice.Lights(Index) = MyLichter(Nummer)
    End Sub
    Public Sub SetzeLichtSchalter(ByVal Index As Integer, ByVal Ein As Boolean)
        MyDevice.Lights(Index).Enabled = Ein
    End Sub
    Public Sub FreigabeLicht(ByVal Nummer As Integer)
        MyLichter(Nummer) = Nothing
    End Sub
End Class
