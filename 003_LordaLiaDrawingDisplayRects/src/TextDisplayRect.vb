' Renders a text display rect's preview text, or its list of text fields, into temporary GDI+
' bitmaps. These are used for on-screen preview, for drawing at true size on a bitmap, and for
' export as one BMP per text, per field or per glyph. It also exports the font, either through an
' external generator or by copying its TTF file. Draw, DrawOnBitmap and DrawFor43Inches each paint
' into a scratch bitmap sized to the rect, with sides swapped for 90 and 270 rotation, then turn
' that bitmap and draw it into the caller's Graphics. Save, SaveTempFile and LoadDefaultValues
' write and read one keyed project section, and the Load and LoadTempFile methods hand the keys
' they read to the two Apply methods. Scroll advances shared offsets that DrawFor43Inches wraps
' through CalcScrollOffsetsX and CalcScrollOffsetsY.
Imports System.Drawing.Imaging
Imports System.IO
Imports LordaLia.Drawing.DisplayRects.Utilities
Imports System.Threading
Imports System.Windows.Forms
Imports LordaLia.Forms
Imports Microsoft.VisualBasic
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Drawing.Text

Partial Public MustInherit Class TextDisplayRect
    Inherits DisplayRect

    ''' <summary>
    ''' Each default array below holds two entries, indexed by orientation; LoadDefaultValues fills
    ''' them and the Default properties read them, so an index other than 0 or 1 throws.
    ''' </summary>
    Protected m_DefaultFontStyle(1) As Font
    Protected m_DefaultFontColor(1) As SolidBrush
    Protected m_DefaultTextAlignments(1) As TextAlignments

    Protected m_DefaultUseGradient(1) As Boolean
    Protected m_DefaultUseShadow(1) As Boolean
    Protected m_DefaultScrolling(1) As ScrollingTypes

    ''' <summary>
    ''' LoadDefaultValues replaces these whole arrays with one sized PreviewTextCount, so after
    ''' loading their length follows that count rather than the declared two.
    ''' </summary>
    Protected m_DefaultPreviewTextH(1) As String
    Protected m_DefaultPreviewTextV(1) As String

    ''' <summary>
    ''' The base font. Draw and DrawFor43Inches draw with a copy scaled by GlobalData.m_ViewZoom,
    ''' while DrawOnBitmap and the bitmap exports draw with its own size.
    ''' </summary>
    Public FontStyle As Font
    Public FontColor As SolidBrush
    ''' <summary>
    ''' Filled by Export2ColorsGlyphBitmaps with 0x followed by four hex digits of BackColor16.
    ''' </summary>
    Public TransparentColor As String
    ''' <summary>
    ''' When True, text is pushed down by a share of its measured height: 5% when a whole text is
    ''' drawn or exported, 2% for each text field strip.
    ''' </summary>
    Public MonoSpaceHeight As Boolean = False

    ''' <summary>
    ''' Index into m_PreviewText of the text that Draw and DrawOnBitmap paint when there are no text
    ''' fields.
    ''' </summary>
    Protected m_nSelectedText As Integer = 0

    ''' <summary>
    ''' One entry per preview text. PreviewTextCount resizes this array and empties it.
    ''' </summary>
    Protected m_PreviewText(0) As String
    Protected m_PreviewTextCount As Integer = 1

    ''' <summary>
    ''' Nothing makes the Draw methods paint one whole preview text. An array makes them lay out
    ''' each field as its own strip, side by side.
    ''' </summary>
    Protected m_pTextFields As String() = Nothing
    ''' <summary>
    ''' Only stored and returned through Separator; the drawing code joins fields with nothing
    ''' between them.
    ''' </summary>
    Protected m_strSeparator As String = ""

    ''' <summary>
    ''' When True, the Draw methods set single-bit grid-fit text rendering, so glyph edges are whole
    ''' pixels with no blended colours.
    ''' </summary>
    Protected m_RemoveAntialiasing As Boolean = False

    ''' <summary>
    ''' One key name per preview text. Save writes each text under its key and the load methods read
    ''' it back; ExportBitmaps also uses these names as default file names.
    ''' </summary>
    Protected m_strImageDescriptors(0) As String

    ''' <summary>
    ''' These flags choose which optional keys Save writes and the load methods read: Used, the four
    ''' DisplayRect edges, and the preview texts.
    ''' </summary>
    Protected m_bExportUsed As Boolean
    Protected m_bExportDisplayRect As Boolean

    Protected m_bExportPreviewText As Boolean = True
    ''' <summary>
    ''' Save writes each item of this collection as a whole line, in collection order.
    ''' </summary>
    Protected m_AdditionalEsportableInfo As Collection = Nothing

    Protected m_UseGradient As Boolean = False
    Protected m_UseShadow As Boolean = False
    Protected m_Scrolling As ScrollingTypes = ScrollingTypes.None
    ''' <summary>
    ''' Choosing horizontal scrolling resets this speed to 250, and choosing vertical scrolling
    ''' resets it to 150.
    ''' </summary>
    Protected m_ScrollingSpeed As Integer = 250
    Protected m_IsScrollPreviewOn As Boolean = False

    ''' <summary>
    ''' Accumulated scroll offsets that DrawFor43Inches adds to the text position. Scroll grows
    ''' them, and the Calc methods wrap them once the text has left the bitmap.
    ''' </summary>
    Protected m_ScrollX As Single = 0
    Protected m_ScrollY As Single = 0

    ''' <summary>
    ''' Offset of a second, trailing copy of the text while it scrolls. NaN means no second copy is
    ''' drawn.
    ''' </summary>
    Private m_ScrollX2 As Single = Single.NaN
    Private m_ScrollY2 As Single = Single.NaN

    Public Enum TextAlignments
        Left
        Center
        Right
    End Enum

    Protected m_TextAlignment As TextAlignments = TextAlignments.Left

    Public Enum ScrollingTypes
        None
        Vertical
        Horizontal
    End Enum

    ''' <summary>
    ''' All arguments pass unchanged to DisplayRect.
    ''' </summary>
    Public Sub New(testForIntersect As Boolean, Optional parentScreenName As String = Nothing, Optional testForProximity As Boolean = False)
        MyBase.New(testForIntersect, parentScreenName, testForProximity)
    End Sub

    ''' <summary>
    ''' Index must lie between 0 and PreviewTextCount - 1, or the array access throws.
    ''' </summary>
    Public Overridable Property PreviewText(ByVal Index As Integer) As String
        Get
            Return m_PreviewText(Index)
        End Get
        Set(ByVal value As String)
            m_PreviewText(Index) = value
        End Set
    End Property

    Public Property PreviewTextCount() As Integer
        Get
            Return m_PreviewTextCount
        End Get
        Set(ByVal value As Integer)
            ' ReDim without Preserve drops every existing preview text, so set the count before
            ' filling in texts. A count of 0 leaves an empty array.
            ReDim m_PreviewText(value - 1)
            m_PreviewTextCount = value
        End Set
    End Property

    Public ReadOnly Property TextFields() As String()
        Get
            Return m_pTextFields
        End Get
    End Property

    ''' <summary>
    ''' FieldList must hold at least FieldsCount strings, and any extra ones are ignored. A count of
    ''' 0 gives an empty array rather than Nothing, so the Draw methods still take the field layout
    ''' path, with no strips.
    ''' </summary>
    Public Sub SetTextFields(ByVal FieldsCount As Integer, ByVal ParamArray FieldList() As String)
        ReDim m_pTextFields(FieldsCount - 1)

        For i As Integer = 0 To FieldsCount - 1
            m_pTextFields(i) = FieldList(i)
        Next
    End Sub

    Public Property Separator() As String
        Get
            Return m_strSeparator
        End Get
        Set(ByVal value As String)
            m_strSeparator = value
        End Set
    End Property

    ''' <summary>
    ''' Paints the selected preview text, or the fields side by side, at view zoom into a 32-bit
    ''' bitmap. The bitmap is ViewWidth by ViewHeight, with the sides swapped for a quarter turn,
    ''' and it is then scaled into ViewRect.
    ''' </summary>
    Public Overrides Sub Draw(ByRef gr As Graphics, ByVal rotation As StandardRotations)
        ' Zoomed copy of the font, used for the final drawing; it is disposed at the end together
        ' with the scratch bitmap and its Graphics.
        Dim clone As New Font(FontStyle.FontFamily, CSng(FontStyle.Size * GlobalData.m_ViewZoom), FontStyle.Style, FontStyle.Unit)

        Dim bitmap As Bitmap
        Dim g As Graphics
        Dim totWidth As Integer = ViewWidth
        Dim totheight As Integer = ViewHeight

        ' For 90 and 270 the bitmap is laid out with width and height swapped, so that after
        ' RotateFlip it has the view's shape again.
        If rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg Then
            totWidth = ViewHeight
            totheight = ViewWidth
        End If

        bitmap = New Bitmap(totWidth, totheight, PixelFormat.Format32bppArgb)
        g = Graphics.FromImage(bitmap)

        If m_RemoveAntialiasing Then
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.TextContrast = 0
            g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit
        End If

        ' Clearing to BackColor lets MakeTransparent later key out every pixel the text does not
        ' cover.
        g.Clear(BackColor)
        If m_pTextFields Is Nothing Then
            ' SelectedText must index an existing preview text.
            Dim textSize As SizeF = g.MeasureString(m_PreviewText(SelectedText), clone)

            Dim offsetY As Single = 0

            If MonoSpaceHeight Then
                ' A 40 px measured height moves the text down 2 px.
                offsetY = textSize.Height * 5 / 100
            End If

            ' Centred in both directions: a totWidth of 200 and a measured width of 120 put the
            ' text at x 40.
            g.DrawString(m_PreviewText(SelectedText), clone, FontColor, CSng(0.5 * (totWidth - textSize.Width)), offsetY + CSng(0.5 * (totheight - textSize.Height)))

            If rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg Then
                bitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If

            If TransparentBackground Then bitmap.MakeTransparent(BackColor)
            ' DrawImage stretches the bitmap to fill ViewRect.
            gr.DrawImage(bitmap, ViewRect)

        Else
            Dim maxIdx As Integer = m_pTextFields.GetUpperBound(0)
            Dim totLen As Integer = 0

            Dim w As Integer = 0
            Dim h As Integer = 0
            Dim bRot As Boolean = rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg

            Dim aStrings(maxIdx) As Bitmap

            ' Each field is drawn twice. The first pass, at the unzoomed font, finds the width the
            ' ink really takes. The second pass draws with the zoomed font into a strip of that
            ' width times the zoom.
            For i As Integer = 0 To maxIdx
                Dim s As String = m_pTextFields(i)

                ' A 1x1 scratch bitmap exists only to supply a Graphics for measuring at the
                ' unzoomed font.
                Dim fBmp As New Bitmap(1, 1, PixelFormat.Format32bppArgb)
                Dim fg As Graphics = Graphics.FromImage(fBmp)
                Dim fSize As SizeF = fg.MeasureString(s, FontStyle)
                fg.Dispose()
                fBmp.Dispose()
                ' The Graphics held in g is released here, so g can be reused for each field's
                ' strip.
                g.Dispose()

                ' A lone space has no ink to trim, so it gets a fixed 4 px strip.
                If s <> " " Then
                    w = CInt(Math.Ceiling(fSize.Width))
                Else
                    w = 4
                End If

                ' Each strip is as tall as the on-screen rectangle, or as tall as its width when
                ' rotated, because the strips are laid across the unrotated bitmap.
                h = Me.m_OnScreenRectangle.Height
                If bRot Then
                    h = Me.m_OnScreenRectangle.Width
                End If

                aStrings(i) = New Bitmap(w, h, PixelFormat.Format32bppArgb)
                g = Graphics.FromImage(aStrings(i))
                g.Clear(BackColor)

                Dim offsetY As Single = 0

                If MonoSpaceHeight Then
                    offsetY = fSize.Height * 2 / 100
                End If

                Dim x As Single = 0.5 * (w - fSize.Width)
                g.DrawString(s, FontStyle, FontColor, x, offsetY + CSng(0.5 * (h - fSize.Height)))
                If s <> " " Then
                    ' Trimming scans the drawn pixels against BackColor, so the strip width
                    ' follows the ink rather than the font's measured box.
                    w = Utilities.Utilities.TrimStringBitmapWidth(aStrings(i), PixelFormat.Format32bppArgb, BackColor, True, False)
                End If

                Dim tempW As Single = fSize.Width * GlobalData.m_ViewZoom
                Dim tempH As Single = fSize.Height * GlobalData.m_ViewZoom

                ' Sizes move from unzoomed pixels to zoomed ones: at zoom 2, a 30 px trimmed strip
                ' becomes 60 px wide.
                w = CInt(w * GlobalData.m_ViewZoom)
                h = CInt(h * GlobalData.m_ViewZoom)

                If MonoSpaceHeight Then
                    ' Here the shift is tempH * 2 * zoom / 100, so a 40 px zoomed height at zoom 2
                    ' moves the text down 1.6 px.
                    offsetY = tempH * (2 * GlobalData.m_ViewZoom / 100)
                End If

                ' Recentres the zoomed text within the zoomed strip.
                x = 0.5 * (w - tempW)
                g.Dispose()
                aStrings(i).Dispose()
                ' The unzoomed strip is thrown away, and a fresh one is built at the zoomed size
                ' before the text is drawn again with the zoomed font.
                aStrings(i) = New Bitmap(w, h, PixelFormat.Format32bppArgb)
                g = Graphics.FromImage(aStrings(i))
                g.Clear(BackColor)
                g.DrawString(s, clone, FontColor, x, offsetY + CSng(0.5 * (h - tempH)))

                ' totLen adds up the strip widths so the row can be centred.
                totLen = totLen + aStrings(i).Width

                If bRot Then
                    bitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
                End If
            Next

            Dim fWidth As Single = totLen
            ' Example: a totWidth of 300 and strips 40, 4 and 60 wide give a totLen of 104, so the
            ' strips start at x 98, 138 and 142.
            Dim fStart As Single = 0.5 * (totWidth - totLen)
            Dim bmp As New Bitmap(totWidth, totheight, PixelFormat.Format32bppArgb)
            Dim bmpG As Graphics = Graphics.FromImage(bmp)
            bmpG.Clear(BackColor)
            For i As Integer = 0 To maxIdx
                bmpG.DrawImage(aStrings(i), fStart, 0)
                fStart += aStrings(i).Width
                ' Each strip is released as soon as it has been copied into the row.
                aStrings(i).Dispose()
            Next

            If rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg Then
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If
            ' The composed row, not the per-field strips, is keyed to transparency and scaled into
            ' ViewRect.
            If TransparentBackground Then bmp.MakeTransparent(BackColor)
            gr.DrawImage(bmp, ViewRect)
            bmpG.Dispose()
            bmp.Dispose()

        End If

        g.Dispose()
        bitmap.Dispose()
        clone.Dispose()
    End Sub

    ''' <summary>
    ''' Same layout as Draw, but at the font's own size. The bitmap is sized from Width and Height
    ''' and drawn into m_OnScreenRectangle, so the output is unaffected by the view zoom.
    ''' </summary>
    Public Overrides Sub DrawOnBitmap(ByRef gr As Graphics, ByVal rotation As StandardRotations)
        ' Unzoomed copy of the font, disposed at the end together with the scratch bitmap.
        Dim clone As New Font(FontStyle.FontFamily, FontStyle.Size, FontStyle.Style, FontStyle.Unit)
        Dim bitmap As Bitmap
        Dim g As Graphics

        Dim totWidth As Integer = Width
        Dim totheight As Integer = Height
        Dim textSize As SizeF

        If rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg Then
            totWidth = Height
            totheight = Width
        End If

        bitmap = New Bitmap(totWidth, totheight, PixelFormat.Format32bppArgb)
        g = Graphics.FromImage(bitmap)

        If m_RemoveAntialiasing Then
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.TextContrast = 0
            g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit
        End If

        g.Clear(BackColor)
        If m_pTextFields Is Nothing Then
            ' SelectedText must index an existing preview text.
            textSize = g.MeasureString(m_PreviewText(SelectedText), clone)

            Dim offsetY As Single = 0

            If MonoSpaceHeight Then
                offsetY = textSize.Height * 5 / 100
            End If

            g.DrawString(m_PreviewText(SelectedText), clone, FontColor, CSng(0.5 * (totWidth - textSize.Width)), offsetY + CSng(0.5 * (totheight - textSize.Height)))

            If rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg Then
                bitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If

            If TransparentBackground Then bitmap.MakeTransparent(BackColor)
            ' The target is the on-screen rectangle itself, not ViewRect.
            gr.DrawImage(bitmap, Me.m_OnScreenRectangle)
        Else
            Dim maxIdx As Integer = m_pTextFields.GetUpperBound(0)
            Dim totLen As Integer = 0

            Dim w As Integer = 0
            Dim h As Integer = 0
            Dim bRot As Boolean = rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg

            Dim aStrings(maxIdx) As Bitmap

            ' Same two-pass strip layout as Draw; with no zoom, the second pass only rebuilds the
            ' strip at its trimmed width.
            For i As Integer = 0 To maxIdx
                Dim s As String = m_pTextFields(i)

                Dim fBmp As New Bitmap(1, 1, PixelFormat.Format32bppArgb)
                Dim fg As Graphics = Graphics.FromImage(fBmp)
                textSize = fg.MeasureString(s, FontStyle)
                fg.Dispose()
                fBmp.Dispose()
                g.Dispose()

                If s <> " " Then
                    w = CInt(Math.Ceiling(textSize.Width))
                Else
                    w = 4
                End If

                h = Me.m_OnScreenRectangle.Height
                If bRot Then
                    h = Me.m_OnScreenRectangle.Width
                End If

                aStrings(i) = New Bitmap(w, h, PixelFormat.Format32bppArgb)
                g = Graphics.FromImage(aStrings(i))
                g.Clear(BackColor)

                Dim offsetY As Single = 0

                If MonoSpaceHeight Then
                    offsetY = textSize.Height * 2 / 100
                End If

                Dim x As Single = 0.5 * (w - textSize.Width)
                g.DrawString(s, FontStyle, FontColor, x, offsetY + CSng(0.5 * (h - textSize.Height)))
                If s <> " " Then
                    w = Utilities.Utilities.TrimStringBitmapWidth(aStrings(i), PixelFormat.Format32bppArgb, BackColor, True, False)
                End If

                Dim tempW As Single = textSize.Width
                Dim tempH As Single = textSize.Height

                If MonoSpaceHeight Then
                    ' 0.02F gives the same 2% shift as the first pass, since no zoom is applied
                    ' here.
                    offsetY = tempH * 0.02F
                End If

                x = 0.5 * (w - tempW)
                g.Dispose()
                aStrings(i).Dispose()
                aStrings(i) = New Bitmap(w, h, PixelFormat.Format32bppArgb)
                g = Graphics.FromImage(aStrings(i))
                g.Clear(BackColor)
                g.DrawString(s, clone, FontColor, x, offsetY + CSng(0.5 * (h - tempH)))

                totLen = totLen + aStrings(i).Width

                If bRot Then
                    bitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
                End If
            Next

            Dim fWidth As Single = totLen
            ' Strips are centred as a row in the same way as in Draw.
            Dim fStart As Single = 0.5 * (totWidth - totLen)
            Dim fOffsetY As Single = 0.5 * (totheight - textSize.Height)
            Dim bmp As New Bitmap(totWidth, totheight, PixelFormat.Format32bppArgb)
            Dim bmpG As Graphics = Graphics.FromImage(bmp)
            bmpG.Clear(BackColor)
            For i As Integer = 0 To maxIdx
                bmpG.DrawImage(aStrings(i), fStart, 0)
                fStart += aStrings(i).Width
                aStrings(i).Dispose()
            Next

            If rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg Then
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If
            If TransparentBackground Then bmp.MakeTransparent(BackColor)
            gr.DrawImage(bmp, Me.m_OnScreenRectangle)
            bmpG.Dispose()
            bmp.Dispose()

        End If

        g.Dispose()
        bitmap.Dispose()
        clone.Dispose()

    End Sub

    ''' <summary>
    ''' Saves one BMP per item, either the given items or the preview texts, each drawn in FontStyle
    ''' and centred in a bitmap sized to the on-screen rectangle. With text fields, each item
    ''' instead gets its own measured width. Files go to Path plus a name, and each saved file
    ''' advances the logger by one.
    ''' </summary>
    Public Overridable Sub ExportBitmaps(ByVal Path As String, ByVal PixelFormat As System.Drawing.Imaging.PixelFormat, ByRef encode As System.Drawing.Imaging.ImageCodecInfo, ByRef Prms As System.Drawing.Imaging.EncoderParameters, Optional ByVal bRotate As Boolean = False, Optional ByRef pItems() As String = Nothing, Optional ByRef pFileNames() As String = Nothing, Optional logger As ITextLogger = Nothing)
        Dim w As Integer = Me.m_OnScreenRectangle.Width
        Dim h As Integer = Me.m_OnScreenRectangle.Height

        ' A rotated export swaps the sides, and the width taken from the rect height is rounded
        ' down to a multiple of 4: 39 becomes 38 and then 36, and 42 becomes 40.
        If bRotate Then
            w = Me.m_OnScreenRectangle.Height

            If w Mod 2 <> 0 Then
                w = w - 1
            End If

            If w Mod 4 <> 0 Then
                w = w - 2
            End If

            h = Me.m_OnScreenRectangle.Width
        End If

        ' When no items are passed, the preview texts are exported.
        Dim Items() As String = pItems
        If Items Is Nothing Then
            Items = m_PreviewText
        End If

        Dim FileNames() As String = pFileNames
        Dim FileFormat As String = "0#"
        ' Default names come from m_strImageDescriptors. A first entry of {F=} instead turns the
        ' second entry into a number format, and the files are named by item index.
        If FileNames Is Nothing Then
            FileNames = m_strImageDescriptors
        ElseIf FileNames(0) = "{F=}" Then
            FileFormat = FileNames(1)
            FileNames = Nothing
        End If

        Dim I As Integer = 0

        Dim s As String
        For Each s In Items
            ' A scratch bitmap in the requested format, used only for measuring. PixelFormat must
            ' be one that Graphics.FromImage accepts, because this bitmap is drawn on, and so are
            ' the output bitmaps that use the same format.
            Dim temp As New Bitmap(1, 1, PixelFormat)
            Dim tempG As Graphics = Graphics.FromImage(temp)
            Dim tempsize As SizeF = tempG.MeasureString(s, Me.FontStyle)

            ' With text fields, each item's width comes from its measured width, or 4 px for a
            ' space. Without fields, all items share the width set above.
            If Not m_pTextFields Is Nothing Then
                If s <> " " Then
                    w = CInt(Math.Ceiling(tempsize.Width))
                Else
                    w = 4
                End If
            End If

            h = Me.m_OnScreenRectangle.Height

            If bRotate Then
                h = Me.m_OnScreenRectangle.Width
            End If

            Dim bmp As Bitmap
            ' Field items other than a space are drawn on 32-bit ARGB so TrimStringBitmapWidth can
            ' read them; all other items use the requested format.
            If Not m_pTextFields Is Nothing And s <> " " Then
                bmp = New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Else
                bmp = New Bitmap(w, h, PixelFormat)
            End If
            Dim g As Graphics = Graphics.FromImage(bmp)

            g.Clear(BackColor)

            Dim offsetY As Single = 0

            If MonoSpaceHeight Then
                offsetY = tempsize.Height * 5 / 100
            End If

            ' Centres the text both ways within the w by h bitmap.
            Dim x As Single = 0.5 * (w - tempsize.Width)

            g.DrawString(s, Me.FontStyle, FontColor, x, offsetY + CSng(0.5 * (h - tempsize.Height)))

            If Not m_pTextFields Is Nothing And s <> " " Then
                w = Utilities.Utilities.TrimStringBitmapWidth(bmp, PixelFormat, BackColor, True, False)
            End If

            If bRotate Then
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If

            ' FileNames needs one entry for each item.
            If Not FileNames Is Nothing Then
                bmp.Save(Path & FileNames(I) & ".bmp", encode, Prms)
            Else
                ' The default 0# format gives at least two digits, so item 5 is saved as 05.bmp.
                Dim Suffix As String = Format$(I, FileFormat)
                ' A format made only of # placeholders gives an empty string for 0, so index 0
                ' falls back to the name 0.
                If Suffix = "" Then Suffix = 0
                bmp.Save(Path & Suffix & ".bmp", encode, Prms)
            End If

            tempG.Dispose()
            temp.Dispose()
            I += 1
            If logger IsNot Nothing Then
                logger.IncrementProgress(1)
            End If
            g.Dispose()
            bmp.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Works like ExportBitmaps, but draws hard-edged text. Items that are not field text sit on a
    ''' background filled through Clear16Bpp with BackColor16, the 16-bit form of the background.
    ''' Field items are trimmed to their ink and then redrawn centred in the trimmed width.
    ''' </summary>
    Public Overridable Sub Export2ColorsBitmaps(ByVal Path As String, ByVal PixelFormat As System.Drawing.Imaging.PixelFormat, ByRef encode As System.Drawing.Imaging.ImageCodecInfo, ByRef Prms As System.Drawing.Imaging.EncoderParameters, Optional ByVal bRotate As Boolean = False, Optional ByRef pItems() As String = Nothing, Optional ByRef pFileNames() As String = Nothing, Optional logger As ITextLogger = Nothing)
        Dim w As Integer = Me.m_OnScreenRectangle.Width
        Dim h As Integer = Me.m_OnScreenRectangle.Height

        If bRotate Then
            w = Me.m_OnScreenRectangle.Height

            If w Mod 2 <> 0 Then
                w = w - 1
            End If

            If w Mod 4 <> 0 Then
                w = w - 2
            End If

            h = Me.m_OnScreenRectangle.Width
        End If

        Dim Items() As String = pItems
        If Items Is Nothing Then
            Items = m_PreviewText
        End If

        Dim FileNames() As String = pFileNames
        Dim FileFormat As String = "0#"
        If FileNames Is Nothing Then
            FileNames = m_strImageDescriptors
        ElseIf FileNames(0) = "{F=}" Then
            FileFormat = FileNames(1)
            FileNames = Nothing
        End If

        Dim I As Integer = 0

        Dim s As String
        For Each s In Items
            Dim temp As New Bitmap(1, 1, PixelFormat)
            Dim tempG As Graphics = Graphics.FromImage(temp)
            Dim tempsize As SizeF = tempG.MeasureString(s, Me.FontStyle)

            If Not m_pTextFields Is Nothing Then
                If s <> " " Then
                    w = CInt(Math.Ceiling(tempsize.Width))
                Else
                    w = 4
                End If
            End If

            h = Me.m_OnScreenRectangle.Height

            If bRotate Then
                h = Me.m_OnScreenRectangle.Width
            End If

            Dim bmp As Bitmap

            If Not m_pTextFields Is Nothing And s <> " " Then
                bmp = New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Else
                bmp = New Bitmap(w, h, PixelFormat)
            End If

            Dim g As Graphics = Graphics.FromImage(bmp)
            ' Single-bit grid-fit rendering leaves only text-coloured pixels and background
            ' pixels, with no blended edge colours.
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.TextContrast = 0
            g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit

            Dim bgColor16 As UInt16 = Me.BackColor16
            ' Field items are cleared in 32-bit with BackColor; every other item is filled with
            ' the 16-bit background value.
            If Not m_pTextFields Is Nothing And s <> " " Then
                g.Clear(BackColor)
            Else
                Utilities.Utilities.Clear16Bpp(bmp, w, h, bgColor16)
            End If

            Dim offsetY As Single = 0

            If MonoSpaceHeight Then
                offsetY = tempsize.Height * 5 / 100
            End If

            Dim x As Single = 0.5 * (w - tempsize.Width)
            g.DrawString(s, Me.FontStyle, FontColor, x, offsetY + CSng(0.5 * (h - tempsize.Height)))

            If Not m_pTextFields Is Nothing And s <> " " Then
                Dim offs As Single = 0
                ' The trim is given both the 32-bit and the 16-bit background. A fresh Graphics
                ' with the same hard-edged settings then redraws the text centred in the trimmed
                ' width w.
                w = Utilities.Utilities.TrimStringBitmapWidthDedithered(bmp, PixelFormat, BackColor, bgColor16, offs)

                g.Dispose()
                g = Graphics.FromImage(bmp)
                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                g.TextContrast = 0
                g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit

                x = 0.5 * (w - tempsize.Width)
                g.DrawString(s, Me.FontStyle, FontColor, x, offsetY + CSng(0.5 * (h - tempsize.Height)))
            End If

            If bRotate Then
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If

            ' The naming rules are the same as in ExportBitmaps.
            If Not FileNames Is Nothing Then
                bmp.Save(Path & FileNames(I) & ".bmp", encode, Prms)
            Else
                Dim Suffix As String = Format$(I, FileFormat)
                If Suffix = "" Then Suffix = 0
                bmp.Save(Path & Suffix & ".bmp", encode, Prms)
            End If

            tempG.Dispose()
            temp.Dispose()
            I = I + 1
            If logger IsNot Nothing Then
                logger.IncrementProgress(1)
            End If
            g.Dispose()
            bmp.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Saves one BMP per string in pItems, named after the character it draws. The text is
    ''' hard-edged on the 16-bit background, and the width is rounded up to a multiple of 4. pItems
    ''' must not be Nothing, because it is enumerated directly.
    ''' </summary>
    Public Overridable Sub Export2ColorsGlyphBitmaps(ByVal Path As String, ByVal PixelFormat As System.Drawing.Imaging.PixelFormat, ByRef encode As System.Drawing.Imaging.ImageCodecInfo, ByRef Prms As System.Drawing.Imaging.EncoderParameters, Optional ByVal bRotate As Boolean = False, Optional ByRef pItems() As String = Nothing, Optional logger As ITextLogger = Nothing)
        Dim w As Integer = Me.m_OnScreenRectangle.Width
        Dim h As Integer = Me.m_OnScreenRectangle.Height
        Dim fontHeight As Single

        Dim index As Integer = 0
        Dim marginX As Single
        Dim marginY As Single

        For Each s As String In pItems
            Dim temp As New Bitmap(1, 1, PixelFormat)
            Dim tempG As Graphics = Graphics.FromImage(temp)
            ' A lone space is measured as "-", so its glyph bitmap still gets its height and
            ' margins from a visible character. The view zoom is set aside for the measure, so
            ' the glyph is measured at the unzoomed font that draws it below.
            Dim viewZoom As Single = GlobalData.m_ViewZoom
            GlobalData.m_ViewZoom = 1
            Dim tempsize As Size = GetTextMetrics43Inches(tempG, IIf(bRotate, StandardRotations._90deg, StandardRotations._0deg), marginX, marginY, fontHeight, IIf(s <> " ", s, "-"))
            GlobalData.m_ViewZoom = viewZoom

            ' A space keeps the width measured for "-". Other glyphs get their measured width plus
            ' 4, but never less than the rect width.
            If s = " " Then
                w = tempsize.Width
            Else
                w = Math.Max(tempsize.Width + 4, Me.m_OnScreenRectangle.Width)
            End If

            h = Me.m_OnScreenRectangle.Height

            ' Rounds the width up to a multiple of 4: 13 becomes 14 and then 16, 17 becomes 18 and
            ' then 20, and 16 stays as it is.
            If w Mod 2 <> 0 Then
                w = w + 1
            End If

            If w Mod 4 <> 0 Then
                w = w + 2
            End If

            Dim bmp As New Bitmap(w, h, PixelFormat)
            Dim g As Graphics = Graphics.FromImage(bmp)

            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.TextContrast = 0
            g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit

            Dim backgColor16 As UInt16 = Me.BackColor16

            Utilities.Utilities.Clear16Bpp(bmp, w, h, backgColor16)

            ' Records the background value as a hex string: a value of 31 gives 0x001F.
            Me.TransparentColor = String.Format("0x{0:X4}", backgColor16)

            ' The glyph starts 1 px in from the left edge, less the left margin that the measure
            ' reported.
            Dim x As Single = 1 - marginX

            g.DrawString(s, Me.FontStyle, FontColor, x, marginY + CSng(0.5 * (h - tempsize.Height)))

            If s <> " " Then
                Dim left As Single = 0
                w = Utilities.Utilities.TrimStringBitmapWidthDedithered(bmp, PixelFormat, backgColor16, left)

            End If

            If bRotate Then
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If

            ' In file names, "/" becomes slash and a space becomes space. Any other character that
            ' is invalid in file names becomes an underscore plus its character code, so on
            ' Windows "?" is saved as _63.bmp.
            Dim character As String = s
            If character = "/" Then
                character = "slash"
            End If
            If character = " " Then
                character = "space"
            End If
            For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
                character = character.Replace(c.ToString(), "_" & AscW(c).ToString())
            Next

            bmp.Save(Path & character & ".bmp", encode, Prms)

            index = index + 1
            If logger IsNot Nothing Then
                logger.IncrementProgress(1)
            End If
            g.Dispose()
            bmp.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Searches the installed fonts for entries whose family name equals FontStyle.Name. The first
    ''' match is kept as a fallback. Any match whose bold and italic flags, taken from the registry
    ''' name, agree with FontStyle replaces it, and the last such match wins. Returns an empty
    ''' string when no family matches. strFontsPath is passed on by reference, and callers put what
    ''' comes back in front of the returned name.
    ''' </summary>
    Private Function GetTtfFileName(ByRef strFontsPath As String, logger As ITextLogger) As String
        Dim gFonts As List(Of Utilities.Utilities.FontObjectItem) = Utilities.Utilities.GetInstalledFonts(strFontsPath, logger)
        Dim ttfFileName As New StringBuilder()
        For Each fnt As Utilities.Utilities.FontObjectItem In gFonts
            If fnt.FamilyName = Me.FontStyle.Name Then
                ' Both checks are case-sensitive Contains tests on the registry name.
                Dim isItalic As Boolean = fnt.NameFromRegistry.Contains("italic") OrElse fnt.NameFromRegistry.Contains("corsivo")
                Dim isBold As Boolean = fnt.NameFromRegistry.Contains("bold") OrElse fnt.NameFromRegistry.Contains("grassetto")

                If ttfFileName.ToString() = "" Then ttfFileName.Append(fnt.TTfFileName)

                If Me.FontStyle.Bold = isBold AndAlso Me.FontStyle.Italic = isItalic Then
                    ttfFileName.Clear()
                    ttfFileName.Append(fnt.TTfFileName)
                End If
            End If
        Next
        Return ttfFileName.ToString()
    End Function

    ''' <summary>
    ''' Creates an .efnt file in strPath by running gapi_font_gen.exe from the application folder on
    ''' the font's TTF file, unless that file already exists. Either way, it records the file name
    ''' in m_FontFileNameExported and advances the logger once, so logger must not be Nothing.
    ''' </summary>
    Public Sub ExportEfnt(ByVal strPath As String, logger As ITextLogger, Optional ByVal charsFile As String = "output_chars.txt", Optional ByVal outFileNameImposed As String = Nothing)
        Dim strEfntFileName As String

        Dim strFontsPath As String = ""
        Dim strTtfFileName As String = GetTtfFileName(strFontsPath, logger)
        Dim realFontName As String = System.IO.Path.GetFileNameWithoutExtension(strTtfFileName)
        ' Example: a file named My Font (X).ttf gives My_Font__X_, and at size 12 the output is
        ' My_Font__X__12.efnt. Names longer than 26 characters are cut.
        realFontName = realFontName.Replace(" "c, "_"c).Replace("("c, "_"c).Replace(")"c, "_"c)
        If realFontName.Length > 26 Then realFontName = realFontName.Substring(0, 26)

        strEfntFileName = strPath + realFontName + "_" + CStr(FontStyle.Size)
        m_FontFileNameExported = realFontName + "_" + CStr(FontStyle.Size) + ".efnt"

        ' An imposed name replaces the whole generated base name, size included.
        If (outFileNameImposed IsNot Nothing) Then
            strEfntFileName = strPath + outFileNameImposed
            m_FontFileNameExported = outFileNameImposed + ".efnt"
        End If

        If (Not File.Exists(strEfntFileName + ".efnt")) Then
            Dim ttfPathName As String = strFontsPath + strTtfFileName

            ' When sanitising changed the name, the font is copied as temp.ttf into strPath and
            ' that copy is what the generator receives.
            If (System.IO.Path.GetFileNameWithoutExtension(strTtfFileName) <> realFontName) Then
                Try
                    ttfPathName = strPath + "temp.ttf"
                    File.Copy(strFontsPath + strTtfFileName, ttfPathName, True)
                    ' Polls every 100 ms, pumping window messages, until the copied file exists.
                    Do
                        Thread.Sleep(100)
                        System.Windows.Forms.Application.DoEvents()
                    Loop While Not System.IO.File.Exists(ttfPathName)
                Catch ex As Exception

                End Try
            End If

            Dim myProcess As New Process()
            ' The chars file is looked for in the application folder; when it is not there, the
            ' Windows folder is named instead. The folder is then quoted for the command line.
            Dim workingDir As String = Environment.GetEnvironmentVariable("windir")

            If (System.IO.File.Exists(String.Format("{0}\{1}", Application.StartupPath, charsFile))) Then
                workingDir = Application.StartupPath
            End If
            workingDir = String.Format("""{0}""", workingDir)

            ' The arguments are -e, -R 4BPP, -o with the output path without its extension, -i
            ' with the chars file, -p with the font size, and finally the TTF path.
            myProcess.StartInfo.Arguments = String.Format("-e -R 4BPP -o ""{0}"" -i {1}\{2} -p {3} ""{4}""", strEfntFileName, workingDir, charsFile, FontStyle.Size, ttfPathName)
            myProcess.StartInfo.FileName = Application.StartupPath + "\gapi_font_gen.exe"
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            myProcess.Start()
            ' Blocks until the generator exits, so the temporary copy can be deleted afterwards.
            myProcess.WaitForExit()
            myProcess.Dispose()
            If System.IO.File.Exists(strPath + "temp.ttf") Then
                Try
                    System.IO.File.Delete(strPath + "temp.ttf")
                Catch ex As Exception

                End Try
            End If
        End If

        logger.IncrementProgress(1)

    End Sub

    ''' <summary>
    ''' Copies the matching TTF file into strPath under its own name, unless a file of that name is
    ''' already there. Copy errors are swallowed. The name is recorded in m_FontFileNameExported and
    ''' the logger advances once either way.
    ''' </summary>
    Public Sub ExportTTF(ByVal strPath As String, logger As ITextLogger)
        Dim strFontsPath As String = ""

        Dim strTtfFileName As String = GetTtfFileName(strFontsPath, logger)
        Dim strEfntFileName As String = strPath + strTtfFileName
        m_FontFileNameExported = strTtfFileName

        If (Not File.Exists(strEfntFileName)) Then
            Dim ttfPathName As String = strFontsPath + strTtfFileName

            Try
                File.Copy(ttfPathName, strEfntFileName, False)
            Catch ex As Exception

            End Try
        End If

        logger.IncrementProgress(1)
    End Sub

    ''' <summary>
    ''' Shows the dialog preset with the current font and adopts the chosen font as it is, returning
    ''' True only on OK.
    ''' </summary>
    Public Function SelectFont(ByRef dlgBox As FontDialog) As Boolean
        dlgBox.Font = FontStyle

        If dlgBox.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            FontStyle = dlgBox.Font
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Presets the dialog in points, then builds the chosen font with its size rounded to a whole
    ''' number and expressed in units, so picking 11.25 gives 11 units. Any exception while showing
    ''' the dialog or building the font shows a message and returns False.
    ''' </summary>
    Public Function SelectFont(ByRef dlgBox As FontDialog, ByVal units As GraphicsUnit) As Boolean
        dlgBox.Font = New Font(FontStyle.FontFamily, FontStyle.Size, FontStyle.Style, GraphicsUnit.Point)

        Try
            If dlgBox.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                FontStyle = New Font(dlgBox.Font.FontFamily, CSng(Math.Round(dlgBox.Font.Size)), dlgBox.Font.Style, units)

                Return True
            End If
        Catch ex As Exception
            MessageBox.Show("Invalid font.", GlobalData.g_AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        Return False
    End Function

    Public Sub SetFont(ByVal font As Font)
        FontStyle = font
    End Sub

    ''' <summary>
    ''' FullOpen shows the custom colour panel. On OK a new brush replaces FontColor.
    ''' </summary>
    Public Function SelectFontColor(ByRef dlgBox As ColorDialog) As Boolean
        dlgBox.FullOpen = True
        dlgBox.Color = FontColor.Color

        If dlgBox.ShowDialog() = DialogResult.OK Then
            FontColor = New SolidBrush(dlgBox.Color)
            Return True
        End If

        Return False
    End Function

    Public Overloads Overrides Sub Export(ByRef f As TextWriter)
        'NOTHING TO DO!
    End Sub

    ''' <summary>
    ''' Reads this rect's section, named by m_strFileSection, from the project text. When the
    ''' section is absent, every setting stays unchanged.
    ''' </summary>
    Public Overrides Overloads Sub Load(ByVal fileContent As StringBuilder, Optional ByVal strPath As String = "")
        Dim LoadedParams As System.Collections.Specialized.NameValueCollection = Utilities.Utilities.ReadProjectFileSection(fileContent, m_strFileSection)

        If LoadedParams Is Nothing Then Exit Sub

        Me.ApplyLoadedParams(LoadedParams)

        LoadedParams.Clear()
    End Sub

    ''' <summary>
    ''' Same as the StringBuilder overload, but reads the section from a TextReader.
    ''' </summary>
    Public Overrides Overloads Sub Load(ByRef f As TextReader, Optional ByVal strPath As String = "")
        Dim LoadedParams As System.Collections.Specialized.NameValueCollection = Utilities.Utilities.ReadProjectFileSection(f, m_strFileSection)

        If LoadedParams Is Nothing Then Exit Sub

        Me.ApplyLoadedParams(LoadedParams)

        LoadedParams.Clear()
    End Sub

    ''' <summary>
    ''' Reads only the keys that SaveTempFile writes.
    ''' </summary>
    Public Overrides Overloads Sub LoadTempFile(fileContent As StringBuilder)
        Dim LoadedParams As System.Collections.Specialized.NameValueCollection = Utilities.Utilities.ReadProjectFileSection(fileContent, m_strFileSection)

        If LoadedParams Is Nothing Then Exit Sub

        Me.ApplyTempLoadedParams(LoadedParams)

        LoadedParams.Clear()
    End Sub

    Public Overrides Overloads Sub LoadTempFile(ByRef f As TextReader)
        Dim LoadedParams As System.Collections.Specialized.NameValueCollection = Utilities.Utilities.ReadProjectFileSection(f, m_strFileSection)

        If LoadedParams Is Nothing Then Exit Sub

        Me.ApplyTempLoadedParams(LoadedParams)

        LoadedParams.Clear()
    End Sub

    ''' <summary>
    ''' Applies the rect edges, font and alignment. Alignment has its own Try, so a bad or missing
    ''' TextAlign leaves the alignment as it was. Any other failure stops silently, and whatever was
    ''' already applied stays.
    ''' </summary>
    Private Sub ApplyTempLoadedParams(ByVal params As System.Collections.Specialized.NameValueCollection)
        Try
            Dim l As Integer
            Dim t As Integer
            Dim r As Integer
            Dim b As Integer

            If m_bExportDisplayRect Then
                'GESTIONE DISPLAY RECT
                l = CInt(params.Item("DisplayRect.Left"))
                t = CInt(params.Item("DisplayRect.Top"))
                r = CInt(params.Item("DisplayRect.Right"))
                b = CInt(params.Item("DisplayRect.Bottom"))
                ' Edges are stored rather than sizes: Left 10 and Right 110 give a width of 100.
                Me.m_OnScreenRectangle = New Rectangle(l, t, r - l, b - t)
            End If

            Me.FontStyle = Utilities.Utilities.MakeFont(params.Item("FontStyle"), params.Item("FontStyleExt"))

            Try
                Me.TextAlignment = CInt([Enum].Parse(GetType(TextAlignments), params.Item("TextAlign")))
            Catch ex As Exception

            End Try
        Catch
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Reads back what Save writes. Any failure ends the method silently, and settings already
    ''' applied stay.
    ''' </summary>
    Private Sub ApplyLoadedParams(ByVal params As System.Collections.Specialized.NameValueCollection)
        Try
            Dim i As Integer
            Dim l As Integer, t As Integer, r As Integer, b As Integer

            ' Used is read only when this rect exports it.
            If m_bExportUsed Then
                Me.Used = CBool(params("Used"))
            End If

            ' After loading, the collection holds values, not keys.
            If Me.m_AdditionalEsportableInfo IsNot Nothing Then
                ReplaceKeysWithValues(m_AdditionalEsportableInfo, params)
            End If

            ApplyGridPositionAndAutoSize(params)

            ' MakeFont combines the FontStyle and FontStyleExt strings that Save wrote.
            Me.FontStyle = Utilities.Utilities.MakeFont(params("FontStyle"), params("FontStyleExt"))
            ' The colour is stored as a signed ARGB integer.
            Me.FontColor = New SolidBrush(Color.FromArgb(CInt(params("FontColor"))))
            ' Enum values are stored by name. An unknown name throws and ends loading here, so the
            ' later settings stay untouched.
            Me.TextAlignment = CType([Enum].Parse(GetType(TextAlignments), params("TextAlign")), TextAlignments)
            Me.UseGradient = CBool(params("Gradient"))
            Me.UseShadow = CBool(params("Shadow"))
            Me.Scrolling = CType([Enum].Parse(GetType(ScrollingTypes), params("Scrolling")), ScrollingTypes)

            If m_bExportDisplayRect Then
                l = CInt(params("DisplayRect.Left"))
                t = CInt(params("DisplayRect.Top"))
                r = CInt(params("DisplayRect.Right"))
                b = CInt(params("DisplayRect.Bottom"))
                ' Edges are turned back into a rectangle, as in ApplyTempLoadedParams.
                Me.m_OnScreenRectangle = New Rectangle(l, t, r - l, b - t)
            End If

            If m_bExportPreviewText Then
                ' Reads only as many texts as both the count and the key list allow. A missing key
                ' keeps the current text, and {CrLf} turns back into a line break, so A{CrLf}B
                ' becomes two lines.
                For i = 0 To Math.Min(Me.PreviewTextCount, m_strImageDescriptors.Length) - 1
                    If params(m_strImageDescriptors(i)) IsNot Nothing Then
                        Me.PreviewText(i) = params(m_strImageDescriptors(i)).Replace("{CrLf}", vbCrLf)
                    End If
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads this rect's section of the default project, with the keys Save writes, into the
    ''' defaults of one orientation (0 horizontal, 1 vertical). A key that fails to read ends the
    ''' reading, and the defaults already read stay. Returns the section's values, or Nothing when
    ''' the section is absent.
    ''' </summary>
    Public Overrides Function LoadDefaultValues(ByVal defaultPrjContent As StringBuilder, ByVal forWichOrientation As Integer) As System.Collections.Specialized.NameValueCollection
        Dim params As System.Collections.Specialized.NameValueCollection = Utilities.Utilities.ReadProjectFileSection(defaultPrjContent, m_strFileSection)

        If params Is Nothing Then Return Nothing

        Try
            ' forWichOrientation must be 0 or 1, since each default array has two entries.
            If m_bExportUsed Then m_bUsedAsDefault(forWichOrientation) = CBool(params("Used"))

            If m_bExportDisplayRect Then
                Dim l As Integer = CInt(params("DisplayRect.Left")), t As Integer = CInt(params("DisplayRect.Top"))
                m_DefaultRects(forWichOrientation) = New Rectangle(l, t, CInt(params("DisplayRect.Right")) - l, CInt(params("DisplayRect.Bottom")) - t)
            End If

            m_DefaultFontStyle(forWichOrientation) = Utilities.Utilities.MakeFont(params("FontStyle"), params("FontStyleExt"))
            m_DefaultFontColor(forWichOrientation) = New SolidBrush(Color.FromArgb(CInt(params("FontColor"))))
            m_DefaultTextAlignments(forWichOrientation) = CType([Enum].Parse(GetType(TextAlignments), params("TextAlign")), TextAlignments)
            m_DefaultUseGradient(forWichOrientation) = CBool(params("Gradient"))
            m_DefaultUseShadow(forWichOrientation) = CBool(params("Shadow"))
            m_DefaultScrolling(forWichOrientation) = CType([Enum].Parse(GetType(ScrollingTypes), params("Scrolling")), ScrollingTypes)

            If m_bExportPreviewText Then
                ' Entries whose key is missing stay Nothing. The array then replaces the whole
                ' default set for that orientation.
                Dim texts(Me.PreviewTextCount - 1) As String
                For i As Integer = 0 To Math.Min(Me.PreviewTextCount, m_strImageDescriptors.Length) - 1
                    If params(m_strImageDescriptors(i)) IsNot Nothing Then texts(i) = params(m_strImageDescriptors(i)).Replace("{CrLf}", vbCrLf)
                Next
                ' Any orientation other than 0 goes to the vertical set.
                If forWichOrientation = 0 Then
                    m_DefaultPreviewTextH = texts
                Else
                    m_DefaultPreviewTextV = texts
                End If
            End If
        Catch
        End Try

        ' params is returned even when reading stopped early, so callers still get the raw
        ' section.
        Return params
    End Function

    Public ReadOnly Property DefaultFontStyle(ByVal forWichOrientation As Integer) As Font
        Get
            Return m_DefaultFontStyle(forWichOrientation)
        End Get
    End Property

    Public ReadOnly Property DefaultFontColor(ByVal forWichOrientation As Integer) As SolidBrush
        Get
            Return m_DefaultFontColor(forWichOrientation)
        End Get
    End Property

    Public ReadOnly Property DefaultTextAlignment(ByVal forWichOrientation As Integer) As TextAlignments
        Get
            Return m_DefaultTextAlignments(forWichOrientation)
        End Get
    End Property

    Public ReadOnly Property DefaultUseGradient(ByVal forWichOrientation As Integer) As Boolean
        Get
            Return m_DefaultUseGradient(forWichOrientation)
        End Get
    End Property

    Public ReadOnly Property DefaultUseShadow(ByVal forWichOrientation As Integer) As Boolean
        Get
            Return m_DefaultUseShadow(forWichOrientation)
        End Get
    End Property

    Public ReadOnly Property DefaultScrolling(ByVal forWichOrientation As Integer) As ScrollingTypes
        Get
            Return m_DefaultScrolling(forWichOrientation)
        End Get
    End Property

    ''' <summary>
    ''' Orientation 0 reads the horizontal set and any other value reads the vertical one.
    ''' messageIndex must fit the loaded array.
    ''' </summary>
    Public ReadOnly Property DefaultPreviewText(ByVal forWichOrientation As Integer, ByVal messageIndex As Integer) As String
        Get
            If forWichOrientation = 0 Then
                Return m_DefaultPreviewTextH(messageIndex)
            End If

            Return m_DefaultPreviewTextV(messageIndex)
        End Get
    End Property

    ''' <summary>
    ''' Writes the section header, one key=value line per setting, and a blank line that ends the
    ''' section. ApplyLoadedParams and LoadDefaultValues read the same keys.
    ''' </summary>
    Public Overrides Sub Save(ByRef f As TextWriter, Optional ByVal strPath As String = "", Optional ByVal bForceBmpExt As Boolean = False, Optional ByVal bForcePngExt As Boolean = False, Optional ByVal bRemoveDuplicateNames As Boolean = False)
        f.WriteLine(Me.m_strFileSection)

        Dim i As Integer

        If m_bExportUsed Then f.WriteLine("Used=" + Me.Used.ToString())

        f.WriteLine(String.Format("FieldPositionInGrid={0}", Me.m_IndexOfWrappingDisplayParameter))
        f.WriteLine(String.Format("PreventAutoSize={0}", m_PreventAutoSize))
        f.WriteLine("FontStyle=" + Me.FontStyle.ToString())
        ' FontStyleExt records the four style flags separately, so MakeFont can rebuild the style.
        f.WriteLine("FontStyleExt=" + "Bold=" + Me.FontStyle.Bold.ToString() + ", Italic=" + Me.FontStyle.Italic.ToString() + ", Underline=" + Me.FontStyle.Underline.ToString() + ", Strikeout=" + Me.FontStyle.Strikeout.ToString())
        ' ToArgb gives a signed integer, so opaque white is written as -1.
        f.WriteLine("FontColor=" + Me.FontColor.Color.ToArgb().ToString())
        f.WriteLine(String.Format("TextAlign={0}", Me.TextAlignment))
        f.WriteLine(String.Format("Gradient={0}", Me.UseGradient))
        f.WriteLine(String.Format("Shadow={0}", Me.UseShadow))
        f.WriteLine(String.Format("Scrolling={0}", Me.Scrolling))

        If m_bExportDisplayRect Then
            'GESTIONE DISPLAY RECT
            f.WriteLine("DisplayRect.Left=" + Me.m_OnScreenRectangle.Left.ToString())
            f.WriteLine("DisplayRect.Top=" + Me.m_OnScreenRectangle.Top.ToString())
            f.WriteLine("DisplayRect.Right=" + Me.m_OnScreenRectangle.Right.ToString())
            f.WriteLine("DisplayRect.Bottom=" + Me.m_OnScreenRectangle.Bottom.ToString())
        End If

        If Not m_AdditionalEsportableInfo Is Nothing Then
            ' A Collection is 1-based, so the loop runs from 1 to Count.
            For i = 1 To m_AdditionalEsportableInfo.Count
                f.WriteLine(m_AdditionalEsportableInfo.Item(i))
            Next
        End If

        If m_bExportPreviewText Then
            ' Every index below PreviewTextCount needs a key in m_strImageDescriptors. Line breaks
            ' become {CrLf} so each text stays on one line.
            For i = 0 To Me.PreviewTextCount - 1
                f.WriteLine(Me.m_strImageDescriptors(i) + "=" + Me.PreviewText(i).Replace(vbCrLf, "{CrLf}"))
            Next
        End If

        f.WriteLine()
    End Sub

    ''' <summary>
    ''' Writes only the rect edges, font and alignment, which are the keys ApplyTempLoadedParams
    ''' reads.
    ''' </summary>
    Public Overrides Sub SaveTempFile(ByRef f As TextWriter)
        f.WriteLine(Me.m_strFileSection)

        If m_bExportDisplayRect Then
            'GESTIONE DISPLAY RECT
            f.WriteLine("DisplayRect.Left=" + Me.m_OnScreenRectangle.Left.ToString())
            f.WriteLine("DisplayRect.Top=" + Me.m_OnScreenRectangle.Top.ToString())
            f.WriteLine("DisplayRect.Right=" + Me.m_OnScreenRectangle.Right.ToString())
            f.WriteLine("DisplayRect.Bottom=" + Me.m_OnScreenRectangle.Bottom.ToString())
        End If

        f.WriteLine("FontStyle=" + Me.FontStyle.ToString())
        f.WriteLine("FontStyleExt=" + "Bold=" + Me.FontStyle.Bold.ToString() + ", Italic=" + Me.FontStyle.Italic.ToString() + ", Underline=" + Me.FontStyle.Underline.ToString() + ", Strikeout=" + Me.FontStyle.Strikeout.ToString())
        f.WriteLine("TextAlign=" + Me.TextAlignment.ToString())

        f.WriteLine()
    End Sub

    ''' <summary>
    ''' Must stay below PreviewTextCount, because Draw and DrawOnBitmap index m_PreviewText with it.
    ''' </summary>
    Public Overridable Property SelectedText() As Integer
        Get
            Return m_nSelectedText
        End Get
        Set(ByVal value As Integer)
            m_nSelectedText = value
        End Set
    End Property

    Public Property RemoveAntialiasing() As Boolean
        Get
            Return m_RemoveAntialiasing
        End Get
        Set(ByVal value As Boolean)
            m_RemoveAntialiasing = value
        End Set
    End Property

    Public Property UseGradient() As Boolean
        Get
            Return m_UseGradient
        End Get
        Set(ByVal value As Boolean)
            m_UseGradient = value
        End Set
    End Property

    Public Property UseShadow() As Boolean
        Get
            Return m_UseShadow
        End Get
        Set(ByVal value As Boolean)
            m_UseShadow = value
        End Set
    End Property

    ''' <summary>
    ''' Choosing None zeroes the offsets. Choosing a direction resets ScrollingSpeed to 250 for
    ''' horizontal or 150 for vertical, so a custom speed must be set after Scrolling.
    ''' </summary>
    Public Property Scrolling() As ScrollingTypes
        Get
            Return m_Scrolling
        End Get
        Set(ByVal value As ScrollingTypes)
            m_Scrolling = value

            If value = ScrollingTypes.None Then
                m_ScrollX = 0
                m_ScrollY = 0
            ElseIf value = ScrollingTypes.Horizontal Then
                m_ScrollingSpeed = 250
            ElseIf value = ScrollingTypes.Vertical Then
                m_ScrollingSpeed = 150
            End If
        End Set
    End Property

    Public Property ScrollingSpeed() As Integer
        Get
            Return m_ScrollingSpeed
        End Get
        Set(ByVal value As Integer)
            m_ScrollingSpeed = value
        End Set
    End Property

    Public ReadOnly Property IsScrollPreviewOn() As Boolean
        Get
            Return m_IsScrollPreviewOn
        End Get
    End Property

    ''' <summary>
    ''' Offsets accumulate only while a scrolling type is set; otherwise each call puts them back to
    ''' 0. Wrapping happens later, during DrawFor43Inches.
    ''' </summary>
    Public Sub Scroll(ByVal offsetX As Single, ByVal offsetY As Single)
        If Scrolling <> ScrollingTypes.None Then
            m_ScrollX = m_ScrollX + offsetX
            m_ScrollY = m_ScrollY + offsetY
        Else
            m_ScrollX = 0
            m_ScrollY = 0
        End If
    End Sub

    Public Sub StartScrollingAnimation()
        m_IsScrollPreviewOn = True
    End Sub

    ''' <summary>
    ''' Stopping also puts the text back at its unscrolled position.
    ''' </summary>
    Public Sub StopScrollingAnimation()
        m_IsScrollPreviewOn = False

        m_ScrollX = 0
        m_ScrollY = 0
    End Sub

    ''' <summary>
    ''' Packs the colour as RGB565, with each channel scaled and rounded. R 255, G 128, B 0 give 31,
    ''' 32 and 0, so 31*2048 + 32*32 = 64512, returned as 0xFC00. The hex digits are left-padded to
    ''' four.
    ''' </summary>
    Public ReadOnly Property FontColorDesc16() As String
        Get
            Dim r As Integer = CInt(Me.FontColor.Color.R * 31 / 255)
            Dim g As Integer = CInt(Me.FontColor.Color.G * 63 / 255)
            Dim b As Integer = CInt(Me.FontColor.Color.B * 31 / 255)

            Dim sW As String

            Dim w As UInt16 = CUShort(r * 2048 + g * 32 + b)

            sW = Hex(w)
            While sW.Length < 4
                sW = sW.Insert(0, "0")
            End While

            Return "0x" & sW
        End Get
    End Property

    Public ReadOnly Property FontColorDescRGB() As String
        Get
            Return String.Format("R={0}; G={1}; B={2}", Me.FontColor.Color.R, Me.FontColor.Color.G, Me.FontColor.Color.B)
        End Get
    End Property

    ''' <summary>
    ''' Joins name, size with its lower-cased unit, and style, so a 12 point bold font reads as the
    ''' name followed by 12 point, Bold.
    ''' </summary>
    Public ReadOnly Property FontDescription() As String
        Get
            Dim sUnit As String = Me.FontStyle.Unit.ToString().ToLower()
            Dim sSize As String = String.Format("{0} {1}", Me.FontStyle.Size, sUnit)

            Dim sStyle As String = Me.FontStyle.Style.ToString()

            Return String.Format("{0}, {1}, {2}", Me.FontStyle.Name, sSize, sStyle)
        End Get
    End Property

    Public Property TextAlignment() As TextAlignments
        Get
            Return m_TextAlignment
        End Get
        Set(ByVal value As TextAlignments)
            m_TextAlignment = value
        End Set
    End Property


    ''' <summary>
    ''' ExportEfnt sets this to the .efnt name and ExportTTF to the TTF name.
    ''' </summary>
    Private m_FontFileNameExported As String = ""
    Public ReadOnly Property FontFileNameExported As String
        Get
            Return m_FontFileNameExported
        End Get
    End Property

    ''' <summary>
    ''' Draws the rulers, then paints the text at view zoom with its bottom on the bitmap's bottom
    ''' edge, with optional shadow, gradient and scrolling copies. The bitmap is then drawn into
    ''' ViewRect. Multi-line text is split into rows, each aligned on its own width.
    ''' </summary>
    Public Overrides Sub DrawFor43Inches(ByRef gr As Graphics, ByVal rotation As StandardRotations, Optional forceTranspColorToFirstPixel As Boolean = False)
        DrawMillimeteredRulers(gr, True)

        Dim clone As New Font(FontStyle.FontFamily, CSng(FontStyle.Size * GlobalData.m_ViewZoom), FontStyle.Style, FontStyle.Unit)
        Dim bitmap As Bitmap
        Dim fontAscent As Integer
        Dim fontDescent As Integer
        Dim fontEmHeight As Integer
        Dim fontBrush As Brush
        Dim fontHeight As Single
        Dim g As Graphics

        Dim totWidth As Integer = ViewWidth
        Dim totheight As Integer = ViewHeight

        If rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg Then
            totWidth = ViewHeight
            totheight = ViewWidth
        End If

        bitmap = New Bitmap(totWidth, totheight, PixelFormat.Format32bppArgb)
        g = Graphics.FromImage(bitmap)

        If m_RemoveAntialiasing Then
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.TextContrast = 0
            g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit
        End If

        g.Clear(BackColor)
        Dim textToDraw As String
        textToDraw = ""
        ' Fields are joined with nothing between them.
        If m_pTextFields Is Nothing Then
            textToDraw = m_PreviewText(SelectedText)
        Else
            Dim maxIdx As Integer = m_pTextFields.GetUpperBound(0)
            Dim textToDrawSb As New StringBuilder()
            Dim i As Integer

            For i = 0 To maxIdx
                textToDrawSb.Append(m_pTextFields(i))
            Next
            textToDraw = textToDrawSb.ToString()
        End If
        If textToDraw Is Nothing Then
            textToDraw = ""
        End If
        Dim marginX As Single = 0
        Dim marginY As Single = 0
        Dim completeTextSize As SizeF = SizeF.Empty
        ' Utilities.MeasureString also returns margins. An empty string is measured plainly and
        ' its margins stay 0.
        If textToDraw.Length > 0 Then
            completeTextSize = Utilities.Utilities.MeasureString(g, textToDraw, clone, marginX, marginY)

        Else
            completeTextSize = g.MeasureString(textToDraw, clone)
        End If
        fontEmHeight = clone.FontFamily.GetEmHeight(clone.Style)
        fontAscent = clone.FontFamily.GetCellAscent(clone.Style)
        fontDescent = clone.FontFamily.GetCellDescent(clone.Style)

        ' Line height comes from the family's design units: an ascent of 1600 plus a descent of
        ' 448 over an em of 2048, at size 16, gives 16.
        fontHeight = (fontAscent + fontDescent) * clone.Size / fontEmHeight
        ' Turns the literal four characters \r\n into a real line break, since VB strings do not
        ' treat them as escapes.
        textToDraw = textToDraw.Replace("\r\n", vbCrLf)
        Dim rowsList As New List(Of String)
        ' The split cuts at the carriage return, and the line feed left at the start of each later
        ' row is trimmed off below.
        Dim rowsArr As String() = textToDraw.Split(ControlChars.CrLf)
        Dim sizesList As New List(Of SizeF)
        Dim rowsCount As Integer = 0
        Dim maxStrLen As Single = 0
        ' With more than one row, the width becomes the widest row and completeTextSize.Height one
        ' row's height, while fontHeight becomes the whole block: three rows of 16 give 48.
        If rowsArr.Length > 1 Then
            Dim fakeMarginX As Single = 0
            Dim fakeMarginY As Single = 0
            For Each row As String In rowsArr
                rowsList.Add(row.Trim(ControlChars.Lf))
                Dim rSize As New SizeF(0, 0)
                If row.Trim(ControlChars.Lf).Length > 0 Then
                    rSize = Utilities.Utilities.MeasureString(g, row.Trim(ControlChars.Lf), clone, fakeMarginX, fakeMarginY)
                End If
                sizesList.Add(rSize)
                If sizesList(rowsCount).Width > maxStrLen Then
                    maxStrLen = sizesList(rowsCount).Width
                End If
                rowsCount += 1
            Next
            completeTextSize.Width = maxStrLen
            completeTextSize.Height = fontHeight
            fontHeight = fontHeight * rowsCount
        End If

        Dim scrollOffsetX As Single = 0
        Dim scrollOffsetY As Single = 0

        ' Scroll offsets apply only while the preview animation runs and a scrolling type is
        ' chosen.
        If Me.m_IsScrollPreviewOn AndAlso Me.m_Scrolling <> ScrollingTypes.None Then
            If Me.m_Scrolling = ScrollingTypes.Horizontal Then
                CalcScrollOffsetsX(scrollOffsetX, scrollOffsetY, totWidth, marginX, completeTextSize)
            ElseIf Me.m_Scrolling = ScrollingTypes.Vertical Then
                CalcScrollOffsetsY(scrollOffsetX, scrollOffsetY, totheight, marginY, fontHeight)
            End If
        End If

        ' The second-copy offsets default to 0. The copy is drawn when m_ScrollX2 is set during
        ' preview, or when m_ScrollY2 is set at all.
        Dim scrollOffsetX2 As Single = 0.0F
        Dim scrollOffsetY2 As Single = 0.0F

        If Not Single.IsNaN(Me.m_ScrollX2) Then
            scrollOffsetX2 = Me.m_ScrollX2
        End If

        If Not Single.IsNaN(Me.m_ScrollY2) Then
            scrollOffsetY2 = Me.m_ScrollY2
        End If
        ' NoFontFallback stops GDI+ from taking characters the chosen font lacks from another
        ' font.
        Dim sf As StringFormat = StringFormat.GenericDefault
        If GlobalData.g_DisableFontFallback Then
            sf.FormatFlags = StringFormatFlags.NoFontFallback
        End If

        ' The shadow is drawn first, in black, so the text covers it. It is offset right and down
        ' by Size*5/300, so size 30 gives 0.5 px, and its positions are rounded up to whole
        ' pixels.
        If m_UseShadow Then
            Dim shadowOffset As Single = FontStyle.Size * 5 / 300
            If m_TextAlignment = TextAlignments.Left Then
                If rowsCount < 2 Then
                    Dim x As Single = -marginX + shadowOffset
                    ' y puts the text's bottom on the bitmap's bottom, corrected by the measured
                    ' top margin.
                    Dim y As Single = totheight - fontHeight + shadowOffset - marginY
                    g.DrawString(textToDraw, clone, Brushes.Black, CSng(Math.Ceiling(x + scrollOffsetX)), CSng(Math.Ceiling(y + scrollOffsetY)), sf)

                    If (Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2))) OrElse Not Single.IsNaN(Me.m_ScrollY2) Then
                        g.DrawString(textToDraw, clone, Brushes.Black, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                    End If
                Else
                    For i As Integer = 0 To rowsCount - 1
                        Dim x As Single = -marginX + shadowOffset
                        ' Row i sits i row heights below the top of the block: with a totheight of
                        ' 100, three 16 px rows start at 52, 68 and 84 before margins.
                        Dim y As Single = totheight - fontHeight + shadowOffset + i * completeTextSize.Height - marginY
                        g.DrawString(rowsList(i), clone, Brushes.Black, CSng(Math.Ceiling(x + scrollOffsetX)), CSng(Math.Ceiling(y + scrollOffsetY)), sf)

                        ' The empty branch means the second copy is drawn when the preview has an
                        ' m_ScrollX2, and otherwise only when m_ScrollY2 is set.
                        If Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2)) Then
                        ElseIf Single.IsNaN(Me.m_ScrollY2) Then
                            Continue For
                        End If

                        g.DrawString(rowsList(i), clone, Brushes.Black, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                    Next
                End If
            ElseIf m_TextAlignment = TextAlignments.Center Then
                If rowsCount < 2 Then
                    ' Centred on the full width: a totWidth of 200 and a text width of 120 give x
                    ' 40 before the margin.
                    Dim x As Single = CSng(0.5 * (totWidth - completeTextSize.Width)) - marginX + shadowOffset
                    Dim y As Single = totheight - fontHeight + shadowOffset - marginY
                    g.DrawString(textToDraw, clone, Brushes.Black, CSng(Math.Ceiling(x + scrollOffsetX)), CSng(Math.Ceiling(y + scrollOffsetY)), sf)

                    If (Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2))) OrElse Not Single.IsNaN(Me.m_ScrollY2) Then
                        g.DrawString(textToDraw, clone, Brushes.Black, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                    End If
                Else
                    For i As Integer = 0 To rowsCount - 1
                        ' Each row is centred on its own measured width.
                        Dim x As Single = CSng(0.5 * (totWidth - sizesList(i).Width)) - marginX + shadowOffset
                        Dim y As Single = totheight - fontHeight + shadowOffset + i * completeTextSize.Height - marginY
                        g.DrawString(rowsList(i), clone, Brushes.Black, CSng(Math.Ceiling(x + scrollOffsetX)), CSng(Math.Ceiling(y + scrollOffsetY)), sf)

                        If Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2)) Then
                        ElseIf Single.IsNaN(Me.m_ScrollY2) Then
                            Continue For
                        End If

                        g.DrawString(rowsList(i), clone, Brushes.Black, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                    Next
                End If
            Else
                If rowsCount < 2 Then
                    ' Right-aligned against the bitmap's right edge.
                    Dim x As Single = (totWidth - completeTextSize.Width) - marginX + shadowOffset
                    Dim y As Single = totheight - fontHeight + shadowOffset - marginY
                    g.DrawString(textToDraw, clone, Brushes.Black, CSng(Math.Ceiling(x + scrollOffsetX)), CSng(Math.Ceiling(y + scrollOffsetY)), sf)

                    If (Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2))) OrElse Not Single.IsNaN(Me.m_ScrollY2) Then
                        g.DrawString(textToDraw, clone, Brushes.Black, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                    End If
                Else
                    For i As Integer = 0 To rowsCount - 1
                        Dim x As Single = (totWidth - sizesList(i).Width) - marginX + shadowOffset
                        Dim y As Single = totheight - fontHeight + shadowOffset + i * completeTextSize.Height - marginY
                        g.DrawString(rowsList(i), clone, Brushes.Black, CSng(Math.Ceiling(x + scrollOffsetX)), CSng(Math.Ceiling(y + scrollOffsetY)), sf)

                        If Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2)) Then
                        ElseIf Single.IsNaN(Me.m_ScrollY2) Then
                            Continue For
                        End If

                        g.DrawString(rowsList(i), clone, Brushes.Black, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                    Next
                End If
            End If
        End If

        fontBrush = FontColor
        If m_UseGradient Then
            ' The gradient runs top to bottom over the text band, from FontColor to each channel
            ' minus 204, floored at 0: (255, 200, 100) fades to (51, 0, 0).
            fontBrush = New LinearGradientBrush(New RectangleF(0, totheight - fontHeight, ViewWidth, fontHeight), FontColor.Color, Color.FromArgb(255, Math.Max(FontColor.Color.R - 204, 0), Math.Max(FontColor.Color.G - 204, 0), Math.Max(FontColor.Color.B - 204, 0)), LinearGradientMode.Vertical)
        End If

        If m_TextAlignment = TextAlignments.Left Then
            If rowsCount < 2 Then
                Dim x As Single = -marginX
                Dim y As Single = totheight - fontHeight - marginY
                ' The main text uses exact positions, without the Ceiling rounding the shadow
                ' gets.
                g.DrawString(textToDraw, clone, fontBrush, x + scrollOffsetX, y + scrollOffsetY, sf)

                If (Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2))) OrElse Not Single.IsNaN(Me.m_ScrollY2) Then
                    g.DrawString(textToDraw, clone, fontBrush, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                End If
            Else
                For i As Integer = 0 To rowsCount - 1
                    Dim x As Single = -marginX
                    Dim y As Single = totheight - fontHeight + i * completeTextSize.Height - marginY
                    g.DrawString(rowsList(i), clone, fontBrush, x + scrollOffsetX, y + scrollOffsetY, sf)

                    If Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2)) Then
                    ElseIf Single.IsNaN(Me.m_ScrollY2) Then
                        Continue For
                    End If

                    g.DrawString(rowsList(i), clone, fontBrush, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                Next
            End If
        ElseIf m_TextAlignment = TextAlignments.Center Then
            If rowsCount < 2 Then
                Dim x As Single = CSng(0.5 * (totWidth - completeTextSize.Width)) - marginX
                Dim y As Single = totheight - fontHeight - marginY
                g.DrawString(textToDraw, clone, fontBrush, x + scrollOffsetX, y + scrollOffsetY, sf)

                If (Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2))) OrElse Not Single.IsNaN(Me.m_ScrollY2) Then
                    g.DrawString(textToDraw, clone, fontBrush, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                End If
            Else
                For i As Integer = 0 To rowsCount - 1
                    Dim x As Single = CSng(0.5 * (totWidth - sizesList(i).Width)) - marginX
                    Dim y As Single = totheight - fontHeight + i * completeTextSize.Height - marginY
                    g.DrawString(rowsList(i), clone, fontBrush, x + scrollOffsetX, y + scrollOffsetY, sf)

                    If Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2)) Then
                    ElseIf Single.IsNaN(Me.m_ScrollY2) Then
                        Continue For
                    End If

                    g.DrawString(rowsList(i), clone, fontBrush, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                Next
            End If
        Else
            If rowsCount < 2 Then
                Dim x As Single = (totWidth - completeTextSize.Width) - marginX
                Dim y As Single = totheight - fontHeight - marginY
                g.DrawString(textToDraw, clone, fontBrush, x + scrollOffsetX, y + scrollOffsetY, sf)

                If (Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2))) OrElse Not Single.IsNaN(Me.m_ScrollY2) Then
                    g.DrawString(textToDraw, clone, fontBrush, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                End If
            Else
                For i As Integer = 0 To rowsCount - 1
                    Dim x As Single = (totWidth - sizesList(i).Width) - marginX
                    Dim y As Single = totheight - fontHeight + i * completeTextSize.Height - marginY
                    g.DrawString(rowsList(i), clone, fontBrush, x + scrollOffsetX, y + scrollOffsetY, sf)

                    If Me.m_IsScrollPreviewOn AndAlso (Not Single.IsNaN(Me.m_ScrollX2)) Then
                    ElseIf Single.IsNaN(Me.m_ScrollY2) Then
                        Continue For
                    End If

                    g.DrawString(rowsList(i), clone, fontBrush, x + scrollOffsetX2, y + scrollOffsetY2, sf)
                Next
            End If
        End If

        If rotation = StandardRotations._90deg Or rotation = StandardRotations._270deg Then
            bitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
        End If

        ' No transparency keying is done here, so BackColor fills the whole ViewRect.
        gr.DrawImage(bitmap, ViewRect)

        ' Only the gradient brush is created here. FontColor belongs to the rect and is not
        ' disposed.
        If m_UseGradient Then fontBrush.Dispose()
        g.Dispose()
        bitmap.Dispose()
        clone.Dispose()
    End Sub

    ''' <summary>
    ''' Wraps horizontal scrolling. Once the text has moved more than half its width past the left
    ''' edge, m_ScrollX2 places a trailing copy w plus half the text width behind it. Once the text
    ''' is fully off, the copy's offset becomes the main offset and the copy is cleared. With w 200
    ''' and width 100, left-aligned with no margin, m_ScrollX -60 puts the copy at 190.
    ''' </summary>
    Private Sub CalcScrollOffsetsX(ByRef scrollOffsetX As Single, ByRef scrollOffsetY As Single, ByVal w As Single, ByVal marginX As Single, ByVal textSize As SizeF)
        scrollOffsetX = Me.m_ScrollX
        scrollOffsetY = Me.m_ScrollY

        If m_TextAlignment = TextAlignments.Left Then
            If -marginX + scrollOffsetX < -textSize.Width Then
                ' With no pending copy, the text restarts at offset w, just past the right edge.
                scrollOffsetX = CSng(IIf(Not Single.IsNaN(Me.m_ScrollX2), Me.m_ScrollX2, w))
                Me.m_ScrollX2 = Single.NaN

                Me.m_ScrollX = scrollOffsetX
            ElseIf -marginX + scrollOffsetX < -(textSize.Width * 0.5) Then
                ' Recomputed on every call while the text is in that half-off range, so the copy
                ' keeps its distance as m_ScrollX falls.
                Me.m_ScrollX2 = (w + (0.5 * textSize.Width)) + Me.m_ScrollX
            End If
        ElseIf m_TextAlignment = TextAlignments.Center Then
            If CSng(0.5 * (w - textSize.Width)) + scrollOffsetX < -textSize.Width Then
                scrollOffsetX = CSng(IIf(Not Single.IsNaN(Me.m_ScrollX2), Me.m_ScrollX2, w))
                Me.m_ScrollX2 = Single.NaN

                Me.m_ScrollX = scrollOffsetX
            ElseIf CSng(0.5 * (w - textSize.Width)) + scrollOffsetX < -(textSize.Width * 0.5) Then
                Me.m_ScrollX2 = (w + (0.5 * textSize.Width)) + Me.m_ScrollX
            End If
        ElseIf m_TextAlignment = TextAlignments.Right Then
            If (w - textSize.Width) + marginX + scrollOffsetX < -textSize.Width Then
                scrollOffsetX = CSng(IIf(Not Single.IsNaN(Me.m_ScrollX2), Me.m_ScrollX2, w))
                Me.m_ScrollX2 = Single.NaN

                Me.m_ScrollX = scrollOffsetX
            ElseIf (w - textSize.Width) + marginX + scrollOffsetX < -(textSize.Width * 0.5) Then
                Me.m_ScrollX2 = (w + (0.5 * textSize.Width)) + Me.m_ScrollX
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wraps vertical scrolling once the whole text block is above the bitmap. With h 100, a
    ''' fontHeight of 20 and no margin, it wraps below an offset of -100 and restarts at m_ScrollY2
    ''' if set, otherwise at 20, which puts the block just under the bottom edge.
    ''' </summary>
    Private Sub CalcScrollOffsetsY(ByRef scrollOffsetX As Single, ByRef scrollOffsetY As Single, ByVal h As Single, ByVal marginY As Single, ByVal fontHeight As Single)
        scrollOffsetX = Me.m_ScrollX
        scrollOffsetY = Me.m_ScrollY

        If (h - fontHeight) + marginY + scrollOffsetY < -fontHeight Then
            scrollOffsetY = CSng(IIf(Not Single.IsNaN(Me.m_ScrollY2), Me.m_ScrollY2, fontHeight))
            Me.m_ScrollY2 = Single.NaN

            Me.m_ScrollY = scrollOffsetY
        End If
    End Sub

    ''' <summary>
    ''' Returns the text's size in pixels at view zoom, with the width capped at LimitRight -
    ''' LimitLeft and the height at LimitBottom - LimitTop. Without strCompleteText, it measures the
    ''' widest preview text or the joined fields. marginX, marginY and fontHeight are outputs.
    ''' </summary>
    Public Overridable Function GetTextMetrics43Inches(ByRef gr As Graphics, ByVal rotation As StandardRotations, Optional ByRef marginX As Single = 0, Optional ByRef marginY As Single = 0, Optional ByRef fontHeight As Single = 0, Optional ByVal strCompleteText As String = Nothing) As System.Drawing.Size
        Dim font As New Font(FontStyle.FontFamily, CSng(FontStyle.Size * GlobalData.m_ViewZoom), FontStyle.Style, FontStyle.Unit)
        Dim emHeight As Integer
        Dim ascent As Integer
        Dim descent As Integer

        If strCompleteText Is Nothing Then
            strCompleteText = ""
            marginX = 0
            marginY = 0

            If m_pTextFields Is Nothing Then
                strCompleteText = m_PreviewText(0)

                ' Picks the preview text with the greatest measured width and skips empty and
                ' Nothing entries. With a single preview text, index 0 is used without measuring.
                If m_PreviewText.Length > 1 Then
                    Dim bestSize As New SizeF(1, 1)

                    For i As Integer = 0 To m_PreviewText.GetUpperBound(0)
                        If Not m_PreviewText(i) Is Nothing AndAlso m_PreviewText(i).Length > 0 Then
                            Dim text As String = m_PreviewText(i)
                            Dim fontSize As SizeF = Utilities.Utilities.MeasureString(gr, text, font, marginX, marginY)

                            If fontSize.Width > bestSize.Width Then
                                strCompleteText = m_PreviewText(i)
                                bestSize = fontSize
                            End If
                        End If
                    Next
                End If
            Else
                Dim maxIdx As Integer = m_pTextFields.GetUpperBound(0)
                Dim textToDrawSb As New StringBuilder()
                Dim i As Integer

                For i = 0 To maxIdx
                    textToDrawSb.Append(m_pTextFields(i))
                Next

                strCompleteText = textToDrawSb.ToString()
            End If

            If strCompleteText Is Nothing Then
                strCompleteText = ""
            End If
        End If

        ' Margins are reset so they describe only the text measured next, not the last candidate.
        marginX = 0
        marginY = 0
        Dim completeTextSize As SizeF = Utilities.Utilities.MeasureString(gr, strCompleteText, font, marginX, marginY)
        emHeight = font.FontFamily.GetEmHeight(font.Style)
        ascent = font.FontFamily.GetCellAscent(font.Style)
        descent = font.FontFamily.GetCellDescent(font.Style)

        fontHeight = (ascent + descent) * font.Size / emHeight

        Dim rowsList As New List(Of String)
        Dim rowsArr As String() = strCompleteText.Split(ControlChars.CrLf)
        Dim sizesList As New List(Of SizeF)
        Dim rowsCount As Integer = 0
        Dim maxStrLen As Single = 0
        ' Rows are split and measured as in DrawFor43Inches, so both agree on width and block
        ' height.
        If rowsArr.Length > 1 Then
            Dim fakeMarginX As Single = 0
            Dim fakeMarginY As Single = 0

            For Each row As String In rowsArr
                rowsList.Add(row.Trim(ControlChars.Lf))
                Dim rSize As New SizeF(0, 0)
                If row.Trim(ControlChars.Lf).Length > 0 Then
                    rSize = Utilities.Utilities.MeasureString(gr, row.Trim(ControlChars.Lf), font, fakeMarginX, fakeMarginY)
                End If
                sizesList.Add(rSize)
                If sizesList(rowsCount).Width > maxStrLen Then
                    maxStrLen = sizesList(rowsCount).Width
                End If
                rowsCount += 1
            Next

            completeTextSize.Width = maxStrLen
            completeTextSize.Height = fontHeight
            fontHeight = fontHeight * rowsCount
        End If

        font.Dispose()

        If completeTextSize.Width > LimitRight - LimitLeft Then
            completeTextSize.Width = LimitRight - LimitLeft
        End If

        If fontHeight > LimitBottom - LimitTop Then
            fontHeight = LimitBottom - LimitTop
        End If

        ' CInt rounds half to even, so 20.5 becomes 20.
        Return New Size(CInt(completeTextSize.Width), CInt(fontHeight))
    End Function

    ''' <summary>
    ''' Measures with the text chosen by GetTextMetrics43Inches, returning only the size.
    ''' </summary>
    Public Overridable Function MeasureFor43Inches(ByRef gr As Graphics, ByVal rotation As StandardRotations) As Size
        Return Me.GetTextMetrics43Inches(gr, rotation)
    End Function
End Class
