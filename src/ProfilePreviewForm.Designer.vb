Partial Class ProfilePreviewForm
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then DisposeImage()
        MyBase.Dispose(disposing)
    End Sub
End Class
