Imports Microsoft.DirectX
Imports Xunit
Public Class Tests
    Private Class Fenster
        Inherits Form
        ''' <summary>
        ''' Raises the protected key event so that cMK3D's KeyDown handler records the key.
        ''' </summary>
        Public Sub Drücke(ByVal Taste As Keys)
            OnKeyDown(New KeyEventArgs(Taste))
        End Sub
    End Class
    <Fact> Public Sub ClosingTheWindowEndsTheProgram()
        Dim Uhr As New Timer With {.Interval = 300, .Enabled = True}
        ' After 300 ms the form is closed while MyOnEventUser runs, and the call must then return
        ' with the form deleted.
        AddHandler Uhr.Tick, Sub() MYUSER.GetDirectX3DForm().Close()
        MyOnEventUser()
        Uhr.Dispose()
        Assert.Null(MYUSER.GetDirectX3DForm())
    End Sub
    <Fact> Public Sub WalkingStopsAtWallsAndBoxes()
        Dim Form As New Fenster, Wand(5) As D3DVERTEX, Min As New Vector3(0, 0, 0), Max As New Vector3(1, 1, 1), Draußen As New Vector3(1.01, 1, 1)
        With New cMK3D
            .Aktiviere(Form)
            ' Angles of 90 and 90 point the view along +Z, so one Up step of 0.02 moves Z by 0.02.
            .camRotatedX = 90
            .camRotatedY = 90
            Form.Drücke(Keys.Up)
            .SchaueCam(0.02F, 5S)
            Assert.Equal(0.02, .camWeltPositionZ, 6)
            ' A 1 × 1 wall at z = 1 facing -Z, made of two triangles in six vertices.
            .MakeBeschlagRechteck(0, 0, 1, 1, 1, Wand, 0, False)
            .ErstelleVertexBuffer(0, 6)
            .ÜbergabeDrawPrimitive(0, Wand, 0, 6)
            Assert.True(.VertexStrahlCollisionCam(New Vector3(0.5, 0.5, 0.95), New Vector3(0, 0, 1), 0, 2))
            Assert.False(.VertexStrahlCollisionCam(New Vector3(0.5, 0.5, 0.85), New Vector3(0, 0, 1), 0, 2))
            ' Max lies on the boundary and counts as inside, while Draußen is just past it in X.
            Assert.True(.VektorCollision(Min, Max, Max) And Not .RaumCollision(Min, Max, Max))
            Assert.True(.RaumCollision(Min, Max, Draußen) And Not .VektorCollision(Min, Max, Draußen))
        End With
    End Sub
    <Fact> Public Sub ALostDeviceIsReset()
        Dim Form As New Form, Engine As New cMK3D, Folge As String = ""
        Engine.Aktiviere(Form)
        ' Records the event order and the flag seen in the lost handler. The expected string shows
        ' MyLoosed is True there and False after the reset.
        AddHandler Engine.MyDeviceLoost, Sub(f) Folge &= "Lost" & Engine.MyLoosed
        AddHandler Engine.MyDeviceReset, Sub(f) Folge &= "Reset"
        Engine.ProgrammMaximieren(Form)
        Assert.Equal("LostTrueResetFalse", Folge & Engine.MyLoosed)
    End Sub
    <Theory, InlineData("MakePlattformRechteck"), InlineData("MakeSeitenRechteck"), InlineData("MakeBeschlagRechteck")>
    Public Sub RectanglesWindAlongTheirNormals(ByVal Make As String)
        Dim v(11) As D3DVERTEX
        For n = 0 To 6 Step 6
            ' The first call, at n = 0, is not turned; the second, at n = 6, is.
            CallByName(New cMK3D, Make, CallType.Method, 0, 0, 0, 1, 2, v, n, n > 0)
        Next
        Assert.Equal({v(0).nx, v(0).ny, v(0).nz}, {-v(6).nx, -v(6).ny, -v(6).nz})
        For i = 0 To 9 Step 3
            Dim a = v(i), x1 = v(i + 1).x - a.x, y1 = v(i + 1).y - a.y, z1 = v(i + 1).z - a.z, x2 = v(i + 2).x - a.x, y2 = v(i + 2).y - a.y, z2 = v(i + 2).z - a.z
            ' Normal · (e1 × e2) > 0 for all four triangles, so each winds along its normal.
            Assert.True(a.nx * (y1 * z2 - z1 * y2) + a.ny * (z1 * x2 - x1 * z2) + a.nz * (x1 * y2 - y1 * x2) > 0)
        Next
    End Sub
End Class
