' Declares the operations a group needs to read and write itself as text: load, save, temp-file
' and export.
Option Explicit On
Imports System.IO
Imports System.Text

Public Interface IExportableGroup
    ''' <summary>
    ''' Each load has a TextReader overload and a StringBuilder overload, so callers can pass an
    ''' open reader or text already held in memory.
    ''' </summary>
    Sub Load(ByRef f As TextReader, Optional ByVal strPath As String = "")
    Sub Load(ByVal fileContent As StringBuilder, Optional ByVal strPath As String = "")
    Sub Save(ByRef f As TextWriter, Optional ByVal strPath As String = "", Optional ByVal bForceBmpExt As Boolean = False, Optional ByVal bForcePngExt As Boolean = False, Optional ByVal bRemoveDuplicateNames As Boolean = False)
    Sub LoadTempFile(ByVal fileContent As StringBuilder)
    Sub LoadTempFile(ByRef f As TextReader)
    Sub SaveTempFile(ByRef f As TextWriter)
    Sub Export(ByRef f As TextWriter)
End Interface
