''' <summary>
''' Reports the progress of a long job through a TextBox, a ToolStripProgressBar and a
''' ToolStripStatusLabel, which the three Set methods must supply before Init or any Log call. Init
''' sets the bar to the range 0..n and clears all text, EndLog hides the bar, and each update calls
''' Application.DoEvents so the form repaints during work on the UI thread. Log with a progress
''' value buffers text and copies it to the box only once 256 new characters have built up or
''' Finalize is True. The one-argument Log writes at once and turns '/' into '\'. IncrementProgress
''' caps at Maximum; after Init(12), three calls show "25%" (3/12*100).
''' </summary>
Public Class TextLogger
    Implements ITextLogger

    Private WithEvents m_LogTextBox As TextBox = Nothing
    Private WithEvents m_LogProgressBar As ToolStripProgressBar = Nothing
    Private WithEvents m_LogStatusLabel As ToolStripStatusLabel = Nothing

    Private m_LogText As String = ""

    Public Sub SetLogTextBox(ByRef logTextBox As TextBox)
        m_LogTextBox = logTextBox
    End Sub

    Public Sub SetLogProgressBar(ByRef logProgressBar As ToolStripProgressBar)
        m_LogProgressBar = logProgressBar
    End Sub

    Public Sub SetLogStatusLabel(ByRef logStatusLabel As ToolStripStatusLabel)
        m_LogStatusLabel = logStatusLabel
    End Sub

    Public Sub Init(nExportedItems As Integer) Implements ITextLogger.Init
        With m_LogProgressBar
            .Minimum = 0
            .Maximum = nExportedItems
            .Value = 0
            .Visible = True
        End With
        m_LogStatusLabel.Text = ""
        m_LogText = ""
        m_LogTextBox.Text = ""
        m_LogTextBox.Refresh()
        Application.DoEvents()
    End Sub

    Public Sub EndLog() Implements ITextLogger.EndLog
        m_LogProgressBar.Visible = False
        m_LogStatusLabel.Text = ""
    End Sub

    Public Sub Log(logText As String, logProgress As Integer, Optional Finalize As Boolean = False) Implements ITextLogger.Log
        m_LogText &= logText & vbNewLine
        If ((m_LogText.Length - m_LogTextBox.Text.Length) >= 256) Or Finalize Then
            m_LogTextBox.Text = m_LogText
            m_LogTextBox.SelectionStart = m_LogTextBox.Text.Length
            m_LogTextBox.ScrollToCaret()
            m_LogTextBox.Refresh()
        End If
        m_LogProgressBar.Value = logProgress
        Application.DoEvents()
    End Sub

    Public Sub Log(logText As String) Implements ITextLogger.Log
        m_LogText &= logText.Replace("/"c, "\"c) & vbNewLine
        m_LogTextBox.Text = m_LogText
        m_LogTextBox.SelectionStart = m_LogTextBox.Text.Length
        m_LogTextBox.ScrollToCaret()
        m_LogTextBox.Refresh()
        Application.DoEvents()
    End Sub

    Public Sub IncrementProgress(Optional Increment As Integer = 1) Implements ITextLogger.IncrementProgress
        If (m_LogProgressBar.Value + Increment) >= m_LogProgressBar.Maximum Then
            m_LogProgressBar.Value = m_LogProgressBar.Maximum
            Application.DoEvents()
        Else
            m_LogProgressBar.Value += Increment
            m_LogStatusLabel.Text = CInt(m_LogProgressBar.Value / m_LogProgressBar.Maximum * 100) & "%"
            Application.DoEvents()
        End If
    End Sub

    Public Sub Clr() Implements ITextLogger.Clr
        m_LogText = ""
        m_LogTextBox.Text = m_LogText
        m_LogTextBox.Refresh()
        Application.DoEvents()
    End Sub
End Class
