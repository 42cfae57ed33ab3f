Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports LordaLia.Forms
Imports LordaLia.Drawing.DisplayRects.ImageDisplayRect

Namespace Utilities
  Public Module Utilities

#Region "Generic"

    Private InstalledFonts As List(Of FontObjectItem) = Nothing

    Public Structure FontObjectItem
      Public NameFromRegistry, TTfFileName, FamilyName As String

      Public Sub New(nameFromRegistry As String, ttfFileName As String, familyName As String)

        Me.NameFromRegistry = nameFromRegistry
        Me.TTfFileName = ttfFileName
        Me.FamilyName = familyName
      End Sub
    End Structure

    ' Set progress bar maximum to InstalledFontsCount when calling this function
    ' Call logger.IncrementProgress(1) in the logger for each font
    Public Function GetInstalledFonts(ByRef strFontsPath As String, logger As ITextLogger) As List(Of FontObjectItem)

      strFontsPath = Environment.GetEnvironmentVariable("windir") & "\Fonts\"

      If InstalledFonts IsNot Nothing Then Return InstalledFonts

      InstalledFonts = New List(Of FontObjectItem)

      ' Lists installed fonts that are mapped to TTF font files
      Dim WinFontsReg As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Fonts", False)

      Dim pvtfc As System.Drawing.Text.PrivateFontCollection

      Dim arrFonts As String() = WinFontsReg.GetValueNames
      Dim sFont, sFontFile As String

      pvtfc = Nothing

      For i As Integer = 0 To arrFonts.GetUpperBound(0)
        sFontFile = WinFontsReg.GetValue(arrFonts(i))

        If File.Exists(strFontsPath & sFontFile) Then
          If pvtfc IsNot Nothing Then
            If pvtfc.Families.Length > 0 Then
              pvtfc.Families(0).Dispose()
              Array.Clear(pvtfc.Families, 0, pvtfc.Families.Length)
            End If
            pvtfc.Dispose()
          End If

          pvtfc = New System.Drawing.Text.PrivateFontCollection
          Try
            pvtfc.AddFontFile(strFontsPath & sFontFile)

            ' Font family name
            sFont = pvtfc.Families(0).Name

            InstalledFonts.Add(New FontObjectItem(arrFonts(i).ToLower, sFontFile, sFont))
          Catch ex As Exception
            Continue For
          End Try

          logger.IncrementProgress(1)
        End If
      Next

      WinFontsReg.Close()
      pvtfc.Dispose()

      Return InstalledFonts
    End Function

    Public ReadOnly Property InstalledFontsCount() As Integer
      Get
        If InstalledFonts IsNot Nothing Then Return 0

        Dim WinFontsReg As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Fonts", False)

        Dim numFonts As Integer = WinFontsReg.GetValueNames.Length

        WinFontsReg.Close()

        Return numFonts
      End Get
    End Property

#End Region


