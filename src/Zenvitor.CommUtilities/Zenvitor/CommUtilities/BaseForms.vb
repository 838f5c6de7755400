Imports System.Drawing.Drawing2D

Namespace Zenvitor.CommUtilities
''' <summary>
''' A form of this library shown for the host program: it takes the host window's icon, belongs
''' to the host window and, placed manually, stands centred on it.
''' </summary>
Public Class XWindowInfoForm
    Inherits Form

    Protected ReadOnly Property WindowInfo As CommWindowInfo

    Public Sub New()
        Me.New(CommInfo.WindowInfo)
    End Sub

    Public Sub New(windowInfo As CommWindowInfo)
        Me.WindowInfo = If(windowInfo, New CommWindowInfo())
        If Me.WindowInfo.Icon IsNot Nothing Then
            Icon = Me.WindowInfo.Icon
        End If
    End Sub

    ''' <summary>
    ''' The host window as owner, or Nothing when the host gave no handle.
    ''' </summary>
    Protected Function HostWindow() As IWin32Window
        If WindowInfo.Handle = IntPtr.Zero Then Return Nothing
        Dim host As New NativeWindow()
        host.AssignHandle(WindowInfo.Handle)
        Return host
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        If StartPosition = FormStartPosition.Manual Then
            Dim r As Rectangle = WindowInfo.Rectangle
            Location = New Point(r.Left + (r.Width - Width) \ 2, r.Top + (r.Height - Height) \ 2)
        End If
        MyBase.OnLoad(e)
    End Sub
End Class

Namespace BaseForms
''' <summary>
''' A window of the newer screens: modal to the host (ShowDialog_) or modeless.
''' </summary>
Public Class UIBase
    Inherits XWindowInfoForm

    Public Sub New()
    End Sub

    Public Sub New(windowInfo As CommWindowInfo)
        MyBase.New(windowInfo)
    End Sub

    Public Function ShowDialog_() As DialogResult
        Return ShowDialog(HostWindow())
    End Function

    Public Sub ShowInternal(modal As Boolean)
        If modal Then
            ShowDialog_()
        Else
            Show(HostWindow())
        End If
    End Sub
End Class
End Namespace

''' <summary>
''' A dialog of the update screens: modal to the host (ShowModal) or modeless.
''' </summary>
Public Class FormBase
    Inherits XWindowInfoForm

    Public Sub New()
    End Sub

    Public Sub New(windowInfo As CommWindowInfo)
        MyBase.New(windowInfo)
    End Sub

    Public Function ShowModal() As DialogResult
        Return ShowDialog(HostWindow())
    End Function

    Public Overloads Sub ShowDialog(modeless As Boolean)
        If modeless Then
            Show(HostWindow())
        Else
            ShowModal()
        End If
    End Sub
End Class

''' <summary>
''' A ring of spokes, one of them highlighted, that turns while Active.
''' </summary>
Public Class LoadingSpinner
    Inherits Control

    Public Enum SpinDirection
        Clockwise
        CounterClockwise
    End Enum

    Private ReadOnly m_timer As New Timer()
    Private m_position As Integer = 0

    Public Property Color As Color = Color.DarkGray
    Public Property InnerCircleRadius As Integer = 8
    Public Property OuterCircleRadius As Integer = 10
    Public Property NumberSpoke As Integer = 10
    Public Property SpokeThickness As Integer = 4
    Public Property RotationDirection As SpinDirection = SpinDirection.Clockwise

    Public Sub New()
        DoubleBuffered = True
        AddHandler m_timer.Tick, Sub()
                                     m_position = (m_position + If(RotationDirection = SpinDirection.Clockwise, 1, NumberSpoke - 1)) Mod NumberSpoke
                                     Invalidate()
                                 End Sub
    End Sub

    ''' <summary>
    ''' Milliseconds per step.
    ''' </summary>
    Public Property RotationSpeed As Integer
        Get
            Return m_timer.Interval
        End Get
        Set(value As Integer)
            m_timer.Interval = Math.Max(1, value)
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return m_timer.Enabled
        End Get
        Set(value As Boolean)
            m_timer.Enabled = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim centre As New PointF(Width / 2.0F, Height / 2.0F)
        For n As Integer = 0 To NumberSpoke - 1
            Dim angle As Double = 2 * Math.PI * n / NumberSpoke
            Dim alpha As Integer = If(Active, 255 - 200 * ((m_position - n + NumberSpoke) Mod NumberSpoke) \ NumberSpoke, 80)
            Using pen As New Pen(Color.FromArgb(alpha, Color), SpokeThickness)
                pen.StartCap = LineCap.Round
                pen.EndCap = LineCap.Round
                e.Graphics.DrawLine(pen, CSng(centre.X + InnerCircleRadius * Math.Cos(angle)), CSng(centre.Y + InnerCircleRadius * Math.Sin(angle)),
                                    CSng(centre.X + OuterCircleRadius * Math.Cos(angle)), CSng(centre.Y + OuterCircleRadius * Math.Sin(angle)))
            End Using
        Next
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then m_timer.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' One line of the trial dialog's lists: a mark (limit or benefit) and the text; it sizes itself
''' to the text and docks to the top of its panel.
''' </summary>
Public Class XLimitBenefitItem
    Inherits Control

    Private Const IconSize As Integer = 16
    Private Const Gap As Integer = 8
    Private m_isLimite As Boolean = False

    Public Sub New(font As Font)
        MyBase.New()
        Me.Font = font
        Dock = DockStyle.Top
    End Sub

    Public Property IsLimite As Boolean
        Get
            Return m_isLimite
        End Get
        Set(value As Boolean)
            m_isLimite = value
            Invalidate()
        End Set
    End Property

    Public Property Title As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
            Dim textSize As Size = TextRenderer.MeasureText(value, Font)
            Size = New Size(DpiHelper.GetScaledValue(IconSize + Gap, DpiHelper.ScaleXY.X) + textSize.Width, Math.Max(DpiHelper.GetScaledValue(IconSize, DpiHelper.ScaleXY.Y), textSize.Height) + DpiHelper.GetScaledValue(Gap, DpiHelper.ScaleXY.Y))
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim icon As Image = If(m_isLimite, ResMgr.Table.PassportLimit, ResMgr.Table.PassportRight)
        Dim iconSize As Integer = DpiHelper.GetScaledValue(XLimitBenefitItem.IconSize, DpiHelper.ScaleXY.X)
        e.Graphics.DrawImage(icon, New Rectangle(0, (Height - iconSize) \ 2, iconSize, iconSize))
        TextRenderer.DrawText(e.Graphics, Text, Font, New Point(iconSize + DpiHelper.GetScaledValue(Gap, DpiHelper.ScaleXY.X), (Height - TextRenderer.MeasureText(Text, Font).Height) \ 2), If(m_isLimite, Color.FromArgb(245, 103, 88), Color.FromArgb(51, 51, 51)))
    End Sub
End Class
End Namespace
