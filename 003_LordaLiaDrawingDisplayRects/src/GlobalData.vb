' Holds the library's shared settings as public module fields; InitializeLibrary fills most of
' them, SetZoom sets the zoom, and two properties in Initialization wrap the ruler flag and the
' rotation, so the initializers here apply only until those run.
Imports System.Drawing

#Region ":GlobalData:"
Module GlobalData
#Region ":Variables:"
    Public g_AppTitle As String = ""
    Public DisplayResolutionX As Integer
    Public DisplayResolutionY As Integer
    Public StartupDirImgPath As String = ""
    Public StartupImgPath As String = ""
    Public m_ViewZoom As Single = 1.0F
    Public MIN_RECT_WIDTH As Integer
    Public MIN_RECT_HEIGHT As Integer
    Public g_MaxImageNameLength As UInt16 = 10
    ''' <summary>
    ''' Stays Nothing until InitializeLibrary builds it.
    ''' </summary>
    Public g_pAllowedCharsInImageName As List(Of Char)
    Public g_DisableFontFallback As Boolean = False
    Public g_TargetDisplayPixelPitchX As Double = 1
    Public g_TargetDisplayPixelPitchY As Double = 1
    Public g_MillimiteredRulersEnabled As Boolean = False

#End Region

#Region ":Properties:"
    Public g_EffectiveDisplayRotation As StandardRotations = StandardRotations._0deg
#End Region

End Module
#End Region
