Imports albefen.Mappetizer4ArcGIS.Core.Logging
Imports stdole

Namespace Helpers
    ''' <summary>
    ''' Helperclass containing a method for converting an ipicturedisp to a iimage.
    ''' </summary>
    ''' <remarks></remarks>
    <Logging.Logging> _
    Friend Class ImageConvert
        Inherits System.Windows.Forms.AxHost

#Region "Constructors"

        ''' <summary>
        ''' Deriving from AxHost gives access to its protected shared GetPictureFromIPicture, which
        ''' is used as the fallback in GetImage.
        ''' </summary>
        Friend Sub New()
            MyBase.New("00AB5D8D-2B8F-416b-9761-92FACC8872BE")
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Converts a StdPicture object into a .NET Image object.
        ''' </summary>
        ''' <param name="pic">Stdpicture which is to be converted.</param>
        ''' <returns>Returns the Image object that corresponds to the given StdPicture.</returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property GetImage(pic As IPictureDisp) As System.Drawing.Bitmap
            Get
                Try
                    ' The direct conversion from the picture handle is tried first. If it throws
                    ' an ExternalException, AxHost's conversion is used and copied into a new
                    ' Bitmap.
                    Return System.Drawing.Image.FromHbitmap(New IntPtr(pic.Handle))
                Catch exc As Runtime.InteropServices.ExternalException
                    Using picture As System.Drawing.Image = GetPictureFromIPicture(pic)
                        Return New System.Drawing.Bitmap(picture)
                    End Using
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Change the background color of the image.
        ''' This can produce a quality difference on simple drawings and can flip the original image.
        ''' </summary>
        ''' <param name="imageSource">Image which is to be converted.</param>
        ''' <param name="backColor">Color of the background.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ChangeBackgroundColor(imageSource As System.Drawing.Image, _
                                              backColor As System.Drawing.Color) As System.Drawing.Image
            ' The new bitmap has the default 32-bit ARGB format whatever the source format is.
            Dim targetImage As New System.Drawing.Bitmap(imageSource.Width, imageSource.Height)
            Using graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(targetImage)
                ' The background is filled before the image is drawn, so transparent source pixels
                ' show backColor.
                Using backBrush As New System.Drawing.SolidBrush(backColor)
                    graphics.FillRectangle(backBrush, 0, 0, imageSource.Width, imageSource.Height)
                End Using
                graphics.DrawImage(imageSource, 0, 0)
            End Using
            Return targetImage
        End Function

        ''' <summary>
        ''' Changes the foreground color, but only if the image contains just two colors.
        ''' </summary>
        ''' <param name="bitmapSource"></param>
        ''' <param name="foreColor"></param>
        ''' <remarks></remarks>
        Friend Sub ChangeForegroundColor(bitmapSource As System.Drawing.Bitmap, _
                                         foreColor As System.Drawing.Color)
            ' Other pixel formats are left unchanged without notice.
            If bitmapSource.PixelFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
                ' Change black to foreColor.
                ' Indexed 0 - FillColor
                Dim bitmapPalette As System.Drawing.Imaging.ColorPalette = bitmapSource.Palette
                bitmapPalette.Entries(0) = foreColor
                ' Image.Palette returns a copy, so the edited palette must be assigned back to
                ' take effect.
                bitmapSource.Palette = bitmapPalette
            End If
        End Sub

        Friend Sub SwapColors(bitmapSource As System.Drawing.Bitmap)
            If bitmapSource.PixelFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
                ' Get black and white.
                Dim bitmapIndex0 As System.Drawing.Color = bitmapSource.Palette.Entries(0)
                Dim bitmapIndex1 As System.Drawing.Color = bitmapSource.Palette.Entries(1)

                ' Change black to foreColor.
                ' Indexed 0 - FillColor
                Dim bitmapPalette As System.Drawing.Imaging.ColorPalette = bitmapSource.Palette
                ' Swapping the two entries inverts the two-colour image; calling this twice
                ' restores it.
                bitmapPalette.Entries(0) = bitmapIndex1
                bitmapPalette.Entries(1) = bitmapIndex0

                bitmapSource.Palette = bitmapPalette
            End If
        End Sub

        Friend Function ConvertFontToImage(ByVal fileName As String, ByVal parameters As String) As Boolean
            ' Success is judged only by fileName existing afterwards. A file left from an earlier
            ' run also counts as success.
            IOHelpers.RunImageMagick(parameters)

            If IO.File.Exists(fileName) Then
                Return True
            Else
                Return False
            End If
        End Function

#End Region

    End Class
End Namespace
