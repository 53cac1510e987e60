' Stand-in for DxLib's .NET wrapper (namespace DxLibDLL, class DX), a Windows-only native game library
' that can't be had here: on Windows the real wrapper and its DLL take its place.
' Only the members that OnlineOthello calls, drawn on a 640x480 surface shown in a Windows Forms window.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Windows.Forms

Public Class DX
    Public Const DX_FONTTYPE_ANTIALIASING_8X8 As Integer = 1
    Public Const DX_FONTTYPE_ANTIALIASING_EDGE_8X8 As Integer = 2

    Private Shared ReadOnly Surface As New Bitmap(640, 480)
    Private Shared ReadOnly Canvas As Graphics = CreateCanvas()
    Private Shared ReadOnly Fonts As New List(Of Font)
    Private Shared Window As Form
    Private Shared Windowed As Boolean = True
    Private Shared Rate As Double = 1.0
    Private Shared Title As String = ""
    Private Shared Closed As Boolean
    Private Shared Mouse As Point
    Private Shared Buttons As MouseButtons

    Private Shared Function CreateCanvas() As Graphics
        Dim g As Graphics = Graphics.FromImage(Surface)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAlias
        g.Clear(Color.Black)
        Return g
    End Function

    Public Shared Function ChangeWindowMode(ByVal flag As Integer) As Integer
        Windowed = flag <> 0
        Return 0
    End Function

    Public Shared Function SetWindowSizeExtendRate(ByVal exRate As Double) As Integer
        Rate = exRate
        Return 0
    End Function

    Public Shared Function SetWindowText(ByVal text As String) As Integer
        Title = text
        If Window IsNot Nothing Then Window.Text = text
        Return 0
    End Function

    Public Shared Function DxLib_Init() As Integer
        If Window IsNot Nothing Then Return 0
        Try
            Window = New ScreenForm With {.Text = Title, .FormBorderStyle = FormBorderStyle.FixedSingle, .MaximizeBox = False,
                .ClientSize = New Size(CInt(Surface.Width * Rate), CInt(Surface.Height * Rate))}
            If Not Windowed Then
                Window.FormBorderStyle = FormBorderStyle.None
                Window.WindowState = FormWindowState.Maximized
            End If
            AddHandler Window.FormClosed, Sub() Closed = True
            AddHandler Window.MouseMove, Sub(s, e) Mouse = e.Location
            AddHandler Window.MouseDown, Sub(s, e) Buttons = Buttons Or e.Button
            AddHandler Window.MouseUp, Sub(s, e) Buttons = Buttons And Not e.Button
            Window.Show()
            Application.DoEvents()
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public Shared Function DxLib_End() As Integer
        If Window IsNot Nothing AndAlso Not Closed Then Window.Close()
        Return 0
    End Function

    Public Shared Function ProcessMessage() As Integer
        If Not Closed Then
            Window.Refresh()
            Application.DoEvents()
        End If
        Return If(Closed, -1, 0)
    End Function

    ''' <summary>
    ''' In this stub the thick and fontType arguments are ignored and every font is drawn the same
    ''' way, unlike DxLib, which uses them for the stroke thickness and the antialiasing type of the
    ''' handle.
    ''' </summary>
    Public Shared Function CreateFontToHandle(ByVal fontName As String, ByVal size As Integer, ByVal thick As Integer, ByVal fontType As Integer) As Integer
        Fonts.Add(New Font(fontName, size, GraphicsUnit.Pixel))
        Return Fonts.Count - 1
    End Function

    Public Shared Function InitFontToHandle() As Integer
        For Each font As Font In Fonts
            font.Dispose()
        Next
        Fonts.Clear()
        Return 0
    End Function

    Public Shared Function ClearDrawScreen() As Integer
        Canvas.Clear(Color.Black)
        Return 0
    End Function

    Public Shared Function GetColor(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As Integer
        Return (red << 16) Or (green << 8) Or blue
    End Function

    Private Shared Function ToColor(ByVal value As Integer) As Color
        Return Color.FromArgb(255, Color.FromArgb(value))
    End Function

    Public Shared Function DrawStringToHandle(ByVal x As Integer, ByVal y As Integer, ByVal text As String, ByVal color As Integer, ByVal fontHandle As Integer) As Integer
        Dim font As Font = Fonts(fontHandle)
        Using brush As New SolidBrush(ToColor(color))
            For Each line As String In text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                Canvas.DrawString(line, font, brush, x, y, StringFormat.GenericTypographic)
                y += CInt(font.Size)
            Next
        End Using
        Return 0
    End Function

    Public Shared Function DrawBox(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal color As Integer, ByVal fillFlag As Integer) As Integer
        If fillFlag <> 0 Then
            Using brush As New SolidBrush(ToColor(color))
                Canvas.FillRectangle(brush, x1, y1, x2 - x1, y2 - y1)
            End Using
        Else
            Using pen As New Pen(ToColor(color))
                Canvas.DrawRectangle(pen, x1, y1, x2 - x1 - 1, y2 - y1 - 1)
            End Using
        End If
        Return 0
    End Function

    Public Shared Function DrawLine(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal color As Integer, ByVal thickness As Integer) As Integer
        Using pen As New Pen(ToColor(color), thickness)
            Canvas.DrawLine(pen, x1, y1, x2, y2)
        End Using
        Return 0
    End Function

    Public Shared Function DrawCircle(ByVal x As Integer, ByVal y As Integer, ByVal r As Integer, ByVal color As Integer, ByVal fillFlag As Integer) As Integer
        If fillFlag <> 0 Then
            Using brush As New SolidBrush(ToColor(color))
                Canvas.FillEllipse(brush, x - r, y - r, r * 2, r * 2)
            End Using
        Else
            Using pen As New Pen(ToColor(color))
                Canvas.DrawEllipse(pen, x - r, y - r, r * 2, r * 2)
            End Using
        End If
        Return 0
    End Function

    Public Shared Function GetMousePoint(ByRef x As Integer, ByRef y As Integer) As Integer
        x = CInt(Mouse.X / Rate)
        y = CInt(Mouse.Y / Rate)
        Return 0
    End Function

    ''' <summary>
    ''' Any pressed button gives 1 in this stub, unlike DxLib, which returns a bit mask with a
    ''' separate bit for each button (left 1, right 2, middle 4).
    ''' </summary>
    Public Shared Function GetMouseInput() As Integer
        Return If(Buttons = MouseButtons.None, 0, 1)
    End Function

    Public Shared Function WaitTimer(ByVal waitTime As Integer) As Integer
        Threading.Thread.Sleep(waitTime)
        Return 0
    End Function

    ' The window: shows the surface, scaled to its client size.
    Private Class ScreenForm
        Inherits Form

        Public Sub New()
            DoubleBuffered = True
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            e.Graphics.DrawImage(Surface, ClientRectangle)
        End Sub
    End Class
End Class
