' Keeps a display rectangle's image slots and draws, exports and saves them. Each slot has a
' source path, a cached bitmap, a source format, a transparent colour and an exported name, and
' MaxIdx sizes all of them together. Setting Image loads and caches a bitmap. Draw, DrawOnBitmap
' and DrawFor43Inches render the slot chosen by SelectedImage, centred and clipped to the rect.
' The export methods render every non-empty slot onto a canvas of the rect's size, write it as BMP
' or PNG, and record the written name, bit depth and top-left colour per slot. Save writes a
' key=value section from that state, including names and the original-dims flag left by the last
' export, and the Load overloads read such a section back through ApplyLoadedParams.
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.IO
Imports System
Imports LordaLia.Forms
Imports LordaLia.Drawing.DisplayRects.Utilities

''' <summary>
''' The descriptor fields and export flags that choose which keys Save and the loaders use are never
''' assigned in this class. The key for slot i is the prefix plus i when only a prefix is set, the
''' i-th descriptor when only descriptors are set, and empty otherwise.
''' </summary>
Public MustInherit Class ImageDisplayRect
    Inherits DisplayRect

#Region "Public Types"

    ''' <summary>
    ''' Per-slot source format as reported by the loader. ExportBitmaps keeps an alpha canvas only
    ''' for Png and Bmp32bpp sources, and LoadBmpFromFile and RemoveBitmap reset a slot to Other.
    ''' </summary>
    Public Enum BitmapFormat
        Other
        BmpNot32bpp
        Bmp32bpp
        Png
        Jpg
    End Enum

    ''' <summary>
    ''' None draws and exports the image at its own size, centred and clipped. StretchAll scales it
    ''' to fill the rect, and ExportBitmaps treats it as if StretchToViewRect were passed.
    ''' </summary>
    Public Enum ImageResizeModes
        None
        StretchAll
    End Enum

    ''' <summary>
    ''' Field image of the BMP file header, serialised in declaration order as 14 bytes (2+4+2+2+4).
    ''' </summary>
    Public Structure BITMAPFILEHEADER
        Public bfType As Int16
        Public bfSize As Int32
        Public bfReserved1 As Int16
        Public bfReserved2 As Int16
        Public bfOffBits As Int32

        ''' <summary>
        ''' Reads type, size and pixel offset at byte offsets 0, 2 and 10, and leaves the reserved
        ''' words at 6 and 8 as they were; the buffer must hold at least 14 bytes.
        ''' </summary>
        Public Sub FromByteArray(ByRef buffer() As Byte)
            bfType = BitConverter.ToInt16(buffer, 0)
            bfSize = BitConverter.ToInt32(buffer, 2)
            bfOffBits = BitConverter.ToInt32(buffer, 10)
        End Sub

        ''' <summary>
        ''' BitConverter writes in the machine's byte order. GetBuffer returns the stream's whole
        ''' internal array, which can be longer than the 14 written bytes, so callers pass an
        ''' explicit count, as Save16BitsBitmap does with Len(header).
        ''' </summary>
        Public Function GetBytes() As Byte()
            Dim buffer() As Byte

            Using oStream As New MemoryStream
                oStream.Write(System.BitConverter.GetBytes(bfType), 0, 2)
                oStream.Write(System.BitConverter.GetBytes(bfSize), 0, 4)
                oStream.Write(System.BitConverter.GetBytes(bfReserved1), 0, 2)
                oStream.Write(System.BitConverter.GetBytes(bfReserved2), 0, 2)
                oStream.Write(System.BitConverter.GetBytes(bfOffBits), 0, 4)
                buffer = oStream.GetBuffer
            End Using

            Return buffer
        End Function
    End Structure

    ''' <summary>
    ''' Field image of the 40-byte info header (nine 4-byte and two 2-byte fields), read and written
    ''' at the same offsets.
    ''' </summary>
    Public Structure BITMAPINFOHEADER
        Public biSize As Int32
        Public biWidth As Int32
        Public biHeight As Int32
        Public biPlanes As Int16
        Public biBitCount As Int16
        Public biCompression As Int32
        Public biSizeImage As Int32
        Public biXPelsPerMeter As Int32
        Public biYPelsPerMeter As Int32
        Public biClrUsed As Int32
        Public biClrImportant As Int32

        ''' <summary>
        ''' Fills every field from offsets 0 through 36, so the buffer must hold at least 40 bytes.
        ''' </summary>
        Public Sub FromByteArray(ByRef buffer() As Byte)
            biSize = BitConverter.ToInt32(buffer, 0)
            biWidth = BitConverter.ToInt32(buffer, 4)
            biHeight = BitConverter.ToInt32(buffer, 8)
            biPlanes = BitConverter.ToInt16(buffer, 12)
            biBitCount = BitConverter.ToInt16(buffer, 14)
            biCompression = BitConverter.ToInt32(buffer, 16)
            biSizeImage = BitConverter.ToInt32(buffer, 20)
            biXPelsPerMeter = BitConverter.ToInt32(buffer, 24)
            biYPelsPerMeter = BitConverter.ToInt32(buffer, 28)
            biClrUsed = BitConverter.ToInt32(buffer, 32)
            biClrImportant = BitConverter.ToInt32(buffer, 36)
        End Sub

        ''' <summary>
        ''' Writes the fields in declaration order. As with the file header, the returned array may
        ''' exceed the 40 written bytes, so the writer copies only Len(info) bytes.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Dim buffer() As Byte

            Using oStream As New MemoryStream
                oStream.Write(BitConverter.GetBytes(biSize), 0, 4)
                oStream.Write(BitConverter.GetBytes(biWidth), 0, 4)
                oStream.Write(BitConverter.GetBytes(biHeight), 0, 4)
                oStream.Write(BitConverter.GetBytes(biPlanes), 0, 2)
                oStream.Write(BitConverter.GetBytes(biBitCount), 0, 2)
                oStream.Write(BitConverter.GetBytes(biCompression), 0, 4)
                oStream.Write(BitConverter.GetBytes(biSizeImage), 0, 4)
                oStream.Write(BitConverter.GetBytes(biXPelsPerMeter), 0, 4)
                oStream.Write(BitConverter.GetBytes(biYPelsPerMeter), 0, 4)
                oStream.Write(BitConverter.GetBytes(biClrUsed), 0, 4)
                oStream.Write(BitConverter.GetBytes(biClrImportant), 0, 4)
                buffer = oStream.GetBuffer
            End Using

            Return buffer
        End Function
    End Structure

#End Region

#Region "Private Variables"

    '#### New class variables ####
    Public Shared UnrotationForImportedImages As StandardRotations = StandardRotations._0deg
    Public Shared UnscalingForImportedImages_X As Double = Double.NaN
    Public Shared UnscalingForImportedImages_Y As Double = Double.NaN
    ''' <summary>
    ''' Default image paths per orientation, filled by LoadDefaultValues and read by DefaultImage.
    ''' The H array serves orientation 0 and the V array any other value, and each starts with two
    ''' empty slots until LoadDefaultValues replaces it with one sized to the stored image count.
    ''' </summary>
    Protected m_DefaultImagesH() As String = New String(1) {}
    Protected m_DefaultImagesV() As String = New String(1) {}

    Protected m_ImageAutoSizeMode As ImageResizeModes = ImageResizeModes.None
    ''' <summary>
    ''' Size of the last canvas written by ExportBitmaps after optional resampling; Integer.MinValue
    ''' until an export runs.
    ''' </summary>
    Protected m_ResampledWidth As Integer = Integer.MinValue
    Protected m_ResampledHeight As Integer = Integer.MinValue
    ''' <summary>
    ''' Set by ExportBitmaps when saveAlsoOriginal is passed. While it is set, Save picks the third
    ''' template part and backs images up; Save then clears it, so Save must follow the export it
    ''' describes.
    ''' </summary>
    Protected m_OriginalDimsExportedDistinct As Boolean = False

    ''' <summary>
    ''' Only written and read back by Save and the loaders; the slot arrays are sized by MaxIdx
    ''' alone.
    ''' </summary>
    Public MinIdx As Short = 0
    Protected m_MaxIdx As Short = 0
    ''' <summary>
    ''' These per-slot arrays share one length, MaxIdx + 1. Only the MaxIdx setter resizes them, and
    ''' every index-taking member assumes an index inside that range.
    ''' </summary>
    Protected m_Bitmaps() As Bitmap = New Bitmap(0) {}
    Protected m_SrcBitmapFormats() As BitmapFormat = New BitmapFormat(0) {}
    Protected m_ExportedBmpBpp() As Byte = New Byte(0) {}
    ''' <summary>
    ''' Slot rendered by the Draw methods; Draw and DrawOnBitmap do not range-check it.
    ''' </summary>
    Public SelectedImage As Short = 0
    ''' <summary>
    ''' Kept equal to MaxIdx + 1; ApplyLoadedParams reads this many image keys.
    ''' </summary>
    Protected m_nImagesNum As Short = 1
    Protected m_Images() As String = New String(0) {}
    Protected m_TransparentColor() As String = New String(0) {}
    Protected m_strMinIdxDescriptor As String
    Protected m_strMaxIdxDescriptor As String
    Protected m_strImageDescriptorPrefix As String
    Protected m_strImageDescriptors() As String = New String(0) {}
    Protected m_strDefaultRelImagePath As String
    Protected m_bExportUsed As Boolean
    Protected m_bExportDisplayRect As Boolean
    Protected m_bExportIdxs As Boolean
    Protected m_bExportImages As Boolean
    ''' <summary>
    ''' Items written verbatim as lines by Save; after a load, ReplaceKeysWithValues turns its
    ''' contents into the loaded values.
    ''' </summary>
    Protected m_AdditionalEsportableInfo As Collection = Nothing
    ''' <summary>
    ''' File name each slot was last written under. The Image setter resets an entry to the source
    ''' path, and ExportBitmaps overwrites it with the written name.
    ''' </summary>
    Protected m_ExportedImagesNames() As String = New String(0) {}

#End Region

    '#### Common Properties ####

#Region "Public Properties"
    Public Sub New(ByVal testForIntersect As Boolean, _
                   Optional ByVal parentScreenName As String = Nothing, _
                   Optional ByVal testForProximity As Boolean = False)
        MyBase.New(testForIntersect, parentScreenName, testForProximity)
    End Sub

    ''' <summary>
    ''' Any orientation other than 0 reads the vertical defaults. The index must fit the array
    ''' LoadDefaultValues last stored, which has two slots before any call.
    ''' </summary>
    Public ReadOnly Property DefaultImage(ByVal forWichOrientation As Integer, ByVal imageIndex As Integer) As String
        Get
            If forWichOrientation = 0 Then
                Return m_DefaultImagesH(imageIndex)
            Else
                Return m_DefaultImagesV(imageIndex)
            End If
        End Get
    End Property

    Public Property ImageAutoSizeMode() As ImageResizeModes
        Get
            Return m_ImageAutoSizeMode
        End Get
        Set(ByVal value As ImageResizeModes)
            m_ImageAutoSizeMode = value
        End Set
    End Property
#End Region

    '#### Image Management Code ####

    'File altro dispositivo
    Public Property Image(Optional ByVal Index As Short = 0) As String
        Get
            Return m_Images(Index)
        End Get
        Set(ByVal value As String)
            ' The path is stored before any check, so a rejected or missing file still becomes the
            ' slot's path while its cached bitmap stays as it was.
            m_Images(Index) = value
            If value <> "" AndAlso My.Computer.FileSystem.FileExists(value) Then
                ' PlayList items skip the name check. Other items load only names CheckImagePath
                ' accepts; otherwise an error box quotes the maximum name length.
                If ItemName = DisplayItem.PlayList OrElse Utilities.Utilities.CheckImagePath(value) Then
                    LoadBmpFromFile(Index, value)
                Else
                    MessageBox.Show(Path.GetFileName(value) & ", " & Initialization.Strings("INVALID_IMAGE_NAME") & GlobalData.g_MaxImageNameLength.ToString(), GlobalData.g_AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            ElseIf value = "" Then
                ' An empty path disposes the slot's bitmap and resets its format.
                RemoveBitmap(Index)
            End If
            ' Every assignment resets the exported name to the source path until the next export
            ' overwrites it.
            m_ExportedImagesNames(Index) = m_Images(Index)
        End Set
    End Property

    'File breve
    Public Overridable ReadOnly Property ImageName(Optional ByVal Index As Integer = 0, _
                                                   Optional ByVal ForcedExtension As String = "bmp" _
                                                   ) As String
        Get
            ' An empty or Nothing path gives an empty name. Otherwise the folder is dropped and,
            ' unless ForcedExtension is empty, the extension is replaced: 'img/logo.png' gives
            ' 'logo.bmp' by default and 'logo.png' with an empty ForcedExtension.
            If m_Images(Index) Is Nothing OrElse m_Images(Index) = "" Then
                Return String.Empty
            End If

            Dim strImageName As String = ""
            If ForcedExtension = "" Then
                strImageName = IO.Path.GetFileName(m_Images(Index))
            Else
                strImageName = String.Format("{0}.{1}", IO.Path.GetFileNameWithoutExtension(m_Images(Index)), ForcedExtension)
            End If
            Return strImageName
        End Get
    End Property

    ''' <summary>
    ''' Returns the live array, so writes through it bypass the Image setter and its loading.
    ''' </summary>
    ReadOnly Property Images() As String()
        Get
            Return m_Images
        End Get
    End Property

    Private Sub LoadBmpFromFile(ByVal index As Integer, ByVal path As String)
        ' The previous bitmap is disposed before the slot is refilled, so reloading releases it.
        If m_Bitmaps(index) IsNot Nothing Then
            m_Bitmaps(index).Dispose()
            m_Bitmaps(index) = Nothing
        End If

        ' If the loader throws, the slot is left with no bitmap and format Other, and the
        ' exception reaches the caller; ExportBitmaps catches it and skips the slot.
        m_SrcBitmapFormats(index) = BitmapFormat.Other
        m_Bitmaps(index) = Utilities.Utilities.LoadImageFromFile(path, m_SrcBitmapFormats(index))

        ' Alpha shades are removed on the cached bitmap itself, so every later draw and export
        ' sees the flattened image; changing the flag afterwards affects only later loads.
        If m_bRemove32bppAlphaShades Then
            Utilities.Utilities.RemoveAlphaShades(m_Bitmaps(index))
        End If
    End Sub

    ''' <summary>
    ''' On an already empty slot only the format is reset.
    ''' </summary>
    Private Sub RemoveBitmap(ByVal index As Integer)
        If m_Bitmaps(index) IsNot Nothing Then
            m_Bitmaps(index).Dispose()
        End If

        m_SrcBitmapFormats(index) = BitmapFormat.Other
        m_Bitmaps(index) = Nothing
    End Sub

    ''' <summary>
    ''' Text written by the exports: '[R,G,B]' in most cases, or '0x' with four hex digits when
    ''' ExportBitmaps runs with Force16bpp.
    ''' </summary>
    Public Property TransparentColor(Optional ByVal Index As Integer = 0) As String
        Set(value As String)
            m_TransparentColor(Index) = value
        End Set
        Get
            Return m_TransparentColor(Index)
        End Get
    End Property


    ''' <summary>
    ''' Sets the dialog up for BMP, JPEG and PNG files and pre-fills it with the slot's current file
    ''' name. On OK with a name CheckImagePath accepts, the path is stored with forward slashes
    ''' through the Image setter, which loads it, and the slot becomes selected. Every other outcome
    ''' returns False and leaves the slot unchanged.
    ''' </summary>
    Public Function SelectImage(ByRef dlgBox As OpenFileDialog, Optional ByVal Index As Short = 0) As Boolean
        dlgBox.CheckFileExists = True
        dlgBox.CheckPathExists = True
        dlgBox.Filter = "Images (*.bmp; *.jpg; *.jpeg; *.png)|*.bmp;*.jpg;*.jpeg;*.png|JPEG Image File (*jpg; *.jpeg)|*.jpg;*.jpeg|Immagine Bitmap (*.bmp)|*.bmp|Immagine PNG (*.png)|*.png"
        dlgBox.FilterIndex = 0
        dlgBox.FileName = Utilities.Utilities.GetFileNameFromPath(Image(Index), "/"c)

        If dlgBox.ShowDialog() = DialogResult.OK Then
            If Utilities.Utilities.CheckImagePath(dlgBox.FileName) Then
                Image(Index) = dlgBox.FileName.Replace("\", "/")
                SelectedImage = Index
                Return True
            Else
                MessageBox.Show(Initialization.Strings("INVALID_IMAGE_NAME") & GlobalData.g_MaxImageNameLength.ToString(), GlobalData.g_AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Renders the selected slot into the on-screen view rect, working on a copy of the cached
    ''' bitmap. The copy's first pixel becomes BackColor, which is the colour made transparent when
    ''' TransparentBackground is set.
    ''' </summary>
    Public Overrides Sub Draw(ByRef gr As Graphics, ByVal rotation As StandardRotations)
        If m_Bitmaps(SelectedImage) Is Nothing Then
            Return
        End If

        Dim img As New Bitmap(m_Bitmaps(SelectedImage))

        Me.BackColor = img.GetPixel(0, 0)
        If Me.TransparentBackground Then
            img.MakeTransparent(BackColor)
        End If
        ' DrawImage sizes an image by its resolution, so 96 / zoom scales it by the zoom on a 96
        ' dpi surface. At zoom 2 the resolution is 48, and a 100-pixel image covers 200 device
        ' pixels.
        img.SetResolution(96 / GlobalData.m_ViewZoom, 96 / GlobalData.m_ViewZoom)

        ' Both quarter turns rotate the copy 90 degrees clockwise, which swaps its sides to fit a
        ' rotated view; a half turn is drawn unrotated.
        If (rotation = StandardRotations._90deg) Or (rotation = StandardRotations._270deg) Then
            img = New Bitmap(img)
            img.RotateFlip(RotateFlipType.Rotate90FlipNone)
        End If


        ' The zoomed size is used for centring. With ViewWidth 100 and a 70-pixel image at zoom 2,
        ' imgW is 140 and x is -20.
        Dim imgW As Integer = CInt(CSng(img.Width * GlobalData.m_ViewZoom))
        Dim imgH As Integer = CInt(CSng(img.Height * GlobalData.m_ViewZoom))

        Dim x As Single = CSng((Me.ViewWidth - imgW) * 0.5)
        Dim y As Single = CSng((Me.ViewHeight - imgH) * 0.5)


        ' On an overflowing axis the image is clipped to the view size and drawn from the view
        ' edge, and the negated centring offset becomes the shift inside the image. In the example
        ' above, dx becomes 20, x becomes 0 and the clip width is 100.
        If (imgW > Me.ViewWidth) Or (imgH > Me.ViewHeight) Then
            Dim clipRect As New Rectangle(0, 0, Math.Min(Me.ViewWidth, imgW), Math.Min(Me.ViewHeight, imgH))
            Dim dx As Single = 0
            Dim dy As Single = 0
            If (imgW > Me.ViewWidth) Then
                dx = -x
                x = 0
            End If
            If (imgH > Me.ViewHeight) Then
                dy = -y
                y = 0
            End If

            ' The cached bitmap is never clipped in place: a separate copy is clipped in place,
            ' while the cached one would be replaced by a clipped copy returned by ImgClip.
            If Not img Is m_Bitmaps(SelectedImage) Then
                Utilities.Utilities.ImgClipInPlace(img, clipRect, dx, dy, GlobalData.m_ViewZoom, False)
            Else
                img = Utilities.Utilities.ImgClip(img, clipRect, dx, dy, GlobalData.m_ViewZoom, False)
            End If
        End If

        ' Transparency and resolution are set again on the bitmap actually drawn, which after
        ' clipping can be a different object.
        If Me.TransparentBackground Then
            img.MakeTransparent(BackColor)
        End If
        img.SetResolution(96 / GlobalData.m_ViewZoom, 96 / GlobalData.m_ViewZoom)

        gr.DrawImage(img, Me.ViewLeft + x, Me.ViewTop + y)
        ' Every path that reaches this point holds a copy, so disposing it leaves the cache
        ' intact.
        img.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the selected slot at the rect's own pixel position and size at scale 1, for composing
    ''' a device-sized image. ExportBitmaps calls it with rotation 0 after temporarily selecting a
    ''' slot. Unlike Draw, it starts from the cached bitmap, so MakeTransparent and SetResolution
    ''' act on the cache. It does not take BackColor from the image.
    ''' </summary>
    Public Overrides Sub DrawOnBitmap(ByRef gr As Graphics, ByVal rotation As StandardRotations)
        Dim img As Bitmap = m_Bitmaps(SelectedImage)

        If img Is Nothing Then
            Return
        End If

        If Me.TransparentBackground Then
            img.MakeTransparent(BackColor)
        End If
        img.SetResolution(96, 96)

        If (rotation = StandardRotations._90deg) Or (rotation = StandardRotations._270deg) Then
            img = New Bitmap(img)
            img.RotateFlip(RotateFlipType.Rotate90FlipNone)
        End If

        Dim imgW As Integer = img.Width
        Dim imgH As Integer = img.Height

        ' Centring uses Width and Height; an image larger than the rect is clipped as in Draw,
        ' with zoom 1.
        Dim x As Single = CSng((Me.Width - imgW) * 0.5)
        Dim y As Single = CSng((Me.Height - imgH) * 0.5)

        If (imgW > Me.Width) Or (imgH > Me.Height) Then
            Dim clipRect As New Rectangle(0, 0, Math.Min(Me.Width, imgW), Math.Min(Me.Height, imgH))
            Dim dx As Single = 0
            Dim dy As Single = 0
            If (imgW > Me.Width) Then
                dx = -x
                x = 0
            End If
            If (imgH > Me.Height) Then
                dy = -y
                y = 0
            End If
            If Not img Is m_Bitmaps(SelectedImage) Then
                Utilities.Utilities.ImgClipInPlace(img, clipRect, dx, dy, 1, False)
            Else
                img = Utilities.Utilities.ImgClip(img, clipRect, dx, dy, 1, False)
            End If
        End If

        If Me.TransparentBackground Then
            img.MakeTransparent(BackColor)
        End If
        img.SetResolution(96, 96)

        gr.DrawImage(img, Me.Left + x, Me.Top + y)

        ' Only a rotated or clipped copy is disposed; the cached bitmap is kept.
        If Not img Is m_Bitmaps(SelectedImage) Then
            img.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws millimetre rulers first and then the selected slot in the view rect. A negative
    ''' SelectedImage draws only the rulers, and an out-of-range or empty slot returns right after
    ''' them.
    ''' </summary>
    Public Overrides Sub DrawFor43Inches(ByRef gr As Graphics, _
                                         ByVal rotation As StandardRotations, _
                                         Optional ByVal forceTranspColorToFirstPixel As Boolean = False)
        Me.DrawMillimeteredRulers(gr, True)

        If SelectedImage >= 0 Then
            If SelectedImage >= m_Bitmaps.Length Then
                Return
            End If

            If m_Bitmaps(SelectedImage) Is Nothing Then
                Return
            End If

            Dim img As New Bitmap(m_Bitmaps(SelectedImage))

            BackColor = img.GetPixel(0, 0)
            ' Transparency applies only when forced or when the first pixel is pure magenta. The
            ' comparison is by ARGB, so alpha must be 255 too: opaque (255,0,255) qualifies and
            ' (254,0,255) does not.
            If forceTranspColorToFirstPixel OrElse BackColor.ToArgb() = Color.Magenta.ToArgb() Then
                If TransparentBackground Then
                    img.MakeTransparent(BackColor)
                End If
            End If

            If (rotation = StandardRotations._90deg) Or (rotation = StandardRotations._270deg) Then
                img = New Bitmap(img)
                img.RotateFlip(RotateFlipType.Rotate90FlipNone)

            End If

            Dim imgW As Integer = CInt(CSng(img.Width() * GlobalData.m_ViewZoom))
            Dim imgH As Integer = CInt(CSng(img.Height() * GlobalData.m_ViewZoom))

            Dim x As Single = CSng((ViewWidth - imgW) * 0.5)
            Dim y As Single = CSng((ViewHeight - imgH) * 0.5)

            ' Clipping runs only without auto-size, because StretchAll later scales the whole
            ' image into the view rect.
            If m_ImageAutoSizeMode = ImageResizeModes.None AndAlso ((imgW > ViewWidth) Or (imgH > ViewHeight)) Then
                Dim clipRect As New Rectangle(0, 0, Math.Min(ViewWidth, imgW), Math.Min(ViewHeight, imgH))
                Dim dx As Single = 0.0F
                Dim dy As Single = 0.0F
                If (imgW > ViewWidth) Then
                    dx = -x
                    x = 0
                End If
                If (imgH > ViewHeight) Then
                    dy = -y
                    y = 0
                End If

                If Not img Is m_Bitmaps(SelectedImage) Then
                    Utilities.Utilities.ImgClipInPlace(img, clipRect, dx, dy, GlobalData.m_ViewZoom, False)
                Else
                    img = Utilities.Utilities.ImgClip(img, clipRect, dx, dy, GlobalData.m_ViewZoom, False)
                End If
            End If

            If forceTranspColorToFirstPixel OrElse BackColor.ToArgb() = Color.Magenta.ToArgb() Then
                If TransparentBackground Then
                    img.MakeTransparent(Me.BackColor)
                End If
            End If

            If m_ImageAutoSizeMode = ImageResizeModes.None Then
                gr.DrawImage(img, ViewLeft + x, ViewTop + y)
            ElseIf m_ImageAutoSizeMode = ImageResizeModes.StretchAll Then
                ' StretchAll ignores the centring offsets and the zoomed size and fills ViewWidth
                ' by ViewHeight.
                gr.DrawImage(img, ViewLeft, ViewTop, ViewWidth, ViewHeight)
            End If

            img.Dispose()
        End If
    End Sub

    Public Overridable Property MaxIdx() As Short
        Get
            Return m_MaxIdx
        End Get
        Set(ByVal value As Short)
            ' Reallocates every per-slot array with value + 1 entries and drops the previous
            ' paths, bitmaps, formats, colours and bit depths. Paths and exported names start
            ' empty; the other arrays start at Nothing or zero. For example, 3 gives four slots,
            ' indexes 0 to 3. ApplyLoadedParams sets it before assigning images, and that order is
            ' required.
            m_MaxIdx = value
            m_nImagesNum = CShort(value + 1)
            m_Images = New String(value) {}
            m_ExportedImagesNames = New String(value) {}
            m_Bitmaps = New Bitmap(value) {}
            m_TransparentColor = New String(value) {}
            m_SrcBitmapFormats = New BitmapFormat(value) {}
            m_ExportedBmpBpp = New Byte(value) {}
            For i As Short = 0 To value
                m_Images(i) = ""
                m_ExportedImagesNames(i) = ""
            Next
        End Set
    End Property

    Private m_bRemove32bppAlphaShades As Boolean = False
    ''' <summary>
    ''' Read by LoadBmpFromFile at load time and by Export16BitBitmaps when composing each canvas.
    ''' </summary>
    Public Property Remove32bppAlphaShades As Boolean
        Get
            Return m_bRemove32bppAlphaShades
        End Get
        Set(ByVal value As Boolean)
            m_bRemove32bppAlphaShades = value
        End Set
    End Property

    Public Overrides Sub Export(ByRef f As TextWriter)
    End Sub


