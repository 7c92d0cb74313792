Partial Class ProfilePickerForm
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            For Each t In _tiles
                If t.Image IsNot Nothing Then
                    Try
                        t.Image.Dispose()
                    Catch
                        ' ignore
                    End Try
                End If
            Next
            _tiles.Clear()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
