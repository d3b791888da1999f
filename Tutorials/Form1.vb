''' <summary>
''' Acts as the starting menu: its four buttons call Show on ai_menu, pmi, rain_snow and setup, so
''' navigation branches out from here and no data is passed between windows.
''' </summary>
Public Class Form1

    Private Sub cmdOpenfrm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenfrm.Click
        ai_menu.Show()
    End Sub

    Private Sub cmdopenfrm2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdopenfrm2.Click
        pmi.Show()
    End Sub

    Private Sub cmdopenfrm3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdopenfrm3.Click
        rain_snow.Show()
    End Sub

    Private Sub cmdopenfrmsetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdopenfrmsetup.Click
        setup.Show()
    End Sub
End Class
