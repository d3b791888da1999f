''' <summary>
''' Second-level menu opened from Form1: its three buttons call Show on add_ai, spawn_ai and name_ai
''' without passing any data, and its Load handler does nothing.
''' </summary>
Public Class ai_menu

    Private Sub cmdOpenfrm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenfrm.Click
        add_ai.Show()
    End Sub

    Private Sub cmdopenfrm2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdopenfrm2.Click
        spawn_ai.Show()
    End Sub

    Private Sub cmdopenfrm3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdopenfrm3.Click
        name_ai.Show()
    End Sub

    Private Sub ai_menu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