#Region "Imaging"

    '*********************************************
    ' GDI+ Bitmap clipping function
    '
    Public Function ImgClip(ByRef bmpSource As Bitmap, ByRef clip As Rectangle, _
                            ByVal SrcX As Single, ByVal SrcY As Single, _
                            Optional ByVal Zoom As Double = 1, Optional ByVal IsBkColorBlack As Boolean = False) As Bitmap

      Dim bmpTmp As Bitmap = Nothing

      bmpTmp = New Bitmap(0.5 + clip.Width / Zoom, 0.5 + clip.Height / Zoom, Imaging.PixelFormat.Format32bppArgb)

      'Set resolution
      bmpTmp.SetResolution(bmpSource.HorizontalResolution, bmpSource.VerticalResolution)

      'Use a graphics context to draw the source onto the destination
      Dim g As Graphics = Graphics.FromImage(bmpTmp)

      g.Clear(Color.Transparent)

      'Anisotropic not supported
      g.InterpolationMode = InterpolationMode.HighQualityBicubic
      g.SmoothingMode = SmoothingMode.HighQuality
      g.PixelOffsetMode = PixelOffsetMode.HighQuality
      g.CompositingQuality = CompositingQuality.HighQuality

      'Draw the source onto the destination
      g.DrawImage(bmpSource, _
          New Rectangle(0, 0, clip.Width, clip.Height), _
          CInt(SrcX / Zoom), _
          CInt(SrcY / Zoom), _
          clip.Width, _
          clip.Height, _
          GraphicsUnit.Pixel)

      g.Dispose()

      Return bmpTmp
    End Function

    '*********************************************
    ' GDI+ Bitmap cropping function
    '
    Public Sub ImgClipInPlace(ByRef bmpSource As Bitmap, ByRef clip As Rectangle, _
                              ByVal SrcX As Single, ByVal SrcY As Single, _
                              Optional ByVal Zoom As Double = 1, Optional ByVal IsBkColorBlack As Boolean = False)

      Dim bmpTmp As Bitmap = Nothing

      bmpTmp = New Bitmap(0.5 + clip.Width / Zoom, 0.5 + clip.Height / Zoom, Imaging.PixelFormat.Format32bppArgb)

      'Set resolution
      bmpTmp.SetResolution(bmpSource.HorizontalResolution, bmpSource.VerticalResolution)

      'Use a graphics context to draw the source onto the destination
      Dim g As Graphics = Graphics.FromImage(bmpTmp)

      g.Clear(Color.Transparent)

      'Anisotropic not supported
      g.InterpolationMode = InterpolationMode.HighQualityBicubic
      g.SmoothingMode = SmoothingMode.HighQuality
      g.PixelOffsetMode = PixelOffsetMode.HighQuality
      g.CompositingQuality = CompositingQuality.HighQuality

      'Draw the source onto the destination
      g.DrawImage(bmpSource, _
          New Rectangle(0, 0, clip.Width, clip.Height), _
          CInt(SrcX / Zoom), _
          CInt(SrcY / Zoom), _
          clip.Width, _
          clip.Height, _
          GraphicsUnit.Pixel)

      g.Dispose()
      bmpSource.Dispose()

      bmpSource = bmpTmp
    End Sub

    Public Function CenterImage(ByRef inImg As Bitmap, ByVal wout As Integer, ByVal hout As Integer, _
                                ByRef offset_x As Single, ByRef offset_y As Single) As Bitmap
      Dim win, hin As Integer

      win = inImg.Width
      hin = inImg.Height

      offset_x = CSng((wout - win) * 0.5)
      offset_y = CSng((hout - hin) * 0.5)

      If ((win > wout) Or (hin > hout)) Then
        Dim clip As Rectangle = New Rectangle(0, 0, _
                    Math.Min(wout, win), Math.Min(hout, hin))
        Dim ClipOffset_x, ClipOffset_y As Single
        ClipOffset_x = 0.0
        ClipOffset_y = 0.0

        If win > wout Then
          ClipOffset_x = -offset_x
          offset_x = 0.0
        End If

        If hin > hout Then
          ClipOffset_y = -offset_y
          offset_y = 0.0
        End If

        Return ImgClip(inImg, clip, ClipOffset_x, ClipOffset_y)
      Else
        Return inImg
      End If
    End Function

    Public Function TrimStringBitmapWidth(ByRef inImg As Bitmap, ByVal newPixelFormat As PixelFormat, ByVal trimColor As Color, _
                                          Optional ByVal bDWordAligned As Boolean = True, Optional ByVal debugging As Boolean = False) As Integer
      Dim xmin As Integer = -1
      Dim xmax As Integer = -1
      Dim ix, iy As Integer
      Dim ctmp As Color
      Dim rTrimColor, gTrimColor, bTrimColor As Byte

      rTrimColor = trimColor.R
      gTrimColor = trimColor.G
      bTrimColor = trimColor.B

      For ix = 0 To inImg.Width - 1
        For iy = 0 To inImg.Height - 1
          ctmp = inImg.GetPixel(ix, iy)

          If ctmp.R <> rTrimColor Or ctmp.G <> gTrimColor Or ctmp.B <> bTrimColor Then
            xmin = ix - 1

            Exit For
          End If
        Next

        If xmin > -1 Then Exit For
      Next

      For ix = inImg.Width - 1 To 0 Step -1
        For iy = 0 To inImg.Height - 1
          ctmp = inImg.GetPixel(ix, iy)

          If ctmp.R <> rTrimColor Or ctmp.G <> gTrimColor Or ctmp.B <> bTrimColor Then
            xmax = ix + 1

            Exit For
          End If
        Next

        If xmax > -1 Then Exit For
      Next

      Dim newwidth, ret As Integer
      Dim outImg As Bitmap
      Dim g As Graphics

      newwidth = xmax - xmin + 1
      ret = newwidth

      If bDWordAligned Then
        If (newwidth Mod 2) <> 0 Then
          xmin = xmin - 1
          newwidth = newwidth + 1
        End If

        If (newwidth Mod 4) <> 0 Then
          newwidth = newwidth + 2
          xmin = xmin - 1
        End If
      End If

      outImg = New Bitmap(newwidth, inImg.Height, newwidth * 4, newPixelFormat, Nothing)
      g = Graphics.FromImage(outImg)
      g.Clear(trimColor)
      g.DrawImage(inImg, New Rectangle(0, 0, newwidth, inImg.Height), _
                  xmin, 0, newwidth, inImg.Height, GraphicsUnit.Pixel)

      inImg.Dispose()
      g.Dispose()
      inImg = outImg

      Return newwidth
    End Function

    Public Function TrimStringBitmapWidthDedithered(ByRef inImg As Bitmap, ByVal newPixelFormat As PixelFormat, ByVal trimColor As Color, ByVal backColor16 As UInt16, ByRef txtWidth As Single) As Integer
      Dim xmin As Integer = -1
      Dim xmax As Integer = -1
      Dim ix, iy As Integer
      Dim ctmp As Color
      Dim rTrimColor, gTrimColor, bTrimColor As Byte

      rTrimColor = trimColor.R
      gTrimColor = trimColor.G
      bTrimColor = trimColor.B

      For ix = 0 To inImg.Width - 1
        For iy = 0 To inImg.Height - 1
          ctmp = inImg.GetPixel(ix, iy)

          If ctmp.R <> rTrimColor Or ctmp.G <> gTrimColor Or ctmp.B <> bTrimColor Then
            xmin = ix - 1

            Exit For
          End If
        Next

        If xmin > -1 Then Exit For
      Next

      For ix = inImg.Width - 1 To 0 Step -1
        For iy = 0 To inImg.Height - 1
          ctmp = inImg.GetPixel(ix, iy)

          If ctmp.R <> rTrimColor Or ctmp.G <> gTrimColor Or ctmp.B <> bTrimColor Then
            xmax = ix + 1

            Exit For
          End If
        Next

        If xmax > -1 Then Exit For
      Next

      Dim newwidth, ret As Integer
      Dim outImg As Bitmap

      newwidth = xmax - xmin + 1
      ret = newwidth

      If (newwidth Mod 2) <> 0 Then
        xmin = xmin - 1
        newwidth = newwidth + 1
      End If

      If (newwidth Mod 4) <> 0 Then
        newwidth = newwidth + 2
        xmin = xmin - 1
      End If

      txtWidth = xmax - xmin

      outImg = New Bitmap(newwidth, inImg.Height, newwidth * 4, newPixelFormat, Nothing)

      Dim g As Graphics = Graphics.FromImage(outImg)
      Dim frbr, fgbr As Byte
      Dim lineBuffer() As Byte
      Dim numBytes As Integer
      Dim bmpd As Imaging.BitmapData = Nothing

      frbr = CByte(backColor16 And &HFF)
      fgbr = CByte((backColor16 And &HFF00) / &H100)

      numBytes = newwidth * inImg.Height * 2
      ReDim lineBuffer(0 To newwidth * inImg.Height * 2)

      For ic = 0 To numBytes - 2 Step 2
        lineBuffer(ic) = frbr
        lineBuffer(ic + 1) = fgbr
      Next

      bmpd = outImg.LockBits(New Rectangle(0, 0, newwidth, inImg.Height), ImageLockMode.WriteOnly, PixelFormat.Format16bppRgb565)
      Runtime.InteropServices.Marshal.Copy(lineBuffer, 0, bmpd.Scan0, numBytes)
      outImg.UnlockBits(bmpd)

      inImg.Dispose()
      g.Dispose()
      inImg = outImg

      Return newwidth
    End Function

    Public Function ColorTo16Bit(ByVal c As Color) As UInt16
      Dim b, r, g As Integer

      r = CInt(Math.Round((c.R * 31) / 255))
      g = CInt(Math.Round((c.G * 63) / 255))
      b = CInt(Math.Round((c.B * 31) / 255))

      Return CUShort(r * 2 ^ 11 + g * 2 ^ 5 + b)
    End Function

    Public Function TrimStringBitmapWidthDedithered(ByRef inImg As Bitmap, ByVal newPixelFormat As PixelFormat, ByVal backColor16 As UInt16, ByRef txtWidth As Single) As Integer
      Dim xmin As Integer = -1
      Dim xmax As Integer = -1
      Dim ix, iy As Integer
      Dim d16clr As UInt16

      d16clr = backColor16

      For ix = 0 To inImg.Width - 1
        For iy = 0 To inImg.Height - 1
          If (ColorTo16Bit(inImg.GetPixel(ix, iy)) <> d16clr) Then
            xmin = ix - 1

            Exit For
          End If
        Next

        If xmin > -1 Then Exit For
      Next

      xmax = -1

      For ix = inImg.Width - 1 To 0 Step -1
        For iy = 0 To inImg.Height - 1
          If ColorTo16Bit(inImg.GetPixel(ix, iy)) <> d16clr Then
            xmax = ix + 1

            Exit For
          End If
        Next

        If xmax > -1 Then Exit For
      Next

      Dim newwidth, ret16 As Integer
      Dim outImg16 As Bitmap

      newwidth = xmax - xmin + 1

      ret16 = newwidth

      If (newwidth Mod 2) <> 0 Then
        newwidth = newwidth + 1
      End If

      If (newwidth Mod 4) <> 0 Then
        newwidth = newwidth + 2
      End If

      txtWidth = xmax - xmin

      outImg16 = New Bitmap(newwidth, inImg.Height, newwidth * 2, newPixelFormat, Nothing)

      Clear16Bpp(outImg16, outImg16.Width, outImg16.Height, d16clr)

      Dim bdin As Imaging.BitmapData = Nothing
      Dim bdout As Imaging.BitmapData = Nothing
      Dim lineBuffer() As Byte
      Dim numBytes As Integer

      ReDim lineBuffer(0 To outImg16.Width * 2)

      Dim srcWidth As Integer = Math.Min(outImg16.Width, inImg.Width - xmin)

      numBytes = srcWidth * 2

      For iy = 0 To outImg16.Height - 1
        bdin = inImg.LockBits(New Rectangle(xmin, iy, srcWidth, 1), ImageLockMode.ReadOnly, PixelFormat.Format16bppRgb565)

        Runtime.InteropServices.Marshal.Copy(bdin.Scan0, lineBuffer, 0, numBytes)

        inImg.UnlockBits(bdin)

        bdout = outImg16.LockBits(New Rectangle(0, iy, srcWidth, 1), ImageLockMode.WriteOnly, PixelFormat.Format16bppRgb565)

        Runtime.InteropServices.Marshal.Copy(lineBuffer, 0, bdout.Scan0, numBytes)

        outImg16.UnlockBits(bdout)
      Next

      inImg.Dispose()
      inImg = outImg16

      Return newwidth
    End Function

    Public Sub Make2ColorsStringBitmap(ByRef inImg As Bitmap, _
                                       ByVal backColor As Color, ByVal foreColor As Color)

      Dim inbackAlpha, inbackRed, inbackGreen, inbackBlue As Double
      Dim inforeAlpha, inforeRed, inforeGreen, inforeBlue As Double
      Dim ctmp As Color
      Dim pixelx, pixely As Integer
      Dim pixelbackDistance, pixelforeDistance As Double
      Dim drtmp, dgtmp, dbtmp As Double
      Dim drtmp1, dgtmp1, dbtmp1 As Double
      Dim drtmp2, dgtmp2, dbtmp2 As Double

      inbackRed = backColor.R
      inbackGreen = backColor.G
      inbackBlue = backColor.B

      inforeRed = foreColor.R
      inforeGreen = foreColor.G
      inforeBlue = foreColor.B

      For pixelx = 0 To inImg.Width - 1
        For pixely = 0 To inImg.Height - 1

          'Only change non background pixels.

          ctmp = inImg.GetPixel(pixelx, pixely)

          If ctmp.R <> inbackRed Or ctmp.G <> inbackGreen _
                 Or ctmp.B <> inbackBlue Then
            drtmp2 = CDbl(ctmp.R - inbackRed) * CDbl(ctmp.R - inbackRed)
            dgtmp2 = CDbl(ctmp.G - inbackGreen) * CDbl(ctmp.G - inbackGreen)
            dbtmp2 = CDbl(ctmp.B - inbackBlue) * CDbl(ctmp.B - inbackBlue)

            pixelbackDistance = Math.Sqrt(drtmp2 + dgtmp2 + dbtmp2)

            drtmp1 = CDbl(ctmp.R - inforeRed) * CDbl(ctmp.R - inforeRed)
            dgtmp1 = CDbl(ctmp.G - inforeGreen) * CDbl(ctmp.G - inforeGreen)
            dbtmp1 = CDbl(ctmp.B - inforeBlue) * CDbl(ctmp.B - inforeBlue)
            pixelforeDistance = Math.Sqrt(drtmp1 + dgtmp1 + dbtmp1)

            If pixelbackDistance > pixelforeDistance Then
              inImg.SetPixel(pixelx, pixely, foreColor)
            Else
              inImg.SetPixel(pixelx, pixely, backColor)
            End If
          End If
        Next
      Next
    End Sub

    Public Sub ReplaceTransparentColor(ByRef bmp As Bitmap, ByVal newColor As Color)
      For py = 0 To bmp.Height - 1
        For px = 0 To bmp.Width - 1
          If bmp.GetPixel(px, py).A < 150 Then
            bmp.SetPixel(px, py, newColor)
          End If
        Next
      Next
    End Sub

    Public Sub Clear16Bpp(ByVal bmp As Bitmap, ByVal w As Integer, ByVal h As Integer, ByVal rgb565 As UInt16)
      Dim bmpd As BitmapData
      Dim backgroundBuff() As Byte
      Dim nBytes As Integer
      Dim br, bg As Byte

      br = CByte(rgb565 And &HFF)
      bg = CByte((rgb565 And &HFF00) / &H100)

      nBytes = w * h * 2

      ReDim backgroundBuff(0 To nBytes)

      For ic = 0 To nBytes - 2 Step 2
        backgroundBuff(ic) = br
        backgroundBuff(ic + 1) = bg
      Next

      bmpd = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format16bppRgb565)
      Runtime.InteropServices.Marshal.Copy(backgroundBuff, 0, bmpd.Scan0, nBytes)
      bmp.UnlockBits(bmpd)
    End Sub

