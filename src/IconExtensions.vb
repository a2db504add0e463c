' Rescales icons and bitmaps with high-quality GDI+ settings. The icon overload converts to a
' bitmap, resizes it through the bitmap overload and wraps the result as a new icon handle.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices

Public Module IconExtensions

    <Extension()>
    Public Function Resized(this As Icon, w As Integer, h As Integer) As Icon
        Using bm As Bitmap = this.ToBitmap, resBm As Bitmap = Resized(bm, w, h)
            Return Icon.FromHandle(resBm.GetHicon)
        End Using
    End Function

    <Extension()>
    Public Function Resized(src As Bitmap, w As Integer, h As Integer) As Bitmap
        Dim bm As New Bitmap(w, h)
        Using g = Graphics.FromImage(bm)
            With g
                ' SourceCopy writes pixels, alpha included, instead of blending them over the
                ' blank target.
                .CompositingMode = CompositingMode.SourceCopy
                .CompositingQuality = CompositingQuality.HighQuality
                .InterpolationMode = InterpolationMode.HighQualityBicubic
                .SmoothingMode = SmoothingMode.HighQuality
                .PixelOffsetMode = PixelOffsetMode.HighQuality
            End With
            Using attributes = New ImageAttributes
                ' Mirrored wrapping keeps bicubic sampling at the edges from pulling in
                ' transparent pixels beyond the source.
                attributes.SetWrapMode(WrapMode.TileFlipXY)
                g.DrawImage(src, New Rectangle(0, 0, w, h), 0, 0, src.Width, src.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using
        Return bm
    End Function

End Module
