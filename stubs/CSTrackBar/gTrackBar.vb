' Stand-in for the third-party CSTrackBar slider control (gTrackBar), which the package registry
' here does not serve. Written from its callers: a horizontal slider from 0 to MaxValue with a
' down arrow, a track with a thumb, an up arrow and a value box, plainly drawn. ValueChanged is
' raised on every change of Value, from code too; Scroll is raised on the mouse wheel and the
' arrow keys. The look-only properties the designer sets are kept and used for the drawing.
Public Class gTrackBar
    Inherits Control

    Public Enum eBrushStyle
        Solid
    End Enum

    Public Enum eValueBox
        None = 0
        Right = 2
    End Enum

    Public Enum eValueDivisor
        e1 = 1
    End Enum

    Public Enum eHitPart
        None
        Track
        Thumb
        UpArrow
        DownArrow
    End Enum

    Public Event ValueChanged As EventHandler
    ' Raised by the mouse wheel and the arrow keys.
    Public Event Scroll As ScrollEventHandler

    Private _value As Integer
    Private _maxValue As Integer = 100
    Private _dragging As Boolean
    Private _repeatStep As Integer
    Private WithEvents _repeatTimer As New Timer

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor Or ControlStyles.Selectable, True)
        TabStop = True
    End Sub

    Public Property AButColor As New ColorPack
    Public Property BrushStyle As eBrushStyle = eBrushStyle.Solid
    Public Property JumpToMouse As Boolean
    Public Property Label As String
    Public Property SliderColorHigh As New ColorLinearGradient
    Public Property SliderColorLow As New ColorLinearGradient
    Public Property SliderImage As Bitmap
    Public Property SliderSize As New Size(20, 20)
    Public Property SliderWidthHigh As Single = 4
    Public Property SliderWidthLow As Single = 4
    Public Property TickThickness As Single = 1
    Public Property ValueBox As eValueBox = eValueBox.None
    Public Property ValueBoxBorder As Color = Color.DimGray
    Public Property ValueBoxFont As Font
    Public Property ValueBoxFontColor As Color = Color.Black
    Public Property ValueBoxSize As New Size(60, 20)
    Public Property ValueDivisor As eValueDivisor = eValueDivisor.e1
    Public Property ValueStrFormat As String

    Public Property MaxValue As Integer
        Get
            Return _maxValue
        End Get
        Set(value As Integer)
            _maxValue = Math.Max(0, value)
            ' Re-clamps the value, which raises ValueChanged when it moves.
            Me.Value = _value
            Invalidate()
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(value As Integer)
            Dim v As Integer = Math.Max(0, Math.Min(value, _maxValue))
            If v = _value Then Return
            _value = v
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>The value divided by ValueDivisor, as the value box shows it.</summary>
    Public Property ValueAdjusted As Single
        Get
            Return CSng(_value / CInt(ValueDivisor))
        End Get
        Set(value As Single)
            Me.Value = CInt(Math.Round(value * CInt(ValueDivisor)))
        End Set
    End Property

