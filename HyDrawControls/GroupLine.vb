''' <summary>
''' A section heading for dialogs: the caption drawn at the left in TextColor, followed by a
''' horizontal line in LineColor that runs to the right edge, centred on the caption.
''' </summary>
Public Class GroupLine
    Inherits Control

    Private mCaption As String = String.Empty
    Private mLineColor As Color = SystemColors.ControlDark
    Private mTextColor As Color = SystemColors.ControlText

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
    End Sub

    Public Property Caption() As String
        Get
            Return mCaption
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string, so OnPaint can compare and measure the caption
            ' without a null check.
            mCaption = If(value, String.Empty)
            Invalidate()
        End Set
    End Property

    Public Property LineColor() As Color
        Get
            Return mLineColor
        End Get
        Set(ByVal value As Color)
            mLineColor = value
            Invalidate()
        End Set
    End Property

    Public Property TextColor() As Color
        Get
            Return mTextColor
        End Get
        Set(ByVal value As Color)
            mTextColor = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' A new font changes the caption's size, which moves where the line starts and at what height
    ''' it is drawn.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        MyBase.OnFontChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim lineStart As Integer = 0
        ' With no caption, the line runs across the full width at half the client height.
        Dim middle As Integer = ClientSize.Height \ 2
        If mCaption <> String.Empty Then
            Dim textSize As Size = TextRenderer.MeasureText(e.Graphics, mCaption, Font)
            ' The top is clamped at 0, so a caption taller than the control is cut off at the
            ' bottom and never at the top.
            Dim textTop As Integer = Math.Max(0, (ClientSize.Height - textSize.Height) \ 2)
            TextRenderer.DrawText(e.Graphics, mCaption, Font, New Point(0, textTop), mTextColor)
            lineStart = textSize.Width + 2
            ' For example, a height of 21 and a text height of 15 give textTop 3 and middle 10.
            middle = textTop + textSize.Height \ 2
        End If
        ' No line is drawn once the caption and its 2-pixel gap fill the width.
        If lineStart < ClientSize.Width Then
            Using linePen As New Pen(mLineColor)
                e.Graphics.DrawLine(linePen, lineStart, middle, ClientSize.Width - 1, middle)
            End Using
        End If
    End Sub
End Class
