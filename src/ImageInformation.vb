' Keeps an original image alongside a scaled copy and converts coordinates, points and rectangles
' between the two. SetOriginalImage records the source size. ZoomImage asks SetImageZoom to render
' a new bitmap at a given percentage, then reads the zoomed size back from whatever image is held.
' Every conversion scales by the ratio of zoomed to original dimension, but only while
' iCurrentZoomFactor is nonzero; otherwise values pass through unchanged. SetOriginalImage
' therefore has to run before ZoomImage, which reads the source size, and before any scaling
' conversion, which divides by iWidth and iHeight.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class ImageInformation
    Public iHeight As Integer = 0
    Public iWidth As Integer = 0
    Public iZoomedHeight As Integer = 0
    Public iZoomedWidth As Integer = 0

    Public iOriginX As Integer = 0
    Public iOriginY As Integer = 0
    Public dUomPerPixel As Double = 0
    Public sUnitOfMeasure As String = ""

    ''' <summary>
    ''' Percentage last applied by ZoomImage; 0 means no zoom is in effect, and every conversion
    ''' method then returns its input unchanged.
    ''' </summary>
    Public iCurrentZoomFactor As Integer = 0
    Public iImageID As Integer = -1
    Public sImageDescription As String = ""

    Public imgImageOriginal As Image = Nothing
    Public imgImageZoomed As Image = Nothing
    Private m_rectRef As Rectangle = New Rectangle
    Public Property rectRef() As Rectangle
        Get
            Return m_rectRef
        End Get
        Set(ByVal Value As Rectangle)
            m_rectRef = Value
        End Set
    End Property

    ''' <summary>
    ''' Caches the source dimensions used by SetImageZoom and by every conversion; passing Nothing
    ''' fails on reading Height.
    ''' </summary>
    Public Sub SetOriginalImage(ByVal imgOriginal As System.Drawing.Image)
        imgImageOriginal = imgOriginal
        iHeight = imgOriginal.Height
        iWidth = imgOriginal.Width
    End Sub

    Public Function GetOriginalImage() As System.Drawing.Image
        Return imgImageOriginal
    End Function

    Public Function GetZoomedImage() As System.Drawing.Image
        Return imgImageZoomed
    End Function

    ''' <summary>
    ''' Records the zoomed size but leaves iCurrentZoomFactor alone, so while that is 0 the
    ''' conversions still ignore this image.
    ''' </summary>
    Public Sub SetZoomedImage(ByVal imgZoomed As System.Drawing.Image)
        imgImageZoomed = imgZoomed
        iZoomedWidth = imgZoomed.Width
        iZoomedHeight = imgZoomed.Height
    End Sub

    ''' <summary>
    ''' imgImageZoomed is handed over ByRef, so SetImageZoom can replace it with the new bitmap.
    ''' </summary>
    Public Sub ZoomImage(ByVal iZoomFactor As Integer)
        SetImageZoom(imgImageZoomed, imgImageOriginal, iZoomFactor)
        If imgImageZoomed Is Nothing Then Exit Sub ' no zoomed image could be made: the zoom stays as it was
        iZoomedWidth = imgImageZoomed.Width
        iZoomedHeight = imgImageZoomed.Height
        ' The sizes above come from the image actually held, so if SetImageZoom kept the previous
        ' image the conversions stay consistent with it; a factor of 0 leaves the image untouched
        ' but makes every conversion a pass-through.
        iCurrentZoomFactor = iZoomFactor
    End Sub

    Public Sub ConvertXYToZoomed(ByVal xLoc As Integer, ByVal yLoc As Integer, ByRef xZoomed As Integer, ByRef yZoomed As Integer)
        If iCurrentZoomFactor <> 0 Then
            ' VB's / divides in floating point and the result is rounded to Integer. For example,
            ' xLoc 50 on a 200-wide original zoomed to 300 gives 50 / 200 * 300 = 75.
            xZoomed = xLoc / iWidth * iZoomedWidth
            yZoomed = yLoc / iHeight * iZoomedHeight
        Else
            xZoomed = xLoc
            yZoomed = yLoc
        End If
    End Sub

    Public Sub ConvertZoomedToXY(ByVal xZoomed As Integer, ByVal yZoomed As Integer, ByRef xLoc As Integer, ByRef yLoc As Integer)
        If iCurrentZoomFactor <> 0 Then
            ' Inverse of ConvertXYToZoomed: 75 / 300 * 200 gives back 50. Rounding on each trip
            ' can shift a value by one pixel.
            xLoc = xZoomed / iZoomedWidth * iWidth
            yLoc = yZoomed / iZoomedHeight * iHeight
        Else
            xLoc = xZoomed
            yLoc = yZoomed
        End If
    End Sub

    ''' <summary>
    ''' ByRef form of the point conversion; fractions are kept because PointF holds Single
    ''' coordinates.
    ''' </summary>
    Public Sub ConvertPointToZoomed(ByVal p As PointF, ByRef pZoomed As PointF)
        If iCurrentZoomFactor <> 0 Then
            pZoomed.X = p.X / iWidth * iZoomedWidth
            pZoomed.Y = p.Y / iHeight * iZoomedHeight
        Else
            pZoomed.X = p.X
            pZoomed.Y = p.Y
        End If
    End Sub

    Public Function ConvertPointToZoomed(ByVal p As PointF) As PointF
        Dim pZoomed As PointF
        If iCurrentZoomFactor <> 0 Then
            pZoomed.X = p.X / iWidth * iZoomedWidth
            pZoomed.Y = p.Y / iHeight * iZoomedHeight
        Else
            pZoomed.X = p.X
            pZoomed.Y = p.Y
        End If
        Return pZoomed
    End Function

    Public Sub ConvertZoomedToPoint(ByVal pZoomed As PointF, ByRef p As PointF)
        If iCurrentZoomFactor <> 0 Then
            ' Multiplies before dividing, unlike ConvertZoomedToXY; in floating point the result
            ' is the same up to rounding.
            p.X = pZoomed.X * iWidth / iZoomedWidth
            p.Y = pZoomed.Y * iHeight / iZoomedHeight
        Else
            p.X = pZoomed.X
            p.Y = pZoomed.Y
        End If
    End Sub

    Public Function ConvertZoomedToPoint(ByVal pZoomed As PointF) As PointF
        Dim p As PointF
        If iCurrentZoomFactor <> 0 Then
            p.X = pZoomed.X * iWidth / iZoomedWidth
            p.Y = pZoomed.Y * iHeight / iZoomedHeight
        Else
            p.X = pZoomed.X
            p.Y = pZoomed.Y
        End If
        Return p
    End Function

    ''' <summary>
    ''' Width and height are scaled with the same ratios as the position by passing them through as
    ''' a point. For example, with a 200x100 original zoomed to 400x200, (10, 20, 40, 30) becomes
    ''' (20, 40, 80, 60). The Single values are rounded to Integer when the Rectangle is built.
    ''' </summary>
    Public Function ConvertRectToZoomed(ByVal r As Rectangle) As Rectangle
        Dim p1 As PointF
        ConvertPointToZoomed(New PointF(r.X, r.Y), p1)

        Dim p2 As PointF
        ConvertPointToZoomed(New PointF(r.Width, r.Height), p2)

        Return New Rectangle(New Point(p1.X, p1.Y), New Size(p2.X, p2.Y))
    End Function

    ''' <summary>
    ''' Inverse of ConvertRectToZoomed; with the sizes above, (20, 40, 80, 60) maps back to (10, 20,
    ''' 40, 30).
    ''' </summary>
    Public Function ConvertZoomedToRect(ByVal rZoomed As Rectangle) As Rectangle
        Dim p1 As PointF
        ConvertZoomedToPoint(New PointF(rZoomed.X, rZoomed.Y), p1)

        Dim p2 As PointF
        ConvertZoomedToPoint(New PointF(rZoomed.Width, rZoomed.Height), p2)

        Return New Rectangle(New Point(p1.X, p1.Y), New Size(p2.X, p2.Y))
    End Function

    Public Sub SetImageZoom(ByRef imageToSet As System.Drawing.Image, ByVal srcImage As System.Drawing.Image, ByVal zoomLevel As Integer)
        Try
            ' Example: zoomLevel 150 on a 200x100 source gives dPerc 1.5 and a 300x150 bitmap;
            ' zoomLevel 0 does nothing.
            Dim dPerc As Double = zoomLevel / 100.0
            If zoomLevel <> 0 Then
                Dim bmpNew As Bitmap = Nothing
                Try
                    ' The Double dimensions are rounded to Integer. If the Bitmap constructor
                    ' throws, for example when a dimension comes out at 0 or below, imageToSet
                    ' keeps its previous image.
                    bmpNew = New Bitmap(dPerc * srcImage.Width, dPerc * srcImage.Height, PixelFormat.Format32bppPArgb)
                Catch ex As Exception
                    Exit Sub
                End Try

                ' From here the caller's reference holds the new, still blank bitmap, even if the
                ' drawing below fails.
                imageToSet = Nothing
                imageToSet = bmpNew
                Dim gTemp As Graphics = Graphics.FromImage(bmpNew)
                gTemp.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                Dim r As Rectangle = New Rectangle(0, 0, bmpNew.Width, bmpNew.Height)
                ' The full source rectangle, in pixels, is drawn into the whole destination, so
                ' the image is resampled to the new size rather than cropped.
                gTemp.DrawImage(srcImage, r, 0, 0, srcImage.Width, srcImage.Height, GraphicsUnit.Pixel)
                gTemp.Dispose()
            End If
        Catch ex As Exception
            ' Other failures are shown in a message box instead of reaching the caller.
            MsgBox("setimagezoom: " & ex.Message)
        End Try
    End Sub

End Class
