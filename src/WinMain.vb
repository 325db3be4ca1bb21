' Builds a closed box-shaped room from textured rectangles, loads its textures, a mesh and a point
' light, then runs the render loop until Escape is pressed. Main hands control to MyOnEventUser,
' which activates the 3D object on the form, fills the shared vertex array through the Make
' routines and then, each frame, moves the camera, checks collisions and draws. Num and
' ArrayBuffer are shared by all Make routines, and the render offsets depend on the order in which
' InitAllVertexes calls them. Device-lost and device-reset events release and rebuild the same
' resources that startup creates.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports UserDefault
Imports System.Math

Friend Module WinMain
    Public MYUSER As New cUserDefault
    Public MyDeviceLoost As Boolean
    'Statics
    Private ArrayBuffer(780) As mModul.D3DVERTEX
    Private MyMode As Boolean
    ''' <summary>
    ''' Next free index in ArrayBuffer; each rectangle takes 6 vertices, so every Make call advances
    ''' it by 6.
    ''' </summary>
    Private Num As Integer
    ''' <summary>
    ''' Mesh rotation angle, stepped by one each rendered frame and wrapped back to 0.
    ''' </summary>
    Private Dreher As Short
    Private Breite As Single
    Private Höhe As Single

    <STAThread()> _
    Public Sub Main()
        ' End terminates the process once the render loop has returned and cleaned up.
        MyOnEventUser()
        End
    End Sub

    ''' <summary>
    ''' Lays a 5 by 10 grid of 0.5 squares at height 0, spanning x 0 to 2.5 and z 0 to 5, giving 50
    ''' rectangles or 300 vertices.
    ''' </summary>
    Private Sub MakeFußBoden()
        Dim i As Integer
        Dim j As Integer
        Dim x As Single
        Dim y As Single
        Dim z As Single

        z = 0.0F
        y = 0.0F
        For i = 1 To 10
            x = 0.0F
            For j = 1 To 5
                MYUSER.MYMK3D.MakePlattformRechteck(x, y, z, 0.5F, 0.5F, ArrayBuffer, Num, False)
                Num = Num + 6
                x = x + 0.5F
            Next j
            z = z + 0.5F
        Next i
    End Sub

    ''' <summary>
    ''' Same grid as the floor at height 1 with the final flag set, so the room is 1 unit tall.
    ''' </summary>
    Private Sub MakeDecke()
        Dim i As Integer
        Dim j As Integer
        Dim x As Single
        Dim y As Single
        Dim z As Single

        z = 0.0F
        y = 1.0F
        For i = 1 To 10
            x = 0.0F
            For j = 1 To 5
                MYUSER.MYMK3D.MakePlattformRechteck(x, y, z, 0.5F, 0.5F, ArrayBuffer, Num, True)
                Num = Num + 6
                x = x + 0.5F
            Next j
            z = z + 0.5F
        Next i
    End Sub

    ''' <summary>
    ''' Ten 0.5 by 1 panels stepping along z at x 0, covering z 0 to 5 with 60 vertices.
    ''' </summary>
    Private Sub MakeLinkeWand()
        Dim i As Integer
        Dim x As Single
        Dim y As Single
        Dim z As Single

        z = 0.0F
        y = 0.0F
        x = 0.0F
        For i = 1 To 10
            MYUSER.MYMK3D.MakeSeitenRechteck(x, y, z, 0.5F, 1.0F, ArrayBuffer, Num, False)
            Num = Num + 6
            z = z + 0.5F
        Next i
    End Sub

    ''' <summary>
    ''' Same panels at x 2.5, the far edge of the floor, with the flag set.
    ''' </summary>
    Private Sub MakeRechteWand()
        Dim i As Integer
        Dim x As Single
        Dim y As Single
        Dim z As Single

        z = 0.0F
        y = 0.0F
        x = 2.5F
        For i = 1 To 10
            MYUSER.MYMK3D.MakeSeitenRechteck(x, y, z, 0.5F, 1.0F, ArrayBuffer, Num, True)
            Num = Num + 6
            z = z + 0.5F
        Next i
    End Sub

    ''' <summary>
    ''' Five panels stepping along x at z 5, closing the far end with 30 vertices.
    ''' </summary>
    Private Sub MakeHintereWand()
        Dim i As Integer
        Dim x As Single
        Dim y As Single
        Dim z As Single

        z = 5.0F
        y = 0.0F
        x = 0.0F
        For i = 1 To 5
            MYUSER.MYMK3D.MakeBeschlagRechteck(x, y, z, 0.5F, 1.0F, ArrayBuffer, Num, False)
            Num = Num + 6
            x = x + 0.5F
        Next i
    End Sub

    ''' <summary>
    ''' Five panels along x at z 0; together with the back wall this closes the room.
    ''' </summary>
    Private Sub MakeVordereWand()
        Dim i As Integer
        Dim x As Single
        Dim y As Single
        Dim z As Single

        z = 0.0F
        y = 0.0F
        x = 0.0F
        For i = 1 To 5
            MYUSER.MYMK3D.MakeBeschlagRechteck(x, y, z, 0.5F, 1.0F, ArrayBuffer, Num, True)
            Num = Num + 6
            x = x + 0.5F
        Next i
    End Sub

    ''' <summary>
    ''' Texture IDs 1 to 3 are the ones SetzeTextur selects in the loop, and mesh 1 is the one
    ''' RenderMeshSimple draws.
    ''' </summary>
    Public Sub LeseAlleSurfaces()
        MYUSER.MYMK3D.LeseTextur(1, "bmp\blatt.bmp", 0, 0, False)
        MYUSER.MYMK3D.LeseTextur(2, "bmp\wolken.bmp", 0, 0, False)
        MYUSER.MYMK3D.LeseTextur(3, "bmp\trocken.bmp", 0, 0, False)
        MYUSER.MYMK3D.LeseMeshSimple(1, "x\Player.X", "jpg\player.jpg")
    End Sub

    Public Sub LöscheAlleSurfaces()
        MYUSER.MYMK3D.LöscheMeshSimple(1)
        MYUSER.MYMK3D.LöscheTextur(1)
        MYUSER.MYMK3D.LöscheTextur(2)
        MYUSER.MYMK3D.LöscheTextur(3)
    End Sub

    ''' <summary>
    ''' Num must be reset first so a rebuild writes from index 0 again; after the six Make calls it
    ''' equals 780, and those 780 vertices go to vertex buffer 0.
    ''' </summary>
    Public Sub InitAllVertexes()
        Num = 0
        MakeFußBoden()
        MakeDecke()
        MakeLinkeWand()
        MakeRechteWand()
        MakeHintereWand()
        MakeVordereWand()
        MYUSER.MYMK3D.ErstelleVertexBuffer(0, 780)
        MYUSER.MYMK3D.ÜbergabeDrawPrimitive(0, ArrayBuffer, 0, 780)
    End Sub

    Public Sub KillAllVertexes()
        Num = 0
        MYUSER.MYMK3D.FreigabeVertexBuffer(0)
    End Sub

    ''' <summary>
    ''' Releases what OnMyDeviceReset recreates: vertex buffer, mesh, textures and light 1.
    ''' </summary>
    Private Sub OnMyDeviceLoost(ByVal TheForm As Form)
        KillAllVertexes()
        LöscheAlleSurfaces()
        MYUSER.MYMK3D.SetzeLichtSchalter(1, False)
        MYUSER.MYMK3D.FreigabeLicht(1)
    End Sub

    ''' <summary>
    ''' Repeats the startup light, texture and vertex setup; the camera fields are left alone, so
    ''' the view continues from where it was.
    ''' </summary>
    Private Sub OnMyDeviceReset(ByVal TheForm As Form)
        MYUSER.MYMK3D.SetzeAllgemeinesLicht(Color.DarkGray)
        MYUSER.MYMK3D.ErstellePointLicht(1, 1.25, 0.5, 2.5, Color.LightGray, 2)
        MYUSER.MYMK3D.SetzeLicht(1, 1)
        MYUSER.MYMK3D.SetzeLichtSchalter(1, True)
        LeseAlleSurfaces()
        InitAllVertexes()
    End Sub

    Public Sub MyOnEventUser()
        MyMode = True

        MYUSER.ShowDirectX3DForm()
        MYUSER.MYMK3D.Aktiviere(MYUSER.GetDirectX3DForm())

        ' The camera starts at x 1.25, the middle of the 2.5-wide room, at half its height and 2
        ' units along z.
        MYUSER.MYMK3D.camWeltPositionX = 1.25F
        MYUSER.MYMK3D.camWeltPositionY = 0.5F
        MYUSER.MYMK3D.camWeltPositionZ = 2
        MYUSER.MYMK3D.camRotatedX = 90S
        MYUSER.MYMK3D.camRotatedY = 90S

        MYUSER.MYMK3D.SetzeViewCam(MYUSER.MYMK3D.camRotatedX, MYUSER.MYMK3D.camRotatedY)
        MYUSER.MYMK3D.SetzeAllgemeinesLicht(Color.DarkGray)
        ' Light 1 sits at the room centre (1.25, 0.5, 2.5), half of each room extent.
        MYUSER.MYMK3D.ErstellePointLicht(1, 1.25, 0.5, 2.5, Color.LightGray, 2)
        MYUSER.MYMK3D.SetzeLicht(1, 1)
        MYUSER.MYMK3D.SetzeLichtSchalter(1, True)

        LeseAlleSurfaces()

        InitAllVertexes()

        AddHandler MYUSER.MYMK3D.MyDeviceLoost, AddressOf OnMyDeviceLoost
        AddHandler MYUSER.MYMK3D.MyDeviceReset, AddressOf OnMyDeviceReset

        Dim myexit As Boolean
        Do
            ' Escape (code 27) only sets the flag; the current frame still completes and the loop
            ' ends at Loop Until.
            If MYUSER.GetKeyAsci = 27 Then myexit = True

            ' While the device is flagged as lost nothing is drawn, and DoEvents keeps the window
            ' processing messages.
            If MYUSER.MYMK3D.MyLoosed = False Then
                Try
                    MYUSER.MYMK3D.StartSynchronisation(False)
                    'MOVE RIGHT UP LEFT DOWN

                    MYUSER.MYMK3D.camWeltPositionXBackup = MYUSER.MYMK3D.camWeltPositionX
                    MYUSER.MYMK3D.camWeltPositionYBackup = MYUSER.MYMK3D.camWeltPositionY
                    MYUSER.MYMK3D.camWeltPositionZBackup = MYUSER.MYMK3D.camWeltPositionZ

                    ' The position saved just above lets each of the three collision tests below
                    ' undo this frame's camera move by restoring the backup.
                    MYUSER.MYMK3D.SchaueCam(0.02F, 5S)

                    'Collison RaumBox
                    If MYUSER.MYMK3D.RaumCollision(New Vector3(-0.5F, -0.5F, -0.5F), New Vector3(3.0F, 1.5F, 5.5F), New Vector3(MYUSER.MYMK3D.camWeltPositionX, MYUSER.MYMK3D.camWeltPositionY, MYUSER.MYMK3D.camWeltPositionZ)) Then
                        ' The room box spans -0.5 to 3.0, -0.5 to 1.5 and -0.5 to 5.5, which is
                        ' the room widened by 0.5 on every side.
                        MYUSER.MYMK3D.camWeltPositionX = MYUSER.MYMK3D.camWeltPositionXBackup
                        MYUSER.MYMK3D.camWeltPositionY = MYUSER.MYMK3D.camWeltPositionYBackup
                        MYUSER.MYMK3D.camWeltPositionZ = MYUSER.MYMK3D.camWeltPositionZBackup
                    End If
                    'Collison Stahl oder reale hard objects
                    If MYUSER.MYMK3D.VertexStrahlCollisionCam(New Vector3(MYUSER.MYMK3D.camWeltPositionX, MYUSER.MYMK3D.camWeltPositionY, MYUSER.MYMK3D.camWeltPositionZ), New Vector3(MYUSER.MYMK3D.camViewX, MYUSER.MYMK3D.camViewY, MYUSER.MYMK3D.camViewZ), 0, 260) Then
                        ' 260 equals 780 / 3, the number of triangles in vertex buffer 0.
                        MYUSER.MYMK3D.camWeltPositionX = MYUSER.MYMK3D.camWeltPositionXBackup
                        MYUSER.MYMK3D.camWeltPositionY = MYUSER.MYMK3D.camWeltPositionYBackup
                        MYUSER.MYMK3D.camWeltPositionZ = MYUSER.MYMK3D.camWeltPositionZBackup
                    End If
                    'Collison VectorBox
                    If MYUSER.MYMK3D.VektorCollision(New Vector3(1.075F, 0.0F, 2.825F), New Vector3(1.425F, 0.78F, 3.175F), New Vector3(MYUSER.MYMK3D.camWeltPositionX, MYUSER.MYMK3D.camWeltPositionY, MYUSER.MYMK3D.camWeltPositionZ)) Then
                        ' This box spans 0.175 around the mesh position (1.25, 3.0) in x and z and
                        ' 0 to 0.78 in height, so a hit keeps the camera out of the mesh.
                        MYUSER.MYMK3D.camWeltPositionX = MYUSER.MYMK3D.camWeltPositionXBackup
                        MYUSER.MYMK3D.camWeltPositionY = MYUSER.MYMK3D.camWeltPositionYBackup
                        MYUSER.MYMK3D.camWeltPositionZ = MYUSER.MYMK3D.camWeltPositionZBackup
                    End If

                    MYUSER.MYMK3D.SetzeTextur(1)
                    ' The count is vertices / 3: the 300-vertex floor and ceiling give 100, the
                    ' 60-vertex side walls 20 and the 30-vertex end walls 10, matching the layout
                    ' of ArrayBuffer.
                    MYUSER.MYMK3D.RenderPolygon(0, 0, 100)
                    MYUSER.MYMK3D.SetzeTextur(2)
                    MYUSER.MYMK3D.RenderPolygon(0, 300, 100)
                    MYUSER.MYMK3D.SetzeTextur(3)
                    MYUSER.MYMK3D.RenderPolygon(0, 600, 20)
                    MYUSER.MYMK3D.SetzeTextur(3)
                    MYUSER.MYMK3D.RenderPolygon(0, 660, 20)
                    MYUSER.MYMK3D.SetzeTextur(3)
                    MYUSER.MYMK3D.RenderPolygon(0, 720, 10)
                    MYUSER.MYMK3D.SetzeTextur(3)
                    MYUSER.MYMK3D.RenderPolygon(0, 750, 10)

                    ' The angle runs 0, 1, ... 360 and then back to 0.
                    If Dreher >= 360 Then
                        Dreher = 0
                    Else
                        Dreher = Dreher + 1S
                    End If

                    MYUSER.MYMK3D.RenderMeshSimple(1, New Vector3(1.25, 0.0, 3.0), 30S, 0.0, Dreher, 0.0)

                    MYUSER.MYMK3D.BerechneCam()

                    MYUSER.MYMK3D.TextAusgabe(0, 5, "close to exit", True)

                    MYUSER.MYMK3D.EndeSynchronisation(mModul.FRAMES.FPS40)
                Catch e As Direct3D.DeviceLostException
                    ' A lost device while drawing is handled here instead of ending the loop; the
                    ' next pass checks MyLoosed again.
                    MYUSER.MYMK3D.ProgrammMaximieren(MYUSER.GetDirectX3DForm())
                End Try
            Else
                Application.DoEvents()
            End If
        Loop Until myexit

        ' Handlers are detached before the release below, so a device event during shutdown cannot
        ' reload resources that are being freed.
        RemoveHandler MYUSER.MYMK3D.MyDeviceLoost, AddressOf OnMyDeviceLoost
        RemoveHandler MYUSER.MYMK3D.MyDeviceReset, AddressOf OnMyDeviceReset

        ' Teardown mirrors startup in reverse: geometry, then surfaces, then the light, then the
        ' 3D object and its form.
        KillAllVertexes()
        LöscheAlleSurfaces()

        MYUSER.MYMK3D.SetzeLichtSchalter(1, False)
        MYUSER.MYMK3D.FreigabeLicht(1)

        MYUSER.MYMK3D.DeAktiviere()
        MYUSER.DeleteDirectX3DForm()
    End Sub
End Module
