' Keeps the caller's translation dictionary and copies the start-up settings into the GlobalData
' fields, then serves translated strings and exposes setters for zoom, millimetre rulers and
' display rotation. InitializeLibrary must run first, since until then Strings has no dictionary
' and returns "???" for every key.
Imports System.Drawing
Imports System.Drawing.Imaging

Public Module Initialization
#Region ":Variables:"
    ''' <summary>
    ''' The caller's own dictionary object, so entries the caller adds or changes later show up in
    ''' Strings.
    ''' </summary>
    Private m_Strings As Dictionary(Of String, String) = Nothing
#End Region

#Region ":Public Methods:"
    'Purpose      : Get the string from the dictionary using the translation key.
    'Parameters   : String; Key; Translation key to use
    'Returns      : String; String from the dictionary
    Public ReadOnly Property Strings(ByVal Key As String) As String
        Get
            ' A missing key raises KeyNotFoundException, and a dictionary that was never set
            ' raises NullReferenceException; the Catch turns both into "???".
            Try
                Dim value As String = m_Strings(Key)
                If value IsNot Nothing And value <> "" Then
                    Return m_Strings(Key)
                End If
                ' A key that exists but maps to an empty string also gives "???", so callers never
                ' get an empty string back.
                Return "???"
            Catch ex As Exception
                Return "???"
            End Try
        End Get
    End Property

    Public Sub InitializeLibrary(ByVal displayResX As Integer, ByVal displayResY As Integer, ByVal minRectWidth As Integer, ByVal minRectHeight As Integer, ByVal appTitle As String, ByVal startupImageDirPath As String, ByVal startupImagePath As String, ByRef stringManager As Dictionary(Of String, String), ByVal maxImageNameLength As UInt16, ByVal AllowedCharsInImageName As String, Optional ByVal disableFontFallback As Boolean = False, Optional ByVal targetDisplayPixelPitchX As Double = 1, Optional ByVal targetDisplayPixelPitchY As Double = 1)
        DisplayResolutionX = displayResX
        DisplayResolutionY = displayResY
        MIN_RECT_WIDTH = minRectWidth
        MIN_RECT_HEIGHT = minRectHeight
        g_AppTitle = appTitle
        StartupDirImgPath = startupImageDirPath
        StartupImgPath = startupImagePath
        g_DisableFontFallback = disableFontFallback

        m_Strings = stringManager

        g_MaxImageNameLength = maxImageNameLength

        g_TargetDisplayPixelPitchX = targetDisplayPixelPitchX
        g_TargetDisplayPixelPitchY = targetDisplayPixelPitchY

        ' Copies each character in order, one entry per character, so a repeated character is kept
        ' twice; for example, "ab_" gives the list a, b, _.
        g_pAllowedCharsInImageName = New List(Of Char)(AllowedCharsInImageName.Length)
        For i As Integer = 0 To AllowedCharsInImageName.Length - 1
            g_pAllowedCharsInImageName.Add(AllowedCharsInImageName(i))
        Next

        ' Reset the static OverlapTest object.
        Overlapping.OverlapTest.Reset()
        ' Reset the static Proximity object.
        Proximity.ProximityTest.Reset()
    End Sub

    ''' <summary>
    ''' Unlike InitializeLibrary, this resets only the proximity test and keeps every stored setting
    ''' and the overlap test as they are.
    ''' </summary>
    Public Sub ResetLibrary()
        ' Reset the static Proximity object.
        Proximity.ProximityTest.Reset()
    End Sub

    Public Sub SetZoom(ByVal zoomLevel As Single)
        ' The value is stored unchecked, so zero or a negative zoom is kept as given.
        m_ViewZoom = zoomLevel
    End Sub

    Public Property EnableMillimiteredRulers As Boolean
        Get
            Return g_MillimiteredRulersEnabled
        End Get

        Set(ByVal value As Boolean)
            g_MillimiteredRulersEnabled = value
        End Set
    End Property

    Public Property EffectiveDisplayRotation As StandardRotations
        Get
            Return g_EffectiveDisplayRotation
        End Get

        Set(ByVal value As StandardRotations)
            g_EffectiveDisplayRotation = value
        End Set
    End Property
#End Region


End Module
