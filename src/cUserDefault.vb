Namespace UserDefault
    Public Class cUserDefault
        ''' <summary>
        ''' Engine instance created with this object, ready for Aktiviere on the form below.
        ''' </summary>
        Public MYMK3D As New cMK3D
        Private WithEvents MyForm As Form
        Private MyKeyAsci As Integer
        Public Sub ShowDirectX3DForm()
            MyForm = New Form
            MyForm.Text = "DirectX 3D"
            ' 640 × 480 gives the 4:3 aspect that SetzeProjektion reads.
            MyForm.ClientSize = New Size(640, 480)
            MyForm.Show()
        End Sub
        Public Function GetDirectX3DForm() As Form
            Return MyForm
        End Function
        Public Sub DeleteDirectX3DForm()
            MyForm.Dispose()
            ' Cleared so that GetDirectX3DForm returns Nothing once the form is gone.
            MyForm = Nothing
        End Sub
        Public Function GetKeyAsci() As Integer
            ' Reads and then clears the key, so each press is reported once and 0 means no new
            ' key.
            GetKeyAsci = MyKeyAsci
            MyKeyAsci = 0
        End Function
        Private Sub MyForm_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles MyForm.KeyPress
            MyKeyAsci = AscW(e.KeyChar)
        End Sub
        ' Closing counts as Escape: the loop ends, cleans up and disposes the form.
        Private Sub MyForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyForm.FormClosing
            ' Cancelled so the form stays alive until DeleteDirectX3DForm disposes it.
            e.Cancel = True
            MyKeyAsci = 27
        End Sub
    End Class
End Namespace