#Region "Export Bitmaps"

    ''' <summary>
    ''' Writes each non-empty slot as a 16-bit BMP named after its source with extension .bmp. The
    ''' canvas has the rect's size, padded in width unless UseCustomSaveBmpFunc is set, and its
    ''' top-left colour is recorded as the slot's transparent colour. With BackupOriginalImages,
    ''' 'img/logo.png' is first copied to strPath as 'logo__[ORIGINAL]__.png'. strPath is joined as
    ''' a plain prefix, so it needs its trailing separator.
    ''' </summary>
    Public Sub Export16BitBitmaps(ByVal strPath As String, ByVal rotation As StandardRotations, _
                              ByRef encode As ImageCodecInfo, ByRef Prms As EncoderParameters, _
                              ByVal logger As ITextLogger, _
                              Optional ByVal UseCustomSaveBmpFunc As Boolean = False, _
                              Optional ByVal ForceMagentaAsTransparentColor As Boolean = False, _
                              Optional ByVal BackupOriginalImages As Boolean = False)

        Dim count As Integer = 0
        Dim img As Bitmap
        Dim width As Integer = 0
        Dim height As Integer = 0
        Dim x As Single = 0
        Dim y As Single = 0
        Dim graphicBmp As Bitmap = Nothing
        Dim gr As Graphics = Nothing

        For count = 0 To m_Images.GetUpperBound(0)
            Dim bmpImage As String = m_Images(count)
            If bmpImage <> "" Then

                If BackupOriginalImages Then
                    File.Copy(bmpImage, String.Format("{0}{1}__[ORIGINAL]__{2}", strPath, Path.GetFileNameWithoutExtension(bmpImage), Path.GetExtension(bmpImage)), True)
                End If

                ' A slot with no cached bitmap is read again from disk. Unreadable files are
                ' skipped without advancing the progress count; count still follows the slot.
                If m_Bitmaps(count) Is Nothing Then
                    Try
                        img = CType(System.Drawing.Image.FromFile(bmpImage), Bitmap)
                    Catch e As Exception
                        Continue For
                    End Try
                Else
                    Try
                        img = New Bitmap(m_Bitmaps(count))
                    Catch e As Exception
                        Continue For
                    End Try
                End If

                ' img is always a copy or a fresh read, so the colour replacement below leaves the
                ' cache unchanged.
                img.SetResolution(96, 96)
                width = Me.Width
                height = Me.Height
                If ForceMagentaAsTransparentColor Then
                    Utilities.Utilities.ReplaceTransparentColor(img, Color.Magenta)
                End If

                If Not UseCustomSaveBmpFunc Then
                    ' Pads the exported width to a multiple of 4 pixels: odd widths get +1, then
                    ' any width not divisible by 4 gets +2. For example, 5 becomes 6 and then
                    ' 8, 6 becomes 8, and 4 stays 4.
                    If (width Mod 2 <> 0) Then
                        width += 1
                    End If
                    If (width Mod 4 <> 0) Then
                        width += 2
                    End If
                End If

                ' For quarter turns the canvas is drawn with swapped sides and rotated after
                ' drawing, so the padded width is the canvas height. That is skipped when
                ' UseCustomSaveBmpFunc is set.
                If Not UseCustomSaveBmpFunc AndAlso ((rotation = StandardRotations._90deg) Or (rotation = StandardRotations._270deg)) Then
                    height = width
                    width = Me.Height
                End If
                ' The 24-bit canvas is cleared to the image's first pixel, so the margins around a
                ' smaller, centred image share its background colour.
                graphicBmp = New Bitmap(width, height, PixelFormat.Format24bppRgb)
                graphicBmp.SetResolution(96, 96)
                gr = Graphics.FromImage(graphicBmp)
                gr.InterpolationMode = InterpolationMode.NearestNeighbor
                gr.SmoothingMode = SmoothingMode.None

                gr.Clear(img.GetPixel(0, 0))

                img = Utilities.Utilities.CenterImage(img, width, height, x, y)

                ' When alpha shades are being removed and the image still has non-opaque pixels,
                ' the canvas is refilled with the parent display's 16-bit background, so those
                ' pixels blend over that colour instead of the first pixel.
                If m_bRemove32bppAlphaShades AndAlso Utilities.Utilities.HasNotOpaquePixels(img) Then
                    Utilities.Utilities.Clear16Bpp(graphicBmp, width, height, ParentDisplayBackColor16)
                End If
                gr.DrawImage(img, x, y, img.Width, img.Height)

                ' The exact rotation is applied, as in ExportBitmaps.
                If (rotation = StandardRotations._90deg) Then
                    graphicBmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                ElseIf (rotation = StandardRotations._180deg) Then
                    graphicBmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
                ElseIf (rotation = StandardRotations._270deg) Then
                    graphicBmp.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End If

                ' Read before Save16BitsBitmap flips graphicBmp vertically, so this is the
                ' exported image's top-left pixel.
                Dim newColor As Color = graphicBmp.GetPixel(0, 0)
                Save16BitsBitmap(graphicBmp, strPath & Me.ImageName(count))

                ' Stored as '[R,G,B]', for example '[255,0,255]' for magenta.
                Me.TransparentColor(count) = "[" & newColor.R.ToString() & "," & newColor.G.ToString() & "," & newColor.B.ToString() & "]"

                gr.Dispose()
                graphicBmp.Dispose()
                If Not img Is m_Bitmaps(count) Then
                    img.Dispose()
                End If

                ' Progress advances once per written slot; skipped slots add nothing.
                logger.IncrementProgress(1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wraps ExportBitmaps with NaN scales, so there is no resampling, and without renaming,
    ''' originals, 16-bit mode or panning. Only the PNG choice and the caller's colour and stretch
    ''' flags pass through.
    ''' </summary>
    Public Sub ExportBitmapsFor43Inches(ByVal strPath As String, ByVal rotation As StandardRotations, _
                                        ByVal logger As ITextLogger, ByVal HoldAlphaChannel As Boolean, _
                                        ByVal ForceMagentaAsTransparentColor As Boolean, _
                                        ByVal Force32bpp As Boolean, Optional ByVal StretchToViewRect As Boolean = False, _
                                        Optional ByVal ForceSavePng As Boolean = False)

        ExportBitmaps(strPath, rotation, Double.NaN, Double.NaN, _
                      logger, HoldAlphaChannel, _
                      ForceMagentaAsTransparentColor, Force32bpp, _
                      StretchToViewRect, ForceSavePng, False, False, False, False, False, False, 0)
    End Sub

    ''' <summary>
    ''' Wraps ExportBitmaps with no resampling and always BMP output, with Force16bpp and
    ''' saveAlsoOriginal set, and optional panning onto a display-sized canvas in panningColor.
    ''' </summary>
    Public Sub ExportBitmapsFor28Inches(ByVal strPath As String, ByVal rotation As StandardRotations, _
                                        ByVal logger As ITextLogger, ByVal HoldAlphaChannel As Boolean, _
                                        ByVal ForceMagentaAsTransparentColor As Boolean, _
                                        ByVal Force32bpp As Boolean, _
                                        Optional ByVal StretchToViewRect As Boolean = False, _
                                        Optional ByVal panColorToPreviewArea As Boolean = False, _
                                        Optional ByVal panningColor As UShort = 0)

        ExportBitmaps(strPath, rotation, Double.NaN, Double.NaN, _
                      logger, HoldAlphaChannel, ForceMagentaAsTransparentColor, Force32bpp, _
                      StretchToViewRect, False, False, False, True, False, True, panColorToPreviewArea, panningColor)
    End Sub

    ''' <summary>
    ''' Renders every non-empty slot onto a canvas of the rect's size, or of the image's own size
    ''' with forceOriginalSize. The canvas is optionally resampled, panned and rotated, then written
    ''' under a name based on the source. The written name, bit depth and top-left colour are
    ''' recorded per slot. Slots whose bitmap cannot be loaded or copied are skipped with no log
    ''' line or progress.
    ''' </summary>
    Public Overridable Sub ExportBitmaps(ByVal strPath As String, ByVal rotation As StandardRotations, _
                                         ByVal scale_x As Double, ByVal scale_y As Double, ByVal logger As ITextLogger, _
                                         ByVal HoldAlphaChannel As Boolean, _
                                         ByVal ForceMagentaAsTransparentColor As Boolean, _
                                         ByVal Force32bpp As Boolean, _
                                         Optional ByVal StretchToViewRect As Boolean = False, _
                                         Optional ByVal ForceSavePng As Boolean = False, _
                                         Optional ByVal unrotate As Boolean = False, _
                                         Optional ByVal removeDuplicatedNames As Boolean = False, _
                                         Optional ByVal saveAlsoOriginal As Boolean = False, _
                                         Optional ByVal forceOriginalSize As Boolean = False, _
                                         Optional ByVal Force16bpp As Boolean = False, _
                                         Optional ByVal panColorToPreviewArea As Boolean = False, _
                                         Optional ByVal panningColor As UShort = 0)

        Dim strSrcPath As String = ""
        Dim imgW As Integer = 0
        Dim imgH As Integer = 0
        Dim x As Single = 0
        Dim y As Single = 0
        Dim bmp As Bitmap = Nothing
        Dim graphicBmp As Bitmap = Nothing
        Dim gr As Graphics = Nothing

        ' StretchAll forces stretching whatever the argument says.
        If m_ImageAutoSizeMode = ImageResizeModes.StretchAll Then
            StretchToViewRect = True
        End If

        For i As Integer = 0 To m_Images.GetUpperBound(0)
            strSrcPath = m_Images(i)

            If strSrcPath <> "" Then
                ' A slot with no cached bitmap is loaded into the cache first. Drawing then always
                ' uses a copy, so the colour replacement below leaves the cache untouched.
                If m_Bitmaps(i) Is Nothing Then
                    Try
                        LoadBmpFromFile(i, strSrcPath)
                        bmp = New Bitmap(m_Bitmaps(i))
                    Catch e As Exception
                        Continue For
                    End Try
                Else
                    Try
                        bmp = New Bitmap(m_Bitmaps(i))
                    Catch e As Exception
                        Continue For
                    End Try
                End If

                bmp.SetResolution(96, 96)
                If Not forceOriginalSize Then
                    imgW = Width
                    imgH = Height
                Else
                    imgW = bmp.Width
                    imgH = bmp.Height
                End If

                ' The first matching branch wins. With ForceMagentaAsTransparentColor and
                ' Force16bpp both set and neither alpha flag, magenta is passed, not black;
                ' Force16bpp passes black otherwise, and every remaining case runs
                ' ReplaceMagentaWithTransparent.
                If Not Force32bpp AndAlso Not HoldAlphaChannel AndAlso ForceMagentaAsTransparentColor Then
                    Utilities.Utilities.ReplaceTransparentColor(bmp, Color.Magenta)
                ElseIf Force16bpp Then
                    Utilities.Utilities.ReplaceTransparentColor(bmp, Color.Black)
                Else
                    Utilities.Utilities.ReplaceMagentaWithTransparent(bmp)
                End If
                ' An alpha canvas cleared to transparent is used when Force32bpp is set, or when a
                ' Png or Bmp32bpp source is exported with HoldAlphaChannel. Otherwise a 24-bit
                ' canvas is filled with magenta when that is the forced key, else with the image's
                ' first pixel.
                If Force32bpp Or ((SrcBitmapFormat(i) = BitmapFormat.Png Or SrcBitmapFormat(i) = BitmapFormat.Bmp32bpp) AndAlso HoldAlphaChannel) Then
                    graphicBmp = New Bitmap(imgW, imgH, PixelFormat.Format32bppArgb)
                    graphicBmp.SetResolution(96, 96)
                    gr = Graphics.FromImage(graphicBmp)
                    gr.InterpolationMode = InterpolationMode.NearestNeighbor
                    gr.SmoothingMode = SmoothingMode.None
                    gr.Clear(Color.Transparent)
                Else
                    graphicBmp = New Bitmap(imgW, imgH, PixelFormat.Format24bppRgb)
                    graphicBmp.SetResolution(96, 96)
                    gr = Graphics.FromImage(graphicBmp)
                    gr.InterpolationMode = InterpolationMode.NearestNeighbor
                    gr.SmoothingMode = SmoothingMode.None
                    If ForceMagentaAsTransparentColor Then
                        gr.Clear(Color.Magenta)
                    Else
                        gr.Clear(bmp.GetPixel(0, 0))
                    End If
                End If

                ' Without stretching, the image is centred at its own size. With stretching, the
                ' whole source is scaled to the canvas with bilinear filtering, and
                ' nearest-neighbour is then restored.
                If Not StretchToViewRect Then
                    bmp = Utilities.Utilities.CenterImage(bmp, imgW, imgH, x, y)
                    gr.DrawImage(bmp, x, y, bmp.Width, bmp.Height)
                Else
                    gr.InterpolationMode = InterpolationMode.HighQualityBilinear
                    gr.DrawImage(bmp, _
                                 New Rectangle(0, 0, imgW, imgH), _
                                 New Rectangle(0, 0, bmp.Width, bmp.Height), _
                                 GraphicsUnit.Pixel)
                    gr.InterpolationMode = InterpolationMode.NearestNeighbor
                End If

                Dim origImage As Bitmap = Nothing

                If saveAlsoOriginal Then
                    m_OriginalDimsExportedDistinct = True
                End If

                ' A NaN scale keeps the canvas size on that axis; otherwise the size is rounded
                ' up, so scale_x 0.5 on width 101 gives 51. Either scale alone is enough to create
                ' a resampled copy.
                m_ResampledWidth = imgW
                m_ResampledHeight = imgH
                If Not Double.IsNaN(scale_x) Or Not Double.IsNaN(scale_y) Then
                    m_ResampledWidth = CInt(IIf(Not Double.IsNaN(scale_x), Math.Ceiling(scale_x * imgW), imgW))
                    m_ResampledHeight = CInt(IIf(Not Double.IsNaN(scale_y), Math.Ceiling(scale_y * imgH), imgH))

                    graphicBmp = New Bitmap(graphicBmp, m_ResampledWidth, m_ResampledHeight)
                End If

                ' Panning replaces the canvas built above, including any resampled one, with a
                ' display-sized 16-bit canvas filled with panningColor. The slot is drawn onto it
                ' at the rect's own position through DrawOnBitmap.
                If panColorToPreviewArea Then
                    graphicBmp = New Bitmap(GlobalData.DisplayResolutionX, GlobalData.DisplayResolutionY, PixelFormat.Format16bppRgb565)
                    graphicBmp.SetResolution(96, 96)
                    Dim gr2 As Graphics = Graphics.FromImage(graphicBmp)
                    gr2.InterpolationMode = InterpolationMode.NearestNeighbor
                    gr2.SmoothingMode = SmoothingMode.None

                    Utilities.Utilities.Clear16Bpp(graphicBmp, graphicBmp.Width, _
                                                   graphicBmp.Height, panningColor)
                    ' DrawOnBitmap draws the selected image, so this slot is selected for it.
                    Dim selected As Short = SelectedImage
                    SelectedImage = CShort(i)
                    DrawOnBitmap(gr2, StandardRotations._0deg)
                    SelectedImage = selected
                End If

                ' Rotation is applied to the finished canvas, so a quarter turn swaps the written
                ' file's width and height.
                If (rotation = StandardRotations._90deg) Then
                    graphicBmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                ElseIf (rotation = StandardRotations._180deg) Then
                    graphicBmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
                ElseIf (rotation = StandardRotations._270deg) Then
                    graphicBmp.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End If
                Dim imgVersion As Integer = 0
                ' PNG output is named .png, as Save with the PNG extension records it.
                m_ExportedImagesNames(i) = If(ForceSavePng, ImageName(i, "png"), ImageName(i))
                ' An existing file with different pixels pushes the name to a numbered variant by
                ' appending the counter to the current base: 'logo.bmp' becomes 'logo1.bmp' and
                ' then 'logo12.bmp'. A file with equal content ends the loop and is overwritten
                ' with the same image.
                If removeDuplicatedNames Then
                    While (File.Exists(strPath & m_ExportedImagesNames(i)))
                        Dim tbmp As New Bitmap(strPath & m_ExportedImagesNames(i))
                        If Not Utilities.Utilities.AreBitmapsEqual(tbmp, graphicBmp) Then
                            imgVersion += 1
                            m_ExportedImagesNames(i) = String.Format("{0}{1}{2}", Path.GetFileNameWithoutExtension(m_ExportedImagesNames(i)), imgVersion, Path.GetExtension(m_ExportedImagesNames(i)))
                        Else
                            tbmp.Dispose()
                            Exit While
                        End If
                        tbmp.Dispose()
                    End While
                End If

                ' Read before the 16 and 32-bit writers flip graphicBmp vertically, so this is
                ' the exported image's top-left pixel.
                Dim newColor As Color = graphicBmp.GetPixel(0, 0)
                ' For PNG output the recorded bit depth, 32, 24 or 16, comes from the flags alone.
                If ForceSavePng Then
                    graphicBmp.Save(strPath & m_ExportedImagesNames(i), ImageFormat.Png)
                    If Force32bpp Then
                        m_ExportedBmpBpp(i) = 32
                    ElseIf Not Force16bpp Then
                        m_ExportedBmpBpp(i) = 24
                    Else
                        m_ExportedBmpBpp(i) = 16
                    End If

                    If saveAlsoOriginal AndAlso origImage IsNot Nothing Then
                        m_OriginalDimsExportedDistinct = True
                        origImage.Save(String.Format("{0}srcimg\{1}", strPath, m_ExportedImagesNames(i)), ImageFormat.Png)
                        origImage.Dispose()
                    End If
                Else
                    ' And binds tighter than Or, so this matches the 32-bit canvas condition
                    ' above. Every other case goes through Save16BitsBitmap, which flips
                    ' graphicBmp just before it is disposed.
                    If Force32bpp Or HoldAlphaChannel AndAlso (SrcBitmapFormat(i) = BitmapFormat.Png Or SrcBitmapFormat(i) = BitmapFormat.Bmp32bpp) Then
                        Utilities.Utilities.Save32BitsBitmap(graphicBmp, strPath & m_ExportedImagesNames(i))
                        m_ExportedBmpBpp(i) = 32
                    Else
                        Save16BitsBitmap(graphicBmp, strPath & m_ExportedImagesNames(i))
                        m_ExportedBmpBpp(i) = 16
                    End If
                End If

                ' Without Force16bpp the key is '[R,G,B]'. With it, the key is the 16-bit value of
                ' the colour as '0x' and four uppercase hex digits.
                If Not Force16bpp Then
                    Me.TransparentColor(i) = String.Format("[{0},{1},{2}]", newColor.R, newColor.G, newColor.B)
                Else
                    TransparentColor(i) = String.Format("0x{0:X4}", Utilities.Utilities.ColorTo16Bit(newColor))
                End If

                gr.Dispose()
                graphicBmp.Dispose()
                If Not bmp Is m_Bitmaps(i) Then
                    bmp.Dispose()
                End If

                ' Logs one line per slot, 1-based and with backslashes, ending in a carriage
                ' return: a first slot 'img/logo.png' gives a tab, then Image1 = "img\logo.png".
                logger.Log(String.Format("{0}Image{1} = ""{2}""{3}", _
                                         ControlChars.Tab, i + 1, strSrcPath.Replace("/", "\"), _
                                         ControlChars.Cr))
                logger.IncrementProgress(1)
            End If

        Next i

    End Sub

#End Region

#Region "Loading Code"
    ''' <summary>
    ''' Applies one parsed section in a fixed order: used state, extra info, rect, indexes, grid and
    ''' auto-size, then images. An exception silently stops the remaining steps, so a malformed
    ''' value leaves every later setting as it was.
    ''' </summary>
    Protected Sub ApplyLoadedParams(ByVal params As Collections.Specialized.NameValueCollection, _
                                    ByVal strPath As String)
        Try
            Dim x As Integer, y As Integer, w As Integer, h As Integer


            If m_bExportUsed Then
                Me.Used = CBool(params("Used"))
            End If

            ' After loading, the collection holds values, not keys.
            If Me.m_AdditionalEsportableInfo IsNot Nothing Then
                ReplaceKeysWithValues(m_AdditionalEsportableInfo, params)
            End If

            If m_bExportDisplayRect Then
                x = CInt(params("DisplayRect.Left"))
                y = CInt(params("DisplayRect.Top"))
                w = CInt(params("DisplayRect.Right"))
                h = CInt(params("DisplayRect.Bottom"))
                ' The file stores right and bottom edges, and width and height are rebuilt from
                ' them: Left 10 and Right 110 give width 100.
                Me.DisplayRect = New Rectangle(x, y, w - x, h - y)
            End If

            If m_bExportIdxs Then
                Me.MinIdx = CShort(params(m_strMinIdxDescriptor))
                ' Setting MaxIdx resizes and clears every slot array, so the images loaded below
                ' go into freshly sized arrays.
                Me.MaxIdx = CShort(params(m_strMaxIdxDescriptor))
            End If

            ' This default applies when a project file lacks the key or holds a value that
            ' cannot be parsed: no stretching.
            m_ImageAutoSizeMode = ImageResizeModes.None
            ApplyGridPositionAndAutoSize(params)

            Try
                If (params("ImageAutoSizeMode") IsNot Nothing) Then
                    m_ImageAutoSizeMode = [Enum].Parse(GetType(ImageResizeModes), CStr(params("ImageAutoSizeMode")))
                End If
            Catch ex As Exception
                m_ImageAutoSizeMode = ImageResizeModes.None
            End Try

            If m_bExportImages Then
                Dim key1 As String = ""


                ' Keys follow the same rule as Save. Each stored name is resolved by
                ' LoadProjectImage against the project folder and the startup image folder, and a
                ' missing key empties the slot.
                For idx As Short = 0 To m_nImagesNum - 1S
                    If Not (m_strImageDescriptorPrefix = "") And m_strImageDescriptors(0) = "" Then
                        'Produzione file nel formato Pre0, Pre1, Pre2, ...
                        key1 = m_strImageDescriptorPrefix & idx.ToString
                    ElseIf m_strImageDescriptorPrefix = "" And Not m_strImageDescriptors(0) = "" Then
                        'Produzione file passando per una serie finita di nomi
                        'tipicamente chiavi definite in valori enumerativi.
                        key1 = m_strImageDescriptors(idx)
                    End If

                    Dim bmpName As String = params(key1)
                    If bmpName IsNot Nothing Then
                        Image(idx) = Utilities.Utilities.LoadProjectImage(bmpName, _
                                                                               strPath, _
                                                                               GlobalData.StartupImgPath, _
                                                                               False, _
                                                                               Me.DisplayRect.Width, _
                                                                               Me.DisplayRect.Height)
                    Else
                        Image(idx) = ""
                    End If
                Next

                ' Selection returns to slot 0 once images are reloaded.
                SelectedImage = 0

            End If


        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The two Load overloads differ only in their source. A missing section leaves this rect
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub Load(ByVal fileContent As System.Text.StringBuilder, _
                              Optional ByVal strPath As String = "")
        Dim params As Collections.Specialized.NameValueCollection = _
            Utilities.Utilities.ReadProjectFileSection(fileContent, m_strFileSection)
        If params Is Nothing Then Return

        ApplyLoadedParams(params, strPath)

        params.Clear()
    End Sub

    Public Overrides Sub Load(ByRef f As TextReader, _
                              Optional ByVal strPath As String = "")
        Dim params As Collections.Specialized.NameValueCollection = _
            Utilities.Utilities.ReadProjectFileSection(f, m_strFileSection)
        If params Is Nothing Then Return

        ApplyLoadedParams(params, strPath)

        params.Clear()
    End Sub

    ''' <summary>
    ''' Temp sections carry only the rect, so only the rect is restored.
    ''' </summary>
    Public Overrides Sub LoadTempFile(ByVal fileContent As System.Text.StringBuilder)
        Dim params As Collections.Specialized.NameValueCollection = _
            Utilities.Utilities.ReadProjectFileSection(fileContent, m_strFileSection)
        If params Is Nothing Then Return

        ApplyTempLoadedParams(params)

        params.Clear()
    End Sub

    Public Overrides Sub LoadTempFile(ByRef f As TextReader)
        Dim params As Collections.Specialized.NameValueCollection = _
            Utilities.Utilities.ReadProjectFileSection(f, m_strFileSection)
        If params Is Nothing Then Return

        ApplyTempLoadedParams(params)

        params.Clear()
    End Sub

    ''' <summary>
    ''' As in ApplyLoadedParams, a value that fails to convert ends the method silently and leaves
    ''' the rect unchanged.
    ''' </summary>
    Private Sub ApplyTempLoadedParams(ByVal params As Collections.Specialized.NameValueCollection)
        Try
            Dim left As Integer, top As Integer, right As Integer, bottom As Integer

            If m_bExportDisplayRect Then
                left = CInt(params("DisplayRect.Left"))
                top = CInt(params("DisplayRect.Top"))
                right = CInt(params("DisplayRect.Right"))
                bottom = CInt(params("DisplayRect.Bottom"))
                Me.DisplayRect = New Rectangle(left, top, right - left, bottom - top)
            End If
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads this rect's section of the default project into the defaults of one orientation (0
    ''' horizontal, 1 vertical): used state, rect and default images, each image named in the
    ''' startup image folder. Returns the section's values, or Nothing when the section is absent.
    ''' </summary>
    Public Overrides Function LoadDefaultValues(ByVal defaultPrjContent As System.Text.StringBuilder, _
                                                ByVal forWichOrientation As Integer) As Collections.Specialized.NameValueCollection
        Dim params As Collections.Specialized.NameValueCollection = _
            Utilities.Utilities.ReadProjectFileSection(defaultPrjContent, m_strFileSection)
        If params Is Nothing Then Return Nothing

        Try
            If m_bExportUsed Then m_bUsedAsDefault(forWichOrientation) = CBool(params("Used"))

            If m_bExportDisplayRect Then
                Dim x As Integer = CInt(params("DisplayRect.Left")), y As Integer = CInt(params("DisplayRect.Top"))
                m_DefaultRects(forWichOrientation) = New Rectangle(x, y, CInt(params("DisplayRect.Right")) - x, CInt(params("DisplayRect.Bottom")) - y)
            End If

            If m_bExportImages Then
                Dim n As Integer = m_nImagesNum
                ' With indexes exported, the count comes from the stored maximum index, whatever
                ' MaxIdx is: a stored 2 gives three defaults.
                If m_bExportIdxs Then n = CInt(params(m_strMaxIdxDescriptor)) + 1
                Dim defImages(n - 1) As String

                For idx As Integer = 0 To n - 1
                    ' Same key scheme as Save and ApplyLoadedParams.
                    Dim key As String = ""
                    If Not (m_strImageDescriptorPrefix = "") And m_strImageDescriptors(0) = "" Then
                        key = m_strImageDescriptorPrefix & idx.ToString
                    ElseIf m_strImageDescriptorPrefix = "" And Not m_strImageDescriptors(0) = "" Then
                        key = m_strImageDescriptors(idx)
                    End If

                    defImages(idx) = ""
                    If params(key) IsNot Nothing Then
                        ' Only the file name is kept and placed under the startup image folder,
                        ' whatever folder the default project named.
                        defImages(idx) = GlobalData.StartupImgPath & Utilities.Utilities.GetFileNameFromPath(params(key), "/"c)
                    End If
                Next

                If forWichOrientation = 0 Then
                    m_DefaultImagesH = defImages
                Else
                    m_DefaultImagesV = defImages
                End If
            End If
        Catch e As Exception
        End Try

        Return params
    End Function
