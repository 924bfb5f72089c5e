' Draws a flat progress bar entirely in OnPaint from two stored fields: the Value and BarColor
' setters update their field and call Invalidate only when the value really changes, and each
' repaint draws the track, then the fill, then the border.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Thin flat progress bar with the ZenviNor accent color, a themed look without the
''' Windows XP-style blocks of the standard ProgressBar.
''' </summary>
Public Class FlatProgressBar
    Inherits Control

    Private m_Value As Double
    Private m_BarColor As Color = ZenvinorUiTheme.AccentColor

    Public Sub New()
        ' User painting with double buffering and repaint on resize means every size change
        ' redraws through OnPaint without flicker and without a separate background-erase pass.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Height = 12
        BackColor = ZenvinorUiTheme.InputBackColor
    End Sub

    ''' <summary>Progress from 0.0 to 1.0.</summary>
    Public Property Value As Double
        Get
            Return m_Value
        End Get
        Set(newValue As Double)
            ' Input is clamped to 0..1, so 1.7 stores 1.0 and -0.2 stores 0.0; a change under
            ' 0.0001 is dropped without a repaint.
            Dim v = Math.Max(0.0, Math.Min(1.0, newValue))
            If Math.Abs(v - m_Value) < 0.0001 Then Return
            m_Value = v
            Invalidate()
        End Set
    End Property

    Public Property BarColor As Color
        Get
            Return m_BarColor
        End Get
        Set(value As Color)
            If value = m_BarColor Then Return
            m_BarColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Using track As New SolidBrush(ZenvinorUiTheme.InputBackColor)
            e.Graphics.FillRectangle(track, ClientRectangle)
        End Using

        ' The fill spans the inner width inside the 1-pixel border: at width 102 and value 0.5,
        ' filled = CInt(100 * 0.5) = 50 pixels, drawn from x = 1.
        Dim filled = CInt((ClientSize.Width - 2) * m_Value)
        If filled > 0 Then
            Using bar As New SolidBrush(m_BarColor)
                e.Graphics.FillRectangle(bar, 1, 1, filled, ClientSize.Height - 2)
            End Using
        End If

        Using border As New Pen(ZenvinorUiTheme.BorderLineColor)
            ' The border is drawn last so it sits over the fill, and width - 1 and height - 1 keep
            ' it inside the client area because a 1-pixel DrawRectangle covers one pixel more than
            ' its size.
            e.Graphics.DrawRectangle(border, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub
End Class