#Region "Helpers"

    Public Sub RemoveAlphaShades(ByVal bmp As Bitmap)
      For nY = 0 To bmp.Height - 1
        For nX = 0 To bmp.Width - 1
          Dim cTmp As Color = bmp.GetPixel(nX, nY)

          If cTmp.A > 0 Then
            If bmp.GetPixel(nX, nY).A < 255 Then
              bmp.SetPixel(nX, nY, Color.Transparent)
            End If
          End If
        Next
      Next
    End Sub

    Public Function HasNotOpaquePixels(ByVal bmp As Bitmap) As Boolean
      For nY = 0 To bmp.Height - 1
        For nX = 0 To bmp.Width - 1
          If bmp.GetPixel(nX, nY).A < 255 Then
            Return True
          End If
        Next
      Next
      Return False
    End Function

    Public Sub ReplaceMagentaWithTransparent(ByRef bmp As Bitmap)
      For nY = 0 To bmp.Height - 1
        For nX = 0 To bmp.Width - 1
          Dim cTmp As Color = bmp.GetPixel(nX, nY)

          If cTmp.ToArgb = Color.Magenta.ToArgb Then
            bmp.SetPixel(nX, nY, Color.Transparent)
          End If
        Next
      Next
    End Sub

    Public Function AreBitmapsEqual(ByVal bmpA As Bitmap, ByVal bmpB As Bitmap) As Boolean
      If bmpA.Width <> bmpB.Width OrElse bmpA.Height <> bmpB.Height Then Return False

      For nY = 0 To bmpA.Height - 1
        For nX = 0 To bmpA.Width - 1
          If bmpA.GetPixel(nX, nY) <> bmpB.GetPixel(nX, nY) Then Return False
        Next
      Next

      Return True
    End Function

