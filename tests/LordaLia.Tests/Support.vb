Imports System.Drawing.Imaging

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test doubles and helpers: the library keeps its settings and rect registries in shared state,
''' so every test starts with Init.
''' </summary>
Friend Module Helpers
    ''' <summary>
    ''' One folder per run, made unique by a GUID. The trailing slash lets file names be appended
    ''' directly.
    ''' </summary>
    Friend ReadOnly TmpDir As String = Path.Combine(Path.GetTempPath(), "lordalia-tests-" & Guid.NewGuid().ToString("N")) & "/"

    ''' <summary>
    ''' Set by Init and copied into Limits by the ImgRect and TxtRect constructors, so a field takes
    ''' the screen size of the latest Init.
    ''' </summary>
    Friend ScreenArea As Rectangle

    ''' <summary>
    ''' Resets the shared library state to a resX x resY display with zoom 1, no rotation and rulers
    ''' off. Settings that one test changes, such as zoom 2 or a turned display, therefore do not
    ''' reach the next.
    ''' </summary>
    Friend Sub Init(Optional resX As Integer = 200, Optional resY As Integer = 100)
        ScreenArea = New Rectangle(0, 0, resX, resY)
        Directory.CreateDirectory(TmpDir)
        ' Image names are checked with Windows separators, so images are set by bare name from here.
        Directory.SetCurrentDirectory(TmpDir)
        ' The 8, 8 pair is what gives the 8 px minimum seen in CheckHeight, as the 8, 4 pair in
        ' InitializeLibrary's own test gives 8 x 4. The same folder is passed for both path
        ' arguments.
        Initialization.InitializeLibrary(resX, resY, 8, 8, "Test", TmpDir, TmpDir, New Dictionary(Of String, String), 10, "_-.", False, 0.2, 0.2)
        Initialization.SetZoom(1)
        Initialization.EffectiveDisplayRotation = StandardRotations._0deg
        Initialization.EnableMillimiteredRulers = False
    End Sub

    ''' <summary>The bounding box of the pixels that differ from the background colour.</summary>
    Friend Function Ink(bmp As Bitmap, bg As Color) As Rectangle
        ' l and t start past the far edges and r and b at -1, so the first differing pixel sets
        ' all four.
        Dim l = bmp.Width, t = bmp.Height, r = -1, b = -1
        For y = 0 To bmp.Height - 1
            For x = 0 To bmp.Width - 1
                If bmp.GetPixel(x, y).ToArgb() <> bg.ToArgb() Then l = Math.Min(l, x) : t = Math.Min(t, y) : r = Math.Max(r, x) : b = Math.Max(b, y)
            Next
        Next
        ' r and b are the last differing pixel indices, so one is added: pixels 20 to 39 give
        ' width 20. When no pixel differs, r stays -1 and Rectangle.Empty is returned.
        Return If(r < 0, Rectangle.Empty, Rectangle.FromLTRB(l, t, r + 1, b + 1))
    End Function

    ''' <summary>
    ''' Returns a white 32 bpp ARGB canvas and hands its Graphics back through g so the caller can
    ''' draw on it.
    ''' </summary>
    Friend Function Canvas(w As Integer, h As Integer, ByRef g As Graphics) As Bitmap
        Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        g = Graphics.FromImage(bmp)
        g.Clear(Color.White)
        Return bmp
    End Function

    ''' <summary>
    ''' Writes a w x h PNG filled with c into TmpDir and returns only the bare name, which resolves
    ''' because Init made TmpDir the current folder.
    ''' </summary>
    Friend Function SolidPng(name As String, w As Integer, h As Integer, c As Color) As String
        Using bmp As New Bitmap(w, h)
            Using g = Graphics.FromImage(bmp)
                g.Clear(c)
            End Using
            bmp.Save(TmpDir & name, ImageFormat.Png)
        End Using
        Return name
    End Function

    ''' <summary>
    ''' Finds a non-public instance method by name alone and calls it. This lets protected handlers
    ''' such as OnDrawItem or OnMouseMove run without real window messages.
    ''' </summary>
    Friend Function CallProtected(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, args)
    End Function