#End Region

#Region "Save Code"
    ''' <summary>
    ''' Writes the section header, then key=value lines in the order the loaders read them, then a
    ''' blank line that ends the section. Image lines depend on strPath: a leading % gives a path
    ''' template, any other non-empty path backs images up there, and an empty one writes the
    ''' default relative folder plus the file name.
    ''' </summary>
    Public Overrides Sub Save(ByRef f As TextWriter, _
                              Optional ByVal strPath As String = "", _
                              Optional ByVal bForceBmpExt As Boolean = False, _
                              Optional ByVal bForcePngExt As Boolean = False, _
                              Optional ByVal bRemoveDuplicateNames As Boolean = False)
        Dim i As Integer, srcPath As String = "", dstPath As String = ""

        f.WriteLine(m_strFileSection)

        If m_bExportUsed Then
            f.WriteLine("Used=" & Me.Used.ToString())
        End If

        If Me.m_AdditionalEsportableInfo IsNot Nothing Then
            ' The collection is 1-based, so the loop runs from 1 to Count, and each item is
            ' written as a whole line.
            For i = 1 To m_AdditionalEsportableInfo.Count
                f.WriteLine(m_AdditionalEsportableInfo(i))
            Next i
        End If

        If m_bExportDisplayRect Then
            f.WriteLine("DisplayRect.Left=" & Me.DisplayRect.Left.ToString())
            f.WriteLine("DisplayRect.Top=" & Me.DisplayRect.Top.ToString())
            f.WriteLine("DisplayRect.Right=" & Me.DisplayRect.Right.ToString())
            f.WriteLine("DisplayRect.Bottom=" & Me.DisplayRect.Bottom.ToString())
        End If

        If m_bExportIdxs Then
            f.WriteLine(String.Format("{0}={1}", m_strMinIdxDescriptor, Me.MinIdx))
            f.WriteLine(String.Format("{0}={1}", m_strMaxIdxDescriptor, Me.MaxIdx))
        End If

        ' These three lines are written whatever the export flags are;
        ' ApplyGridPositionAndAutoSize and the ImageAutoSizeMode parse read them back.
        f.WriteLine(String.Format("FieldPositionInGrid={0}", m_IndexOfWrappingDisplayParameter))
        f.WriteLine(String.Format("PreventAutoSize={0}", m_PreventAutoSize))
        f.WriteLine(String.Format("ImageAutoSizeMode={0}", m_ImageAutoSizeMode))

        If m_bExportImages Then
            Dim key As String = "", srcImagePath As String = ""
            Dim imgName As String = "", exportedImageName As String = ""
            For i = 0 To m_Images.GetUpperBound(0)
                srcPath = m_Images(i)
                exportedImageName = m_ExportedImagesNames(i)

                If srcPath <> "" Then
                    ' The source extension is captured before any forced extension, because the
                    ' template branch ends names with it.
                    Dim originalImgCurExt As String = IO.Path.GetExtension(srcPath)

                    If bForceBmpExt Then
                        srcPath = srcPath.Replace(Path.GetExtension(srcPath), ".bmp")
                        exportedImageName = exportedImageName.Replace(Path.GetExtension(exportedImageName), ".bmp")
                    ElseIf bForcePngExt Then
                        srcPath = srcPath.Replace(Path.GetExtension(srcPath), ".png")
                        exportedImageName = exportedImageName.Replace(Path.GetExtension(exportedImageName), ".png")
                    End If

                    key = ""
                    If Not (m_strImageDescriptorPrefix = "") And m_strImageDescriptors(0) = "" Then
                        'Produzione file nel formato Pre0, Pre1, Pre2, ...
                        key = m_strImageDescriptorPrefix & i.ToString
                    ElseIf m_strImageDescriptorPrefix = "" And Not m_strImageDescriptors(0) = "" Then
                        'Produzione file passando per una serie finita di nomi
                        'tipicamente chiavi definite in valori enumerativi.
                        key = m_strImageDescriptors(i)
                    End If
                    ' The template after % either holds a '#+#' marker or is split into three
                    ' %-separated parts.
                    If strPath.StartsWith("%") Then
                        'The image path must be saved
                        imgName = strPath.Substring(1, strPath.Length - 1)
                        Dim startOfInfoToRemove As Integer = imgName.IndexOf("#+#", 0)

                        ' Without the marker, a three-part template 'a%b%c' writes folder 'b'
                        ' followed by the exported file name. When originals were exported
                        ' separately it uses 'c' instead: the image is first backed up under 'a'
                        ' plus 'c', and the name that backup returns is written.
                        If startOfInfoToRemove < 0 Then
                            Dim tmp() As String = imgName.Split("%"c)
                            If tmp IsNot Nothing AndAlso tmp.Length = 3 Then
                                If Me.m_OriginalDimsExportedDistinct Then
                                    imgName = tmp(2)
                                Else
                                    imgName = tmp(1)
                                End If
                            End If

                            If Not Me.m_OriginalDimsExportedDistinct Then
                                f.WriteLine(String.Format("{0}={1}{2}", key, imgName, Path.GetFileName(exportedImageName)))
                            Else
                                Dim backupBaseDir As String = Path.GetFileName(srcPath)
                                If tmp IsNot Nothing AndAlso tmp.Length = 3 Then
                                    backupBaseDir = Utilities.Utilities.BackupProjectImage(Me.Image(i), _
                                                                                           String.Format("{0}{1}", tmp(0), imgName), _
                                                                                           backupBaseDir)
                                End If
                                f.WriteLine(String.Format("{0}={1}{2}", key, imgName, backupBaseDir))
                            End If
                        Else
                            ' With the marker, four pieces are joined: the text before it, the
                            ' exported base name, the text after it and the source extension.
                            ' Template 'img/#+#_s' with export 'logo.bmp' from a .png source
                            ' writes 'img/logo_s.png'.
                            Dim imgExt As String = imgName.Substring(startOfInfoToRemove + 3)
                            f.WriteLine(key + "=" & imgName.Substring(0, startOfInfoToRemove) & _
                                           Path.GetFileNameWithoutExtension(exportedImageName) & _
                                           imgExt & originalImgCurExt)
                        End If
                    Else
                        'The image path is known beforehand.
                        If strPath <> "" Then
                            ' With a plain destination, BackupProjectImage places the image there
                            ' and returns the name to write; the duplicate-name choice is passed
                            ' through.
                            dstPath = Utilities.Utilities.BackupProjectImage(Me.Image(i), _
                                                                             strPath, _
                                                                             False, _
                                                                             m_strDefaultRelImagePath, _
                                                                             bRemoveDuplicateNames)
                            f.WriteLine(key + "=" & dstPath)
                        Else
                            ' With no path, the line is the default relative folder plus the file
                            ' name: source 'x/logo.png' under 'images/' gives 'images/logo.png'.
                            srcImagePath = String.Format("{0}{1}", _
                                                         m_strDefaultRelImagePath, _
                                                         Utilities.Utilities.GetFileNameFromPath(srcPath, "/"c))
                            f.WriteLine(key + "=" & srcImagePath)
                        End If
                    End If

                End If
            Next i
        End If

        ' Clearing the flag here limits it to the Save that follows the export which set it.
        m_OriginalDimsExportedDistinct = False
        f.WriteLine()
    End Sub

    ''' <summary>
    ''' Writes only the header and the rect, the counterpart of ApplyTempLoadedParams.
    ''' </summary>
    Public Overrides Sub SaveTempFile(ByRef f As TextWriter)
        f.WriteLine(m_strFileSection)

        If m_bExportDisplayRect Then
            f.WriteLine("DisplayRect.Left=" & Me.DisplayRect.Left.ToString())
            f.WriteLine("DisplayRect.Top=" & Me.DisplayRect.Top.ToString())
            f.WriteLine("DisplayRect.Right=" & Me.DisplayRect.Right.ToString())
            f.WriteLine("DisplayRect.Bottom=" & Me.DisplayRect.Bottom.ToString())
        End If

        f.WriteLine()
    End Sub

#End Region

    ''' <summary>
    ''' Replaces the cached bitmap directly, without disposing the old one or changing the slot's
    ''' format, path or exported name.
    ''' </summary>
    Public Property Bitmap(Optional ByVal index As Integer = 0) As Bitmap
        Set(value As Bitmap)
            m_Bitmaps(index) = value
        End Set
        Get
            Return m_Bitmaps(index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the live array shared with every drawing and export method.
    ''' </summary>
    ReadOnly Property Bitmaps() As Bitmap()
        Get
            Return m_Bitmaps
        End Get
    End Property

    Public Property SrcBitmapFormat(Optional ByVal index As Integer = 0) As ImageDisplayRect.BitmapFormat
        Set(value As ImageDisplayRect.BitmapFormat)
            m_SrcBitmapFormats(index) = value
        End Set
        Get
            Return m_SrcBitmapFormats(index)
        End Get
    End Property

    ''' <summary>
    ''' Bit depth of the slot's last export as text; '0' before any export.
    ''' </summary>
    ReadOnly Property ExportedBmpBpp(Optional ByVal Index As Integer = 0) As String
        Get
            Return m_ExportedBmpBpp(Index).ToString
        End Get
    End Property

    ''' <summary>
    ''' Writes bmp as a 16-bit BMP: file header, info header, 16 fixed bytes, then the pixel rows
    ''' locked as Format16bppRgb565. Size is the pixel data offset, the sum of those three leading
    ''' parts. The bitmap passed in is flipped vertically in place and stays flipped afterwards.
    ''' </summary>
    Public Shared Sub Save16BitsBitmap(ByVal bmp As System.Drawing.Bitmap, ByVal path As String)

        Dim header As New BITMAPFILEHEADER
        Dim info As BITMAPINFOHEADER
        Dim Size As Int32 = Len(header) + Len(info) + &H10
        ' Two bytes per pixel, each row padded to a multiple of 4 bytes as BMP rows are. For
        ' example, an 8x4 bitmap gives 64 bytes and a 5x4 one 48.
        Dim BitmapSize As Int32 = ((bmp.Width * 2 + 3) \ 4) * 4 * bmp.Height

        ' FileMode.Create replaces any existing file at path.
        Using bw As New FileStream(path, FileMode.Create)
            header.bfOffBits = Size
            header.bfReserved1 = 0
            header.bfReserved2 = 0
            header.bfSize = BitmapSize + Size
            header.bfType = &H4D42
            bw.Write(header.GetBytes, 0, Len(header))


            info.biBitCount = 16
            info.biClrImportant = 0
            info.biClrUsed = 0
            info.biCompression = 3
            info.biHeight = bmp.Height
            info.biPlanes = 1
            info.biSize = Len(info)
            info.biSizeImage = BitmapSize
            info.biWidth = bmp.Width
            info.biXPelsPerMeter = 0
            info.biYPelsPerMeter = 0
            bw.Write(info.GetBytes, 0, Len(info))


            Dim rgma() As Byte = {0, _
                                    &HF8, _
                                    0, _
                                    0, _
                                    &HE0, _
                                    &H7, _
                                    0, _
                                    0, _
                                    &H1F, _
                                    0, _
                                    0, _
                                    0, _
                                    0, _
                                    0, _
                                    0, _
                                    0}


            bw.Write(rgma, 0, 16)

            ' A positive biHeight means bottom-up rows in BMP, so flipping makes the first locked
            ' row the image's bottom row.
            bmp.RotateFlip(RotateFlipType.RotateNoneFlipY)


            ' Locking with Format16bppRgb565 hands back the pixels in that layout whatever the
            ' bitmap's own format is.
            Dim imgdata As BitmapData = bmp.LockBits(New Rectangle(0, 0, info.biWidth, info.biHeight), ImageLockMode.ReadOnly, PixelFormat.Format16bppRgb565)

            Dim b(info.biSizeImage - 1) As Byte
            ' This copies biSizeImage bytes as one block. LockBits rounds each row's stride up
            ' to a multiple of 4 bytes, as the BMP rows counted in biSizeImage are, so the
            ' padded rows match. For example, width 5 gives stride 12.
            System.Runtime.InteropServices.Marshal.Copy(imgdata.Scan0, b, 0, info.biSizeImage)
            bmp.UnlockBits(imgdata)
            bw.Write(b, 0, info.biSizeImage)


            bw.Close()
        End Using
    End Sub


    ''' <summary>
    ''' Instance wrapper over the shared 32-bit writer in Utilities.
    ''' </summary>
    Protected Sub Save32BitsBitmap(ByVal bmp As System.Drawing.Bitmap, ByVal path As String)
        Utilities.Utilities.Save32BitsBitmap(bmp, path)
    End Sub

End Class
