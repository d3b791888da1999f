''' <summary>
''' Opens every lesson page from the tutorial main form and its AI menu by clicking their buttons.
''' It then checks that each page shows text in RichTextBox1 and closes it.
''' </summary>
Public Class TutorialsTests
    Private Shared Function Opened(ByVal name As String) As Form
        ' First throws if no open form has that name, so a button that opens nothing fails the
        ' test here.
        Return Application.OpenForms.Cast(Of Form).First(Function(f) f.Name = name)
    End Function

    <Fact>
    Public Sub EveryPageOpensWithItsLesson()
        Dim main As New Tutorials.Form1
        main.Show()
        Assert.NotNull(main.BackgroundImage)
        main.cmdOpenfrm.PerformClick()
        Dim menu As Tutorials.ai_menu = Opened("ai_menu")
        menu.cmdOpenfrm.PerformClick()
        menu.cmdopenfrm2.PerformClick()
        menu.cmdopenfrm3.PerformClick()
        main.cmdopenfrm2.PerformClick()
        main.cmdopenfrm3.PerformClick()
        main.cmdopenfrmsetup.PerformClick()
        For Each name As String In {"add_ai", "spawn_ai", "name_ai", "pmi", "rain_snow", "setup"}
            Dim page As Form = Opened(name)
            Assert.NotEmpty(CType(page.Controls("RichTextBox1"), RichTextBox).Text)
            page.Close()
        Next
        menu.Close()
        main.Close()
    End Sub
End Class