End Module

Friend Class RecLogger
    Implements ITextLogger
    ''' <summary>
    ''' Lines holds every logged text and Progress the sum of increments. Init, EndLog and Clr do
    ''' nothing, and the Log overload taking progress ignores p and fin.
    ''' </summary>
    Public Lines As New List(Of String), Progress As Integer
    Public Sub Init(n As Integer) Implements ITextLogger.Init
    End Sub
    Public Sub IncrementProgress(Optional inc As Integer = 1) Implements ITextLogger.IncrementProgress
        Progress += inc
    End Sub
    Public Sub Log(text As String, p As Integer, Optional fin As Boolean = False) Implements ITextLogger.Log
        Lines.Add(text)
    End Sub
    Public Sub Log(text As String) Implements ITextLogger.Log
        Lines.Add(text)
    End Sub
    Public Sub EndLog() Implements ITextLogger.EndLog
    End Sub
    Public Sub Clr() Implements ITextLogger.Clr
    End Sub
End Class

''' <summary>An image field with "Img0", "Img1"... keys, as the program's image fields are set up.</summary>
Friend Class ImgRect
    Inherits ImageDisplayRect

    ''' <summary>
    ''' Passes whether a screen name was given as the third base argument. The keys set next are the
    ''' ones the saved text is checked for, such as Img1 under [RGB565.Logo] with the /sys/ folder.
    ''' </summary>
    Public Sub New(rect As Rectangle, Optional overlap As Boolean = False, Optional item As DisplayItem = DisplayItem.CELogo, Optional screen As String = Nothing)
        MyBase.New(overlap, screen, screen IsNot Nothing)
        m_ItemName = item
        m_strFileSection = "[RGB565.Logo]"
        m_strImageDescriptorPrefix = "Img"
        m_strMinIdxDescriptor = "MinIdx"
        m_strMaxIdxDescriptor = "MaxIdx"
        m_strDefaultRelImagePath = "/sys/"
        m_bExportUsed = True : m_bExportDisplayRect = True : m_bExportIdxs = True : m_bExportImages = True
        ' Limits come from the last Init, so Init must run before any field is built.
        Limits = Helpers.ScreenArea
        Me.Rect = rect
        Used = True
    End Sub

    ''' <summary>
    ''' Exposes the base class's extra export collection: key=value items on the saving side and
    ''' bare keys on the loading side.
    ''' </summary>
    Public Property Extra As Collection
        Get
            Return m_AdditionalEsportableInfo
        End Get
        Set(value As Collection)
            m_AdditionalEsportableInfo = value
        End Set
    End Property
End Class

''' <summary>A text field with two preview texts stored under "Text0" and "Text1".</summary>
Friend Class TxtRect
    Inherits TextDisplayRect

    Public Sub New(rect As Rectangle)
        MyBase.New(False)
        m_ItemName = DisplayItem.FloorMessage
        m_strFileSection = "[Text.Floor]"
        m_bExportUsed = True : m_bExportDisplayRect = True
        ' Two preview texts, with one descriptor key for each.
        PreviewTextCount = 2
        m_strImageDescriptors = {"Text0", "Text1"}
        ' A 20 px regular black font on white is the starting style that StyledText overrides.
        FontStyle = New Font(FontFamily.GenericSansSerif, 20, System.Drawing.FontStyle.Regular, GraphicsUnit.Pixel)
        FontColor = New SolidBrush(Color.Black)
        BackColor = Color.White
        Limits = Helpers.ScreenArea
        Me.Rect = rect
        Used = True
    End Sub

    Public Property Extra As Collection
        Get
            Return m_AdditionalEsportableInfo
        End Get
        Set(value As Collection)
            m_AdditionalEsportableInfo = value
        End Set
    End Property
End Class
