' Application-wide message filter that never consumes a message, because PreFilterMessage returns
' False on every path. Its only visible effect is a message box showing the text of each
' device-change message.
Imports System.Windows.Forms

Public Class MessageFilter
    Implements IMessageFilter

    Const WM_DEVICECHANGE As Integer = &H219

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' These message numbers return at once and skip the device-change check below.
        If m.Msg = &HC03E _
        Or m.Msg = &HF _
        Or m.Msg = &H113 _
        Or m.Msg = &H200 _
        Or m.Msg = &H31F _
        Or m.Msg = &H2A3 _
        Or m.Msg = &H118 _
        Or m.Msg = &H2A1 _
        Or m.Msg = &HA0 _
        Or m.Msg = &H2A2 _
        Or m.Msg = &HA1 Then
            Return (False)
        End If
        If m.Msg = WM_DEVICECHANGE Then
            MessageBox.Show(m.ToString())
        End If
        Return (False)
    End Function
End Class
