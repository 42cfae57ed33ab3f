' A semi-transparent preview window whose size follows a source's aspect ratio, with one side
' fixed at 320 pixels. The constructor computes that size. The mouse handlers record where a press
' happened and turn a drag into offset events the owner can use. HideSlow fades the window out
' before hiding it.
Imports System

Public Class FormPreviewImage
    Public Event MouseMoveAndLButtonDownAt(x As Integer, y As Integer)
    Public Event MouseMoveAt(x_offset As Integer, y_offset As Integer)
    Public Event VisibleChanged(sender As Object, e As EventArgs)
    Private m_frmParent As Form = Nothing
    Private m_nWidth As Integer
    Private m_nHeight As Integer
    Private m_MouseOffset As Point

    Public Sub New(width As Double, height As Double, Optional rotated90 As Boolean = False)

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.ShowInTaskbar = False
        If Not rotated90 Then
            ' The side along the source's width stays at 320 and the other side follows the ratio.
            ' The added 0.5 rounds the result on its conversion to Integer, so 1920x1080 gives
            ' 320x180.
            Dim aspectRatio = width / height
            m_nWidth = 320
            m_nHeight = 0.5 + (m_nWidth / aspectRatio)
        Else
            ' For rotated sources the roles swap, so 1920x1080 gives a window 569 wide by 320
            ' high.
            Dim aspectRatio = height / width
            m_nHeight = 320
            m_nWidth = 0.5 + (m_nHeight / aspectRatio)
        End If

        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(m_nWidth, m_nHeight)
        Me.BackgroundImageLayout = ImageLayout.Zoom
        Me.Opacity = 0.7
    End Sub

    Public Sub SetFormParent(ByRef frm As Form)
        Me.m_frmParent = frm
    End Sub

    Public ReadOnly Property ImageWidth() As Integer
        Get
            Return Me.m_nWidth
        End Get
    End Property
    Public ReadOnly Property ImageHeight() As Integer
        Get
            Return Me.m_nHeight
        End Get
    End Property

    Private Sub FormPreviewImage_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' The press point is stored so that drag events report movement relative to it, not to the
        ' form's corner.
        Me.m_MouseOffset = e.Location
    End Sub

    Private Sub FormPreviewImage_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        Me.Cursor = Cursors.SizeAll
    End Sub

    Private Sub FormPreviewImage_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If (Not e.Button = Windows.Forms.MouseButtons.Left) Then
            RaiseEvent MouseMoveAndLButtonDownAt(e.X, e.Y)
            Exit Sub
        End If
        ' With the left button held, this reports the displacement since the press: pressed at
        ' (10,10) and now at (15,12) gives (5,2).
        RaiseEvent MouseMoveAt(e.X - Me.m_MouseOffset.X, e.Y - Me.m_MouseOffset.Y)
    End Sub

    Private Sub FormPreviewImage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub FormPreviewImage_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        Me.Cursor = Cursors.AppStarting
    End Sub

    Public Sub HideSlow()
        Dim initial_opacity = Me.Opacity
        ' Each pass lowers opacity by 0.01, so the default 0.7 fades over about 70 steps. The
        ' inner DoEvents loop both delays the fade and keeps window messages flowing.
        Do While (Me.Opacity > 0.0)
            Me.Opacity = Me.Opacity - 0.01
            Dim i As Integer
            i = 0
            Do While i <= 5000
                Application.DoEvents()
                i = i + 1
            Loop
        Loop
        Me.Hide()
        ' Opacity is restored after hiding so the next Show appears at the earlier level.
        Me.Opacity = initial_opacity
    End Sub

    Public Sub SetOpacity(opacity As Double)
        Me.Opacity = opacity
    End Sub

    Private Sub FormPreviewImage_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        ' Visibility changes are forwarded only after SetFormParent has stored a parent.
        If Me.m_frmParent Is Nothing Then
            Exit Sub
        End If
        RaiseEvent VisibleChanged(sender, e)
    End Sub
End Class
