' The list box clsLstMobile draws: it holds the items, the selected index and the vertical scroll bar
' vs (vs.Value = first row shown), and keeps the off-screen bitmap that the derived OnPaint fills with
' the DrawCount rows from vs.Value. The bar shows when the items outgrow the rows that fit and
' vsSetResetVisible allows it. Up/Down move the selection when blnKeysEvent is set; a touch selects.
Public Class OwnerDrawnListBox
    Inherits Control

    Protected vs As New VScrollBar
    ' While True, the derived paint redraws only the rows marked as modified over the last image.
    Protected blnSingleItem As Boolean
    Protected blnKeysEvent As Boolean
    Private m_items As New ItemList
    Private m_itemHeight As Integer = 1
    Private m_selectedIndex As Integer = -1
    Private m_vsShow As Boolean = True
    Private m_offScreen As Bitmap

    Public Sub New()
        vs.Visible = False
        Controls.Add(vs)
        AddHandler vs.ValueChanged, AddressOf vs_ValueChanged
    End Sub

    ' The items. A list its caller found empty may come as Nothing: it adds no item.
    Private Class ItemList : Inherits ArrayList
        Public Overrides Sub AddRange(ByVal c As ICollection)
            If c IsNot Nothing Then MyBase.AddRange(c)
        End Sub
    End Class

    Public ReadOnly Property Items() As ArrayList
        Get
            Return m_items
        End Get
    End Property

    Public Property SelectedIndex() As Integer
        Get
            Return m_selectedIndex
        End Get
        Set(ByVal value As Integer)
            m_selectedIndex = value
        End Set
    End Property

    Protected Property ItemHeight() As Integer
        Get
            Return m_itemHeight
        End Get
        Set(ByVal value As Integer)
            m_itemHeight = Math.Max(1, value)
            Recalculate()
        End Set
    End Property

    Protected Property vsSetResetVisible() As Boolean
        Get
            Return m_vsShow
        End Get
        Set(ByVal value As Boolean)
            m_vsShow = value
            Recalculate()
        End Set
    End Property

    ' True when there are more items than rows that fit, so the list scrolls.
    Protected ReadOnly Property VsIsPresent() As Boolean
        Get
            Return m_items.Count > RowsFit
        End Get
    End Property

    Private ReadOnly Property RowsFit() As Integer
        Get
            Return Math.Max(1, ClientSize.Height \ m_itemHeight)
        End Get
    End Property

    ' Rows to draw from vs.Value on.
    Protected ReadOnly Property DrawCount() As Integer
        Get
            Return Math.Max(0, Math.Min(RowsFit, m_items.Count - vs.Value))
        End Get
    End Property

    Protected ReadOnly Property OffScreen() As Bitmap
        Get
            Dim w As Integer = Math.Max(1, ClientSize.Width), h As Integer = Math.Max(1, ClientSize.Height)
            If m_offScreen Is Nothing OrElse m_offScreen.Width <> w OrElse m_offScreen.Height <> h Then
                If m_offScreen IsNot Nothing Then m_offScreen.Dispose()
                m_offScreen = New Bitmap(w, h)
            End If
            Return m_offScreen
        End Get
    End Property

    ' Fits the scroll bar to the item count and the rows that fit.
    Protected Sub Recalculate()
        Dim n As Integer = RowsFit
        Dim top As Integer = Math.Max(0, m_items.Count - n)
        If vs.Value > top Then vs.Value = top
        vs.Bounds = New Rectangle(ClientSize.Width - vs.Width, 0, vs.Width, ClientSize.Height)
        vs.Maximum = Math.Max(0, m_items.Count - 1)
        vs.LargeChange = n
        vs.Visible = m_vsShow AndAlso m_items.Count > n
    End Sub

    Protected Sub Svuota()
        m_items.Clear()
        vs.Value = 0
        Recalculate()
    End Sub

    ' Scrolls so that row index shows; True when it scrolled (and so repainted).
    Protected Function EnsureVisible(ByVal index As Integer) As Boolean
        Dim n As Integer = RowsFit
        If index < 0 OrElse index >= m_items.Count Then Return False
        If index < vs.Value Then
            vs.Value = index
        ElseIf index >= vs.Value + n Then
            vs.Value = Math.Min(index - n + 1, vs.Maximum)
        Else
            Return False
        End If
        Return True
    End Function

    Private Sub vs_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Refresh()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Recalculate()
        Invalidate()
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        If blnKeysEvent AndAlso (keyData = Keys.Up OrElse keyData = Keys.Down) Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If Not blnKeysEvent OrElse m_items.Count = 0 Then Exit Sub
        If e.KeyCode = Keys.Up AndAlso m_selectedIndex > 0 Then
            m_selectedIndex -= 1
        ElseIf e.KeyCode = Keys.Down AndAlso m_selectedIndex < m_items.Count - 1 Then
            m_selectedIndex += 1
        Else
            Exit Sub
        End If
        If Not EnsureVisible(m_selectedIndex) Then Refresh()
        e.Handled = True
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim i As Integer = vs.Value + e.Y \ m_itemHeight
        If i < m_items.Count Then
            m_selectedIndex = i
            Refresh()
        End If
    End Sub
End Class
