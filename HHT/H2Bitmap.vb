''' <summary>The frame for version 8 bitmaps; frmMain holds one but calls nothing on it.</summary>
Public Class H2Bitmap
    Inherits System.Windows.Forms.UserControl
End Class
