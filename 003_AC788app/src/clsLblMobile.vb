' A label drawn by the app itself: text aligned by TextAlignHor / TextAlignVer inside an optional
' plain Frame (FrameColor) or a Frame3D bevel, the same frame properties as clsEditMobile draws.
Public Class clsLblMobile
    Inherits Control

    ''' <summary>
    ''' Frame and Frame3D are independent; with both set, the bevel is drawn after the plain frame
    ''' and covers its outer pixels.
    ''' </summary>
    Private m_blnFrame As Boolean
    Private m_blnFrame3D As Boolean
    Private m_FrameColor As Color = SystemColors.WindowFrame
    Private m_saTextAlignHor As StringAlignment = StringAlignment.Near
    Private m_saTextAlignVer As StringAlignment = StringAlignment.Center

    Public Property Frame() As Boolean
        Get
            Return m_blnFrame
        End Get
        Set(ByVal value As Boolean)
            ' Each setter repaints through Invalidate, so OnPaint always reads the current field
            ' values.
            m_blnFrame = value
            Invalidate()
        End Set
    End Property
    Public Property Frame3D() As Boolean
        Get
            Return m_blnFrame3D
        End Get
        Set(ByVal value As Boolean)
            m_blnFrame3D = value
            Invalidate()
        End Set
    End Property
    Public Property FrameColor() As Color
        Get
            Return m_FrameColor
        End Get
        Set(ByVal value As Color)
            m_FrameColor = value
            Invalidate()
        End Set
    End Property
    Public Property TextAlignHor() As StringAlignment
        Get
            Return m_saTextAlignHor
        End Get
        Set(ByVal value As StringAlignment)
            m_saTextAlignHor = value
            Invalidate()
        End Set
    End Property
    Public Property TextAlignVer() As StringAlignment
        Get
            Return m_saTextAlignVer
        End Get
        Set(ByVal value As StringAlignment)
            m_saTextAlignVer = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        ' The Text change forces a repaint because OnPaint draws Text itself.
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        ' Width and height minus one are the last pixel column and row, so a 100x20 client gives a
        ' frame from 0,0 to 99,19 that stays inside the control.
        Dim w As Integer = ClientSize.Width - 1
        Dim h As Integer = ClientSize.Height - 1
        Dim sf As New StringFormat

        ' The whole surface is painted here, and the base OnPaint is not called, so the background
        ' is cleared first.
        g.Clear(BackColor)
        If m_blnFrame Then
            Using pn As New Pen(m_FrameColor)
                g.DrawRectangle(pn, 0, 0, w, h)
            End Using
        End If
        If m_blnFrame3D Then
            ' Raised bevel as clsEditMobile draws it: grey/black outer edge, white/grey inner edge.
            g.DrawLine(Pens.Gray, 0, 0, w, 0)
            g.DrawLine(Pens.Gray, 0, 0, 0, h)
            g.DrawLine(Pens.Black, 0, h, w, h)
            g.DrawLine(Pens.Black, w, 0, w, h)
            ' The inner ring starts one pixel in and ends at w-1 and h-1, so it sits inside the
            ' outer ring.
            g.DrawLine(Pens.White, 1, 1, w - 1, 1)
            g.DrawLine(Pens.White, 1, 1, 1, h - 1)
            g.DrawLine(Pens.Gray, 1, h - 1, w - 1, h - 1)
            g.DrawLine(Pens.Gray, w - 1, 1, w - 1, h - 1)
        End If
        ' With the defaults, Near and Center, the text is left-aligned and vertically centred.
        sf.Alignment = m_saTextAlignHor
        sf.LineAlignment = m_saTextAlignVer
        Using br As New SolidBrush(ForeColor)
            ' The text box starts at 2,2, clear of the frame on the left and top; for w = 99 it
            ' spans x 2 to 98.
            g.DrawString(Text, Font, br, New RectangleF(2, 2, w - 3, h - 3), sf)
        End Using
        sf.Dispose()
    End Sub
End Class
