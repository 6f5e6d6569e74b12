' Converts WPF bitmaps to and from Base64 text, with JPEG as the encoded form, and scales or crops
' them to a target photo size. PhotoWidth and PhotoHeight are the shared state that every resize
' and crop reads. ResizeCrop chains the two steps: it scales the image so that it covers the
' target box, then cuts out the centre.
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class ImageHelperClass
    Public Property PhotoHeight As Integer = 300 '*** Default photo height
    Public Property PhotoWidth As Integer = 200  '*** Default photo width

    ''' <summary>
    ''' Setting this narrows the Double dimensions of Size to the Integer properties.
    ''' </summary>
    Public Property PhotoSize As Windows.Size
        Get
            Return New Windows.Size(PhotoWidth, PhotoHeight)
        End Get
        Set(ByVal value As Windows.Size)
            PhotoWidth = value.Width
            PhotoHeight = value.Height
        End Set
    End Property

    Public Function ToBase64String(ByVal MyImage As BitmapSource) As String
        Dim memStream As New MemoryStream
        Dim encoder As New JpegBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(MyImage))
        ' ToArray copies the stream's whole contents, whatever its current position is.
        encoder.Save(memStream)
        Return ToBase64String(memStream)
    End Function

    Public Function ToBase64String(ByRef memStream As MemoryStream) As String
        Return Convert.ToBase64String(memStream.ToArray)
    End Function

    Public Function FromBase64String(ByVal base64 As String) As BitmapImage
        Dim MyImage As New BitmapImage
        If base64 <> "" Then
            Try
                Dim imageBytes As Byte() = Convert.FromBase64String(base64)
                Using ms As New MemoryStream(imageBytes)
                    MyImage.BeginInit()
                    ' OnLoad reads the pixels during EndInit, so the image remains usable after
                    ' the Using block disposes the stream.
                    MyImage.CacheOption = BitmapCacheOption.OnLoad
                    MyImage.StreamSource = ms
                    MyImage.EndInit()
                End Using
            Catch ex As Exception
                '*** Return an emty image
            End Try
        End If
        Return MyImage
    End Function

    Public Function Resize(ByRef MyImage As BitmapSource) As BitmapSource
        ' The two ratios are independent, so the aspect ratio can change. For example, 400x600
        ' scaled to 200x300 gives 0.5 on both axes.
        Dim xRatio As Double = PhotoWidth / MyImage.PixelWidth
        Dim yRatio As Double = PhotoHeight / MyImage.PixelHeight
        Return New TransformedBitmap(MyImage, New ScaleTransform(xRatio, yRatio))
    End Function

    Public Function ResizeKeepAspect(ByRef MyImage As BitmapSource) As BitmapSource
        Dim xRatio As Double = PhotoWidth / MyImage.PixelWidth
        Dim yRatio As Double = PhotoHeight / MyImage.PixelHeight
        ' The larger ratio wins, so the result covers the target box on both axes. For example,
        ' 400x300 scaled to 200x300 gives 0.5 and 1.0, both become 1.0, and the output stays
        ' 400x300.
        If xRatio < yRatio Then
            xRatio = yRatio
        Else
            yRatio = xRatio
        End If
        Return New TransformedBitmap(MyImage, New ScaleTransform(xRatio, yRatio))
    End Function

    Public Function ResizeCrop(ByRef MyImage As BitmapSource) As BitmapSource
        Return Crop(ResizeKeepAspect(MyImage))
    End Function

    Public Function Crop(ByRef MyImage As BitmapSource) As BitmapSource
        ' Crops only when the image is at least the target size on both axes; otherwise it is
        ' returned unchanged. For example, 400x300 cropped to 200x300 starts at left (400-200)/2 =
        ' 100 and top 0.
        If MyImage.PixelWidth >= PhotoWidth And MyImage.PixelHeight >= PhotoHeight Then
            Dim LeftPos As Integer = (MyImage.PixelWidth - PhotoWidth) / 2
            Dim TopPos As Integer = (MyImage.PixelHeight - PhotoHeight) / 2
            Dim BoundBox As New System.Windows.Int32Rect(LeftPos, TopPos, PhotoWidth, PhotoHeight)
            Return New CroppedBitmap(MyImage, BoundBox)
        Else
            Return MyImage
        End If
    End Function

End Class