#Region " Layout "

    Private _boxRect, _downRect, _upRect As Rectangle
    Private _trackX0, _trackX1, _trackY As Integer

    Private Sub CalcLayout()
        Dim left As Integer = 2
        Dim right As Integer = Width - 2
        _boxRect = Rectangle.Empty
        If ValueBox = eValueBox.Right Then
            _boxRect = New Rectangle(right - ValueBoxSize.Width, (Height - ValueBoxSize.Height) \ 2, ValueBoxSize.Width, ValueBoxSize.Height)
            right = _boxRect.Left - 4
        End If
        Dim side As Integer = Math.Max(8, Math.Min(SliderSize.Height, Height - 2))
        _downRect = New Rectangle(left, (Height - side) \ 2, side, side)
        _upRect = New Rectangle(right - side, (Height - side) \ 2, side, side)
        _trackX0 = _downRect.Right + 2 + SliderSize.Width \ 2
        _trackX1 = Math.Max(_trackX0, _upRect.Left - 2 - SliderSize.Width \ 2)
        _trackY = Height \ 2
    End Sub

    Private Function ThumbRect() As Rectangle
        Dim x As Integer = _trackX0
        If _maxValue > 0 Then x += CInt((_trackX1 - _trackX0) * CDbl(_value) / _maxValue)
        Return New Rectangle(x - SliderSize.Width \ 2, _trackY - SliderSize.Height \ 2, SliderSize.Width, SliderSize.Height)
    End Function

    Private Function ValueAtX(x As Integer) As Integer
        If _trackX1 <= _trackX0 Then Return 0
        Return CInt(Math.Round((x - _trackX0) / CDbl(_trackX1 - _trackX0) * _maxValue))
    End Function

    ''' <summary>Tells which part of the slider lies under a point in client coordinates.</summary>
    Public Function HitTestPart(pt As Point) As eHitPart
        CalcLayout()
        If _downRect.Contains(pt) Then Return eHitPart.DownArrow
        If _upRect.Contains(pt) Then Return eHitPart.UpArrow
        If ThumbRect().Contains(pt) Then Return eHitPart.Thumb
        If pt.X >= _downRect.Right AndAlso pt.X < _upRect.Left AndAlso pt.Y >= 0 AndAlso pt.Y < Height Then Return eHitPart.Track
        Return eHitPart.None
    End Function

#End Region

#Region " Input "

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Handlers see the press before the value moves.
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        Focus()
        Select Case HitTestPart(e.Location)
            Case eHitPart.DownArrow : StartRepeat(-1)
            Case eHitPart.UpArrow : StartRepeat(1)
            Case eHitPart.Thumb : _dragging = True
            Case eHitPart.Track
                If JumpToMouse Then
                    Value = ValueAtX(e.X)
                    _dragging = True
                Else
                    ' A click beside the thumb moves a tenth of the range towards the mouse.
                    Dim stepSize As Integer = Math.Max(1, _maxValue \ 10)
                    Value += If(ValueAtX(e.X) > _value, stepSize, -stepSize)
                End If
        End Select
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If _dragging Then Value = ValueAtX(e.X)
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' Held arrows and drags end before handlers see the release.
        _dragging = False
        _repeatTimer.Stop()
        MyBase.OnMouseUp(e)
    End Sub

    Private Sub StartRepeat(stepBy As Integer)
        _repeatStep = stepBy
        Value += stepBy
        _repeatTimer.Interval = 400
        _repeatTimer.Start()
    End Sub

    Private Sub RepeatTimer_Tick(sender As Object, e As EventArgs) Handles _repeatTimer.Tick
        _repeatTimer.Interval = 50
        Value += _repeatStep
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Dim steps As Integer = e.Delta \ 120
        If steps = 0 Then steps = Math.Sign(e.Delta)
        If steps <> 0 Then ScrollBy(steps)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down : Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Right, Keys.Up : ScrollBy(1) : e.Handled = True
            Case Keys.Left, Keys.Down : ScrollBy(-1) : e.Handled = True
        End Select
    End Sub

    ''' <summary>Raises Scroll with the coming value, then sets the value the handlers left.</summary>
    Private Sub ScrollBy(delta As Integer)
        Dim newValue As Integer = Math.Max(0, Math.Min(_value + delta, _maxValue))
        Dim kind As ScrollEventType = If(delta > 0, ScrollEventType.SmallIncrement, ScrollEventType.SmallDecrement)
        Dim args As New ScrollEventArgs(kind, _value, newValue, ScrollOrientation.HorizontalScroll)
        RaiseEvent Scroll(Me, args)
        Value = args.NewValue
    End Sub

#End Region

#Region " Drawing "

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        CalcLayout()
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim thumb As Rectangle = ThumbRect()
        Dim thumbX As Integer = thumb.Left + thumb.Width \ 2

        Using low As New SolidBrush(SliderColorLow.ColorA), high As New SolidBrush(SliderColorHigh.ColorA)
            g.FillRectangle(low, _trackX0, _trackY - SliderWidthLow / 2, thumbX - _trackX0, SliderWidthLow)
            g.FillRectangle(high, thumbX, _trackY - SliderWidthHigh / 2, _trackX1 - thumbX, SliderWidthHigh)
        End Using

        Using tick As New Pen(ForeColor, TickThickness)
            Dim y As Integer = _trackY + SliderSize.Height \ 2 + 1
            For i As Integer = 0 To 10
                Dim x As Single = _trackX0 + (_trackX1 - _trackX0) * i / 10.0F
                g.DrawLine(tick, x, y, x, y + 4)
            Next
        End Using

        DrawArrow(g, _downRect, False)
        DrawArrow(g, _upRect, True)

        Using face As New SolidBrush(AButColor.Face), border As New Pen(AButColor.Border)
            g.FillEllipse(face, thumb)
            g.DrawEllipse(border, thumb)
        End Using
        If SliderImage IsNot Nothing Then g.DrawImage(SliderImage, thumb)

        If ValueBox <> eValueBox.None Then
            Dim number As Single = ValueAdjusted
            Dim text As String = Label & If(String.IsNullOrEmpty(ValueStrFormat), number.ToString(), number.ToString(ValueStrFormat))
            g.FillRectangle(Brushes.White, _boxRect)
            Using border As New Pen(ValueBoxBorder)
                g.DrawRectangle(border, _boxRect)
            End Using
            TextRenderer.DrawText(g, text, If(ValueBoxFont, Font), _boxRect, ValueBoxFontColor,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If
    End Sub

    Private Sub DrawArrow(g As Graphics, r As Rectangle, pointsRight As Boolean)
        Using face As New SolidBrush(AButColor.Face), border As New Pen(AButColor.Border),
              mark As New SolidBrush(AButColor.Highlight)
            g.FillRectangle(face, r)
            g.DrawRectangle(border, r)
            Dim cy As Integer = r.Top + r.Height \ 2
            Dim q As Integer = r.Width \ 4
            If pointsRight Then
                g.FillPolygon(mark, {New Point(r.Left + q, r.Top + q), New Point(r.Right - q, cy), New Point(r.Left + q, r.Bottom - q)})
            Else
                g.FillPolygon(mark, {New Point(r.Right - q, r.Top + q), New Point(r.Left + q, cy), New Point(r.Right - q, r.Bottom - q)})
            End If
        End Using
    End Sub

#End Region

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _repeatTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
