Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Captures the primary monitor into a small JPEG file, used as a
''' visual thumbnail stored alongside each profile (e.g. for the
''' profile picker, preview window …).
'''
''' The form (if any) that hosts the screenshot is hidden momentarily
''' so it doesn't show up in the live capture.
''' </summary>
Public NotInheritable Class ScreenshotHelper
    Private Sub New()
    End Sub

    Private Const ThumbnailWidth As Integer = 480
    Private Const JpegQuality As Long = 80L

    ''' <summary>
    ''' Pause after hiding the host so the desktop can repaint the area the form covered before
    ''' the screen is copied.
    ''' </summary>
    Private Const HideSettleMs As Integer = 180

    ''' <summary>
    ''' Capture the primary monitor and save a small JPEG thumbnail
    ''' to <paramref name="filePath"/>. The <paramref name="hostToHide"/>
    ''' form is hidden for the duration of the capture and restored
    ''' (if it was visible) before returning. Returns True if a frame
    ''' was successfully saved.
    ''' </summary>
    Public Shared Function CaptureToFile(filePath As String, hostToHide As Form) As Boolean
        If String.IsNullOrEmpty(filePath) Then Return False

        ' Stays False unless this call hid the form, so the Finally block only re-shows a form
        ' it hid.
        Dim wasVisible As Boolean = False
        Try
            If hostToHide IsNot Nothing AndAlso Not hostToHide.IsDisposed Then
                wasVisible = hostToHide.Visible
                If wasVisible Then
                    hostToHide.Hide()
                    ' DoEvents lets the hide be processed before the pause; without it the
                    ' form can still appear in the capture.
                    Application.DoEvents()
                    Thread.Sleep(HideSettleMs)
                End If
            End If

            CapturePrimaryMonitorToFile(filePath)
            Return True
        Catch ex As Exception
            ' Any capture, encoding or file error is reported as False instead of being
            ' thrown.
            Return False
        Finally
            ' Guarded so a failure while re-showing the form cannot replace the result with an
            ' exception.
            Try
                If hostToHide IsNot Nothing AndAlso Not hostToHide.IsDisposed Then
                    If wasVisible Then hostToHide.Show()
                End If
            Catch
            End Try
        End Try
    End Function

    Private Shared Sub CapturePrimaryMonitorToFile(filePath As String)
        Dim monitor = Screen.PrimaryScreen
        If monitor Is Nothing Then Return
        Dim b = monitor.Bounds

        Using monitorBmp As New Bitmap(b.Width, b.Height, PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(monitorBmp)
                g.CopyFromScreen(b.Location, Point.Empty, b.Size)
            End Using

            ' Width is always 480 and height keeps the monitor's aspect. Example: 1920x1080
            ' gives ratio 0.25 and a 480x270 thumbnail.
            Dim ratio As Double = ThumbnailWidth / monitorBmp.Width
            Dim targetH As Integer = CInt(monitorBmp.Height * ratio)
            ' Bitmap needs a positive height, which rounding could drop to zero on an
            ' extremely wide monitor.
            If targetH < 1 Then targetH = 1
            Using scaled As New Bitmap(ThumbnailWidth, targetH, PixelFormat.Format24bppRgb)
                Using g = Graphics.FromImage(scaled)
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                    g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                    g.DrawImage(monitorBmp, New Rectangle(0, 0, ThumbnailWidth, targetH))
                End Using
                SaveAsJpeg(scaled, filePath, JpegQuality)
            End Using
        End Using
    End Sub

    Private Shared Sub SaveAsJpeg(image As Bitmap, filePath As String, quality As Long)
        ' filePath needs a directory part. With a bare file name, CreateDirectory throws and
        ' CaptureToFile returns False.
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        Dim encoder = GetEncoder(ImageFormat.Jpeg)
        If encoder Is Nothing Then
            ' Without a JPEG encoder the data is written as PNG at the same path. The loaders
            ' in this program use Image.FromStream, which reads the format from the content.
            image.Save(filePath, ImageFormat.Png)
            Return
        End If

        Using p As New EncoderParameters(1)
            ' The constant is a Long so that the Long overload of EncoderParameter is chosen.
            p.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, quality)
            image.Save(filePath, encoder, p)
        End Using
    End Sub

    Private Shared Function GetEncoder(format As ImageFormat) As ImageCodecInfo
        For Each codec In ImageCodecInfo.GetImageEncoders()
            If codec.FormatID = format.Guid Then Return codec
        Next
        Return Nothing
    End Function
End Class