#End Region

#End Region

#Region "File system"

    Public Function CheckImageName(ByVal ImageName As String) As Boolean
      Try
        ImageName = Path.GetFileNameWithoutExtension(ImageName)

        If ImageName.Length > g_MaxImageNameLength Then Return False

        Dim charc As Integer

        For Each c As Char In ImageName
          If Not Char.IsLetterOrDigit(c) AndAlso Not g_pAllowedCharsInImageName.Contains(c) Then Return False

          charc = AscW(c)

          Dim valid As Boolean = False

          If charc >= Asc("a") And charc <= Asc("z") Then
            valid = True
          ElseIf charc >= Asc("A") And charc <= Asc("Z") Then
            valid = True
          ElseIf charc >= Asc("0") And charc <= Asc("9") Then
            valid = True
          Else
            Select Case c
              Case "."c, "-"c, "_"c
                valid = True
            End Select
          End If

          If valid = False Then Return False
        Next

        Return True

      Catch ex As Exception
        Return False
      End Try
    End Function

    Public Function CheckImagePath(ByVal ImagePath As String) As Boolean
      Try
        Dim s As String = GetFileNameFromPath(ImagePath.Replace("/"c, "\"c), "\"c)

        Return CheckImageName(s)

      Catch ex As Exception
        Return False
      End Try
    End Function

    Public Function GetFileNameFromPath(ByVal Path As String, ByVal Separator As Char) As String
      Return System.IO.Path.GetFileName(Path)
    End Function

    ' File name without the project extension
    Public Function GetProjectNameFromPath(ByVal Path As String, ByVal Separator As Char, ByVal Ext As String) As String
      Dim projectName As String = GetFileNameFromPath(Path, Separator)

      If projectName.Contains(Ext) Then
        projectName = projectName.Substring(0, projectName.Length - Ext.Length - 1)
      End If

      Return projectName
    End Function

#End Region


#Region "Project file system"

#Region "New"

    Public Function BackupProjectImage(ByVal srcImagePath As String, ByVal destImagePath As String, ByVal destImageName As String) As String
      Dim ImgName, ImagePath As String

      ImgName = destImageName

      ImagePath = $"{destImagePath}{ImgName}"

      If File.Exists(ImagePath) Then
        Dim i As Integer
        Dim srcImg, img As Bitmap

        i = 0

        srcImg = New Bitmap(srcImagePath)
        img = Nothing

        While File.Exists(ImagePath)
          If img IsNot Nothing Then img.Dispose()
          img = New Bitmap(ImagePath)

          If AreBitmapsEqual(img, srcImg) Then Exit While

          i = i + 1

          ImgName = $"{Path.GetFileNameWithoutExtension(destImageName)}{i}{Path.GetExtension(destImageName)}"
          ImagePath = $"{destImagePath}\{ImgName}"
        End While

        srcImg.Dispose()
        img.Dispose()
      End If

      Try
        File.Copy(srcImagePath, ImagePath, True)
      Catch ex As Exception
      End Try

      Return ImgName
    End Function


    ' Copies source image in project image folder
    ' Returns the corresponding project source image path
    Public Function BackupProjectImage(ByVal Source As String, ByVal ProjectFilePath As String, _
                                       ByVal tempFile As Boolean, ByVal DefaultRelPath As String, _
                                       ByVal removeDuplicateNames As Boolean) As String
      Dim fpath, projectImagesOutDir, ImageRelPath, projectName As String
      Dim _projectFilePath, ImageName As String
      Dim p, f As String

      If tempFile Then Return Source

      ImageRelPath = ""

      projectName = GetProjectNameFromPath(ProjectFilePath, "\"c, "ssd")

      '1. Set path to the project image folder

      If DefaultRelPath.EndsWith("/") Then
        DefaultRelPath = DefaultRelPath.Remove(DefaultRelPath.Length - 1, 1)
      End If

      Dim DefaultImgFolder As String = GetFileNameFromPath(DefaultRelPath, "/"c)


      ImageName = GetFileNameFromPath(Source, "/"c)

      If DefaultImgFolder <> "bmp565" Then
        ImageRelPath = "/" & projectName & "_images/" & DefaultImgFolder & "/" & ImageName
      Else
        ImageRelPath = "/" & projectName & "_images/" & ImageName
      End If

      _projectFilePath = GetFileNameFromPath(ProjectFilePath, "\"c)
      p = ProjectFilePath.Substring(0, ProjectFilePath.Length - (_projectFilePath.Length + 1))
      fpath = p & ImageRelPath.Replace("/"c, "\"c)

      '2. Create the path if needed

      f = GetFileNameFromPath(fpath, "\"c)
      projectImagesOutDir = fpath.Substring(0, fpath.Length - (f.Length + 1))

      If Directory.Exists(projectImagesOutDir) = False Then
        Directory.CreateDirectory(projectImagesOutDir)
      End If

      ' If the image doesn't exist in the project folder
      If File.Exists(fpath) = False Then
        '3. Copy source image into project images out dir if not exists

        File.Copy(Source, fpath)
      ElseIf removeDuplicateNames Then
        'Existing image name: look for an equal image or a free name
        If File.Exists(fpath) Then
          Dim i As Integer
          Dim srcImg, img As Bitmap

          i = 0

          srcImg = New Bitmap(Source)
          img = Nothing

          While File.Exists(fpath)
            If img IsNot Nothing Then img.Dispose()
            img = New Bitmap(fpath)

            If AreBitmapsEqual(img, srcImg) Then Exit While

            i = i + 1

            f = $"{Path.GetFileNameWithoutExtension(ImageName)}{i}{Path.GetExtension(ImageName)}"
            fpath = $"{projectImagesOutDir}\{f}"
          End While

          srcImg.Dispose()
          img.Dispose()

          If fpath.Replace("/"c, "\"c) <> Source.Replace("/"c, "\"c) Then
            File.Copy(Source, fpath, True)
          End If

          'Update

          If DefaultImgFolder <> "bmp565" Then
            ImageRelPath = "/" & projectName & "_images/" & DefaultImgFolder & "/" & f
          Else
            ImageRelPath = "/" & projectName & "_images/" & f
          End If
        End If
      End If

      Return ImageRelPath
    End Function

#End Region

#End Region

#Region "Bitmaps I/O"

    ' Load image and copy source image related to current project
    ' into current project folder
    ' Returns absolute image path
    Public Function LoadProjectImage(ByVal RelativeImgPath As String, ByVal ProjectFilePath As String, _
                                     ByVal AppImagePath As String, _
                              ByVal tempFile As Boolean, ByVal rectWidth As Integer, _
                              ByVal rectHeight As Integer) As String

      If tempFile Or RelativeImgPath(1) = ":"c Then
        ' Backward compatibility
        If My.Computer.FileSystem.FileExists(RelativeImgPath) Then Return RelativeImgPath

        MessageBox.Show("Missing image file: " & RelativeImgPath, g_AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return ""
      End If

      Dim projectName, pDestImgFolder As String
      Dim isSrcImgFolder, isDefaultImgFolder As Boolean

      projectName = Path.GetFileNameWithoutExtension(ProjectFilePath)
      pDestImgFolder = projectName & "_images"

      Dim pIntDestImgFolder As String
      pIntDestImgFolder = If(projectName.Length >= 3, projectName.Substring(0, projectName.Length - 3), projectName) & "_images"

      isSrcImgFolder = False
      isDefaultImgFolder = False
      Dim t As String
      Dim i As Integer

      t = "/sys/"

      For i = 1 To 10
        If Not RelativeImgPath.Contains(t) Then
          t = $"/sys{i}/"
        Else
          Exit For
        End If
      Next

      If i > 10 Then
        t = "/srcimg/"

        For i = 1 To 9
          If Not RelativeImgPath.Contains(t) Then
            t = $"/srcimg{i}/"
          Else
            Exit For
          End If
        Next
      End If

      Dim fpath As String
      Dim pImg As String
      Dim ImageName As String = ""
      Dim idx As Integer

      If RelativeImgPath.Contains(pDestImgFolder) Then
        ' {Project_images}
        ImageName = RelativeImgPath.Substring(pDestImgFolder.Length + 2, RelativeImgPath.Length - pDestImgFolder.Length - 2)
      ElseIf RelativeImgPath.Contains(pIntDestImgFolder) Then
        ImageName = RelativeImgPath.Substring(pIntDestImgFolder.Length + 2, RelativeImgPath.Length - pIntDestImgFolder.Length - 2)
      Else
        If RelativeImgPath.Contains(t & "bmp565/") Then
          isSrcImgFolder = True
          pDestImgFolder = t.TrimStart("/"c) & "bmp565"
          ImageName = RelativeImgPath.Substring(pDestImgFolder.Length + 2, RelativeImgPath.Length - pDestImgFolder.Length - 2)

          idx = ImageName.IndexOf("__[ORIGINAL]__", 0)

          If idx >= 0 Then
            ImageName = ImageName.Substring(0, idx) & Path.GetExtension(ImageName)
          End If
        ElseIf RelativeImgPath.Contains(t) Then
          isSrcImgFolder = True
          pDestImgFolder = t.Trim("/"c)
          ImageName = RelativeImgPath.Substring(pDestImgFolder.Length + 2, RelativeImgPath.Length - pDestImgFolder.Length - 2)

          If ImageName.StartsWith("srcimg/") Then
            isDefaultImgFolder = True
            ImageName = ImageName.Substring(7)
          ElseIf RelativeImgPath.StartsWith("/srcimg") Then
            isDefaultImgFolder = True
            isSrcImgFolder = False
          End If
        End If
      End If

      Dim projectDir As String = ProjectFilePath.Substring(0, ProjectFilePath.Length - GetFileNameFromPath(ProjectFilePath, "\"c).Length - 1)

      pImg = AppImagePath & ImageName
      fpath = projectDir & RelativeImgPath.Replace("/"c, "\"c)

      If Not IsPathInsideFolder(fpath, projectDir) OrElse Not IsPathInsideFolder(pImg, AppImagePath) Then
        MessageBox.Show(Strings("INVALIDPRJ"), g_AppTitle)

        Return ""
      End If

      ' Project project path image must exist
      If My.Computer.FileSystem.FileExists(fpath) = False Then
        MessageBox.Show("Missing image file: " & fpath, g_AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Return ""
      End If

      If isSrcImgFolder AndAlso (UnrotationForImportedImages <> StandardRotations._0deg Or _
         Not Double.IsNaN(UnscalingForImportedImages_X) Or Not Double.IsNaN(UnscalingForImportedImages_Y)) Then

        Dim FmtTmp As BitmapFormat = BitmapFormat.Other
        Dim img As Bitmap = LoadImageFromFile(fpath, FmtTmp)

        If img Is Nothing Then
          MessageBox.Show("Invalid image file: " & fpath, g_AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)

          Return ""
        End If

        ' Force unrotation
        If UnrotationForImportedImages <> StandardRotations._0deg Then
          If UnrotationForImportedImages = StandardRotations._90deg Then
            img.RotateFlip(RotateFlipType.Rotate270FlipNone)
          ElseIf UnrotationForImportedImages = StandardRotations._180deg Then
            img.RotateFlip(RotateFlipType.Rotate180FlipNone)
          ElseIf UnrotationForImportedImages = StandardRotations._270deg Then
            img.RotateFlip(RotateFlipType.Rotate90FlipNone)
          End If
        End If

        ' Force unscale
        If Not isDefaultImgFolder AndAlso (Not Double.IsNaN(UnscalingForImportedImages_X) Or Not Double.IsNaN(UnscalingForImportedImages_Y)) Then
          Dim unsc_x As Double = CDbl(IIf(Not Double.IsNaN(UnscalingForImportedImages_X), (1 / UnscalingForImportedImages_X), Double.NaN))
          Dim unsc_y As Double = CDbl(IIf(Not Double.IsNaN(UnscalingForImportedImages_Y), (1 / UnscalingForImportedImages_Y), Double.NaN))

          ' Scale image
          Dim unscaledImg As Bitmap = img
          img = New Bitmap(unscaledImg, rectWidth, rectHeight)
          unscaledImg.Dispose()
        End If

        ' Save unrotated and unscaled image

        If FmtTmp = BitmapFormat.Png Then
          img.Save(pImg, Imaging.ImageFormat.Png)
          img.Dispose()
        ElseIf FmtTmp <> BitmapFormat.Bmp32bpp Then
          Dim img24 As New Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb)
          Dim g As Graphics = Graphics.FromImage(img24)

          ' Copies to a 24bpp bitmap
          g.DrawImage(img, 0, 0)
          g.Dispose()

          img.Dispose()

          Dim jgpEncoder As Imaging.ImageCodecInfo = getEncoderInfo("image/bmp")
          Dim jgpEncoderParameters As Imaging.EncoderParameters = New Imaging.EncoderParameters(2)

          ' Creates to a 24bpp bitmap
          jgpEncoderParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.ColorDepth, 24L)
          jgpEncoderParameters.Param(1) = New Imaging.EncoderParameter(Imaging.Encoder.Compression, 0L)
          ' Save the bitmap as an uncompressed 24bpp bmp file
          img24.Save(pImg, jgpEncoder, jgpEncoderParameters)
          img24.Dispose()
        Else
          Save32BitsBitmap(img, pImg)
          img.Dispose()
        End If
      Else
        ' Copy source image file to project image folder
        My.Computer.FileSystem.CopyFile(fpath, pImg, True)
      End If

      Return pImg
    End Function

    Private Function IsPathInsideFolder(ByVal fullPath As String, ByVal baseFolder As String) As Boolean
      Dim basePath As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))

      If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
        basePath &= System.IO.Path.DirectorySeparatorChar
      End If

      Return System.IO.Path.GetFullPath(fullPath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

#Region "Load image file from str path"

    Public Function LoadImageFromFile(ByVal path As String, ByRef srcBitmapFormat As BitmapFormat) As Bitmap
      Dim img As Bitmap = Nothing

      If path.ToLower.EndsWith(".bmp") Then
        ' Avoid gdi+ bitmap "Invalid parameter used" being thrown when loading bitmaps
        ' with non standard format
        Try
          Dim BmpFmt As BitmapFormat = BitmapFormat.Other

          img = LoadBitmapFromBmpFile(path, BmpFmt)

          srcBitmapFormat = BmpFmt
        Catch ex As Exception
        End Try
      Else
        Try
          Dim tmp As Bitmap

          tmp = CType(System.Drawing.Image.FromFile(path), Bitmap)

          img = New Bitmap(tmp)

          tmp.Dispose()

          If path.ToLower.EndsWith(".png") Then
            srcBitmapFormat = Drawing.DisplayRects.ImageDisplayRect.BitmapFormat.Png
          ElseIf path.ToLower.EndsWith(".jpg") OrElse path.ToLower.EndsWith(".jpeg") Then
            srcBitmapFormat = Drawing.DisplayRects.ImageDisplayRect.BitmapFormat.Jpg
          Else
            srcBitmapFormat = BitmapFormat.Other
          End If
        Catch ex As Exception
        End Try
      End If

      Return img
    End Function

    Public Function HasLoggedUserModifyAccess(ByVal path As String) As Boolean
      Dim canModify As Boolean = False
      Dim currentUser As WindowsIdentity = WindowsIdentity.GetCurrent
      Dim principal As WindowsPrincipal = New WindowsPrincipal(currentUser)
      Dim fsecurity As FileSecurity = System.IO.File.GetAccessControl(path, AccessControlSections.Access)

      ' NTAccount | SecurityIdentifier
      Dim acl As AuthorizationRuleCollection = fsecurity.GetAccessRules(True, True, GetType(NTAccount))

      For Each ar As FileSystemAccessRule In acl
        If ar.AccessControlType = AccessControlType.Allow AndAlso _
            principal.IsInRole(ar.IdentityReference.Value) AndAlso _
           (ar.FileSystemRights And FileSystemRights.Modify) = FileSystemRights.Modify Then

          canModify = True

          Exit For
        End If
      Next

      Return canModify
    End Function

    Private Function LoadBitmapFromBmpFile(ByVal path As String, ByRef srcBmpFormat As BitmapFormat) As Bitmap
      Dim bmpData As Imaging.BitmapData
      Dim bmpInfoHeader As BITMAPINFOHEADER
      Dim bmp As Bitmap = Nothing

      Dim bmpFileHdr As New BITMAPFILEHEADER
      Dim f As FileStream
      Dim sTemp As String = Nothing
      Dim tmpbmp As Bitmap

      If Not HasLoggedUserModifyAccess(path) Then
        sTemp = $"{StartupDirImgPath}\{DateTime.Now.Ticks}{IO.Path.GetFileName(path)}"

        File.Copy(path, sTemp)

        path = sTemp
      End If

      f = New FileStream(path, FileMode.Open)

      Try
        Dim tmpb() As Byte
        Dim pxdepth, bmpOffset, szbuf As Integer
        Dim pxFmt As PixelFormat

        tmpb = New Byte(Len(bmpFileHdr)) {}
        f.Read(tmpb, 0, Len(bmpFileHdr))
        bmpFileHdr.FromByteArray(tmpb)

        tmpb = New Byte(Len(bmpInfoHeader)) {}
        f.Read(tmpb, 0, Len(bmpInfoHeader))
        bmpInfoHeader.FromByteArray(tmpb)

        bmpOffset = bmpFileHdr.bfOffBits - (Len(bmpFileHdr) + Len(bmpInfoHeader))

        If bmpOffset > 0 Then
          tmpb = New Byte(bmpOffset) {}
          f.Read(tmpb, 0, bmpOffset)
        End If

        If bmpInfoHeader.biBitCount = 8 Then
          f.Close()
          tmpbmp = CType(System.Drawing.Image.FromFile(path), Bitmap)
          bmp = New Bitmap(tmpbmp)
          tmpbmp.Dispose()

          Return bmp
        Else
          pxdepth = bmpInfoHeader.biWidth * bmpInfoHeader.biHeight * CInt(bmpInfoHeader.biBitCount / 8)
          szbuf = CInt(f.Length - f.Position)

          If szbuf <> pxdepth Then
            szbuf = szbuf - (szbuf - pxdepth) Mod bmpInfoHeader.biHeight
          End If

          tmpb = New Byte(szbuf - 1) {}
          f.Read(tmpb, 0, szbuf)
          f.Close()

          srcBmpFormat = BitmapFormat.BmpNot32bpp

          Select Case bmpInfoHeader.biBitCount
            Case 1
              pxFmt = PixelFormat.Format1bppIndexed
            Case 4
              pxFmt = PixelFormat.Format4bppIndexed
            Case 8
              pxFmt = PixelFormat.Format8bppIndexed
            Case 16
              If bmpOffset = 0 Then
                pxFmt = PixelFormat.Format16bppRgb555
              ElseIf bmpOffset = 12 Then
                pxFmt = PixelFormat.Format16bppRgb565
              ElseIf bmpOffset = 16 Then
                pxFmt = PixelFormat.Format16bppRgb565
              Else
                pxFmt = PixelFormat.Format16bppRgb555
              End If
            Case 24
              pxFmt = PixelFormat.Format24bppRgb
            Case 32
              pxFmt = PixelFormat.Format32bppArgb
              srcBmpFormat = BitmapFormat.Bmp32bpp
            Case 48
              pxFmt = PixelFormat.Format48bppRgb
            Case 64
              pxFmt = PixelFormat.Format64bppArgb
            Case Else
              pxFmt = PixelFormat.Undefined
          End Select

          bmp = New Bitmap(bmpInfoHeader.biWidth, bmpInfoHeader.biHeight, PixelFormat.Format32bppArgb)

          bmpData = bmp.LockBits(New Rectangle(0, 0, bmpInfoHeader.biWidth, bmpInfoHeader.biHeight), _
                                 ImageLockMode.WriteOnly, pxFmt)

          Runtime.InteropServices.Marshal.Copy(tmpb, 0, bmpData.Scan0, szbuf)
          bmp.UnlockBits(bmpData)
          bmp.RotateFlip(RotateFlipType.Rotate180FlipX)
        End If
      Finally
        If f IsNot Nothing Then f.Dispose()
        If sTemp IsNot Nothing Then File.Delete(sTemp)
      End Try

      Return bmp
    End Function

#End Region

#Region "Save 32bpp bitmap"

    Public Sub Save32BitsBitmap(ByVal bmp As Bitmap, ByVal path As String)
      Dim bmpFileHdr As New BITMAPFILEHEADER
      Dim bmpInfoHeader As BITMAPINFOHEADER
      Dim bmpData As Imaging.BitmapData
      Dim szBMPFileHdr As Integer = Len(bmpFileHdr) + Len(bmpInfoHeader)
      Dim loadbuffer() As Byte
      Dim szImg As Integer = bmp.Width * bmp.Height * 4

      Using f As New FileStream(path, FileMode.Create)
        bmpFileHdr.bfOffBits = szBMPFileHdr
        bmpFileHdr.bfReserved1 = 0
        bmpFileHdr.bfReserved2 = 0
        bmpFileHdr.bfSize = szImg + szBMPFileHdr
        bmpFileHdr.bfType = &H4D42

        f.Write(bmpFileHdr.GetBytes, 0, Len(bmpFileHdr))

        bmpInfoHeader.biBitCount = 32
        bmpInfoHeader.biClrImportant = 0
        bmpInfoHeader.biClrUsed = 0
        bmpInfoHeader.biCompression = 0
        bmpInfoHeader.biHeight = bmp.Height
        bmpInfoHeader.biPlanes = 1
        bmpInfoHeader.biSize = Len(bmpInfoHeader)
        bmpInfoHeader.biSizeImage = szImg
        bmpInfoHeader.biWidth = bmp.Width
        bmpInfoHeader.biXPelsPerMeter = 0
        bmpInfoHeader.biYPelsPerMeter = 0

        f.Write(bmpInfoHeader.GetBytes, 0, Len(bmpInfoHeader))

        bmp.RotateFlip(RotateFlipType.Rotate180FlipX)
        bmpData = bmp.LockBits(New Rectangle(0, 0, bmpInfoHeader.biWidth, bmpInfoHeader.biHeight), _
                               ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

        ReDim loadbuffer(0 To bmpInfoHeader.biSizeImage - 1)

        Runtime.InteropServices.Marshal.Copy(bmpData.Scan0, loadbuffer, 0, bmpInfoHeader.biSizeImage)
        bmp.UnlockBits(bmpData)

        f.Write(loadbuffer, 0, bmpInfoHeader.biSizeImage)
        f.Close()
      End Using
    End Sub

    Private Function getEncoderInfo(ByVal mimeType As String) As Imaging.ImageCodecInfo
      ' Get image codecs for all image formats
      Dim codecs As Imaging.ImageCodecInfo() = Imaging.ImageCodecInfo.GetImageEncoders()

      ' Find the correct image codec
      For i As Integer = 0 To codecs.Length - 1
        If codecs(i).MimeType = mimeType Then
          Return codecs(i)
        End If
      Next i

      Return Nothing
    End Function

#End Region

#End Region

#Region "Project statements"

    ''' <summary>
    ''' Reads the specified section of the specified file
    ''' </summary>
    ''' <param name="f">File to be read</param>
    ''' <param name="section">Section name</param>
    ''' <param name="numPars">Number of file lines to be read</param>
    ''' <returns>An array containing lines values</returns>
    ''' <remarks></remarks>
    Public Function ReadProjectFileSection(ByRef f As System.IO.TextReader, ByVal section As String, ByVal numPars As Integer) As String()
      Dim sec As String = ""

      While sec <> section
        sec = f.ReadLine

        If sec Is Nothing Then Return Nothing
      End While

      ' Reads the section content
      Dim Pars(numPars - 1) As String

      For i = 0 To numPars - 1
        Pars(i) = f.ReadLine
      Next

      Return Pars
    End Function

    ''' <summary>
    ''' Reads the specified section of the specified file
    ''' </summary>
    ''' <param name="f">File to be read</param>
    ''' <param name="section">Section name</param>
    ''' <returns>A string list containing the section parameters</returns>
    ''' <remarks></remarks>
    Public Function ReadProjectFileSection(ByRef f As System.IO.TextReader, ByVal section As String) As System.Collections.Specialized.NameValueCollection
      Dim sec As String = ""

      While sec <> section
        sec = f.ReadLine

        If sec Is Nothing Then Return Nothing
      End While

      Dim res As New System.Collections.Specialized.NameValueCollection
      Dim params() As String
      Dim s, x As String, ind As Integer

      ' Reads the section content
      sec = f.ReadLine

      While sec <> ""
        If sec.Contains("FontStyle") = False Then
          params = sec.Split("="c)

          If params.GetUpperBound(0) = 1 Then
            res.Add(params(0), params(1))
          Else
            MessageBox.Show(Strings("INVALIDPRJ"), g_AppTitle)
          End If
        ElseIf sec.Contains("FontStyleExt") Then
          s = "FontStyleExt="

          If Not sec.Contains(s) Then
            MessageBox.Show(Strings("INVALIDPRJ"), g_AppTitle)
          End If

          ' Font object name not stored in result collection
          sec = sec.Substring(s.Length)

          res.Add("FontStyleExt", sec)
        Else
          s = "FontStyle=[Font: "

          If Not sec.Contains(s) Then
            MessageBox.Show(Strings("INVALIDPRJ"), g_AppTitle)
          End If

          ' Font object name not stored in result collection
          sec = sec.Substring(s.Length)
          sec = sec.TrimEnd({"]"c})
          x = "FontStyle"

          Dim idxs As Integer = sec.IndexOf("Size=") + "Size=".Length
          Dim idxc As Integer = sec.IndexOf(",", idxs + 1)

          ind = sec.IndexOf(",", idxc + 1)

          ind = ind - idxc

          If ind < 4 Then
            sec = sec.Substring(0, idxc) & "." & sec.Substring(idxc + 1)
          End If

          res.Add(x, sec)
        End If

        sec = f.ReadLine
      End While

      Return res
    End Function

    Public Function ReadProjectFileSection(ByVal fileContent As StringBuilder, ByVal section As String) As System.Collections.Specialized.NameValueCollection
      Dim res As New System.Collections.Specialized.NameValueCollection

      Using strReader As New StringReader(fileContent.ToString)
        Dim sec As String = ""

        While sec <> section
          sec = strReader.ReadLine

          If sec Is Nothing Then Return Nothing
        End While

        Dim params() As String
        Dim s, x As String, ind As Integer

        ' Reads the section content
        sec = strReader.ReadLine

        While sec <> ""
          If sec.Contains("FontStyle") = False Then
            params = sec.Split("="c)

            If params.GetUpperBound(0) = 1 Then
              res.Add(params(0), params(1))
            ElseIf params.Length > 2 Then
              'Case of '=' char in key/name value
              ind = sec.IndexOf("="c, 0)
              res.Add(sec.Substring(0, ind), sec.Substring(ind + 1, sec.Length - ind - 1))
            Else
              MessageBox.Show(Strings("INVALIDPRJ"), g_AppTitle)
            End If
          ElseIf sec.Contains("FontStyleExt") Then
            s = "FontStyleExt="

            If Not sec.Contains(s) Then
              MessageBox.Show(Strings("INVALIDPRJ"), g_AppTitle)
            End If

            ' Font object name not stored in result collection
            sec = sec.Substring(s.Length)

            res.Add("FontStyleExt", sec)
          Else
            s = "FontStyle=[Font: "

            If Not sec.Contains(s) Then
              MessageBox.Show(Strings("INVALIDPRJ"), g_AppTitle)
            End If

            ' Font object name not stored in result collection
            sec = sec.Substring(s.Length)
            sec = sec.TrimEnd({"]"c})
            x = "FontStyle"

            Dim idxs As Integer = sec.IndexOf("Size=") + "Size=".Length
            Dim idxc As Integer = sec.IndexOf(",", idxs + 1)

            ind = sec.IndexOf(",", idxc + 1)

            ind = ind - idxc

            If ind < 4 Then
              sec = sec.Substring(0, idxc) & "." & sec.Substring(idxc + 1)
            End If

            res.Add(x, sec)
          End If

          sec = strReader.ReadLine
        End While
      End Using

      Return res
    End Function

    ''' <summary>
    ''' Measures the tight box of the drawn text, without the padding that Graphics.MeasureString adds
    ''' </summary>
    ''' <param name="marginX">Receives the horizontal offset of that box from the DrawString origin</param>
    ''' <param name="marginY">Receives the vertical offset of that box from the DrawString origin</param>
    ''' <returns>The size of the box</returns>
    ''' <remarks>Callers draw at -marginX, -marginY to put the text at the top left of their rect</remarks>
    Public Function MeasureString(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByRef marginX As Single, ByRef marginY As Single) As SizeF
      Using sf As StringFormat = CType(StringFormat.GenericDefault.Clone(), StringFormat)
        If GlobalData.g_DisableFontFallback Then
          sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoFontFallback
        End If
        sf.SetMeasurableCharacterRanges(New CharacterRange() {New CharacterRange(0, text.Length)})
        Dim regions As Region() = g.MeasureCharacterRanges(text, font, New RectangleF(0, 0, 100000, 100000), sf)
        Dim r As RectangleF = regions(0).GetBounds(g)
        regions(0).Dispose()
        marginX = r.Left
        marginY = r.Top
        Return r.Size
      End Using
    End Function

    ''' <summary>
    ''' Make a new font object
    ''' </summary>
    ''' <param name="strFontStyle">Base font object converted to string</param>
    ''' <param name="strFontStyleExt">Extra font attributes from base font object converted to string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeFont(ByVal strFontStyle As String, ByVal strFontStyleExt As String) As Font
      Dim fontName As String = "Impact"
      Dim fontSize As Single = 10
      Dim fntStyle As FontStyle
      Dim fontUnits As GraphicsUnit = GraphicsUnit.Point
      Dim fontGdiCharSet As Byte = 1

      'https://msdn.microsoft.com/en-us/library/z5z9kes2(v=vs.110).aspx
      'Strikeout
      'Indicates that the text is displayed with a line striking through it.

      'Underline
      'Indicates that the text is underlined.

      'Bold
      'Indicates that the text is bold.

      'Italic
      'Indicates that the text is italic.

      'Regular
      'Indicates normal text.

      Dim strArr() As String

      strArr = strFontStyle.Split(CChar(","))

      Dim x(), y(), z() As String
      Dim ch As String

      For i As Integer = 0 To strArr.GetUpperBound(0)
        x = strArr(i).Split(CChar("="))

        ch = x(0).Trim(CChar(" "))

        If ch = "Name" Then
          fontName = x(1)
        ElseIf ch = "Size" Then
          y = x(1).Split(CChar("."))

          If y.Length = 1 Then
            fontSize = CSng(x(1))
          ElseIf y.Length = 2 Then
            Dim prec As Single = 0.1

            If y(1).Length = 2 Then
              prec = 0.01
            ElseIf y(1).Length = 3 Then
              prec = 0.001
            End If

            fontSize = CSng(y(0)) + CSng(y(1)) * prec
          Else
            Throw New Exception("Invalid project file")
          End If
        ElseIf ch = "Units" Then
          fontUnits = CType(CInt(x(1)), GraphicsUnit)
        ElseIf ch = "GdiCharSet" Then
          fontGdiCharSet = CByte(x(1))
        ElseIf ch = "GdiVerticalFont" Then
        End If
      Next

      fntStyle = FontStyle.Regular

      If strFontStyleExt IsNot Nothing Then
        strArr = strFontStyleExt.Split(CChar(","))

        For i As Integer = 0 To strArr.GetUpperBound(0)
          z = strArr(i).Split(CChar("="))

          ch = z(0).Trim(CChar(" "))

          If ch = "Bold" Then
            If z(1) = "True" Then fntStyle = fntStyle Or FontStyle.Bold
          ElseIf ch = "Italic" Then
            If z(1) = "True" Then fntStyle = fntStyle Or FontStyle.Italic
          ElseIf ch = "Underline" Then
            If z(1) = "True" Then fntStyle = fntStyle Or FontStyle.Underline
          ElseIf ch = "Strikeout" Then
            If z(1) = "True" Then fntStyle = fntStyle Or FontStyle.Strikeout
          End If
        Next
      End If

      Return New System.Drawing.Font(fontName, fontSize, fntStyle, fontUnits, fontGdiCharSet)
    End Function

#End Region

  End Module
End Namespace
