''' <summary>
''' Declares a public class whose only method handles the base Load event with an empty body.
''' </summary>
Public Class rain_snow

    Private Sub rain_snow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
