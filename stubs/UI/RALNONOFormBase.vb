' Stand-in for the host's common form base (Obtaza.Connect.Common.RALNONOFormBase), with the unattended switch for ShowDialog.
Imports System.IO
Imports System.Windows.Forms
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Windows.Forms

Namespace Obtaza.Connect.Common

    ''' <summary>The host's modules, for the forms' common set-up.</summary>
    Public Enum RALNONOModules
        DirectToStock = 1
    End Enum

    ''' <summary>
    ''' Base of the host's forms: the session's parameters and system names, the busy cursor and error reporting.
    ''' ShowDialog is modal, except when DTS_UNATTENDED is set: then the form is shown, painted, optionally saved
    ''' as a screenshot to the folder in DTS_SCREENSHOTS, recorded in LastShown and closed, and OK is returned.
    ''' </summary>
    Public Class RALNONOFormBase
        Inherits Form

        Private _parameterInfo As PersistentFCParameter

        ''' <summary>The form last shown by ShowDialog while unattended.</summary>
        Public Shared Property LastShown As RALNONOFormBase

        Public Sub InitializeForm(ByVal moduleId As RALNONOModules)
            _parameterInfo = Global.Obtaza.Connect.Franchise.Component.ParameterInfo
        End Sub

        ''' <summary>The active company's franchise parameters, read by InitializeForm.</summary>
        Protected ReadOnly Property ParameterInfo As PersistentFCParameter
            Get
                Return _parameterInfo
            End Get
        End Property

        Protected ReadOnly Property IntegratedSupplierSystemName As String
            Get
                Return Global.Obtaza.Connect.Component.IntegratedSupplierSystemName
            End Get
        End Property

        Protected ReadOnly Property IntegratedTillSystemName As String
            Get
                Return Global.Obtaza.Connect.Component.IntegratedTillSystemName
            End Get
        End Property

        Protected Sub CursorBusy()
            UseWaitCursor = True
            Cursor.Current = Cursors.WaitCursor
        End Sub

        Protected Sub CursorDefault()
            UseWaitCursor = False
            Cursor.Current = Cursors.Default
        End Sub

        ''' <summary>Reports an exception to the user; never throws (it is called from Catch blocks).</summary>
        Protected Sub HandleError(ByVal ex As Exception)
            Try
                MyMessageBox.ErrorBox(ex.Message)
            Catch inner As Exception
                Trace.WriteLine(inner.Message)
            End Try
        End Sub

        Public Shadows Function ShowDialog() As DialogResult
            If Not MyMessageBox.Unattended Then Return MyBase.ShowDialog()
            Show()
            Refresh()
            For i As Integer = 1 To 5
                Application.DoEvents()
                System.Threading.Thread.Sleep(20)
            Next
            Dim folder As String = Environment.GetEnvironmentVariable("DTS_SCREENSHOTS")
            If Not String.IsNullOrEmpty(folder) Then
                Directory.CreateDirectory(folder)
                ' Copied from the screen: Mono's DrawToBitmap paints the form's background only.
                Dim area As Rectangle = RectangleToScreen(ClientRectangle)
                Using shot As New Bitmap(area.Width, area.Height)
                    Using g As Graphics = Graphics.FromImage(shot)
                        g.CopyFromScreen(area.Location, Point.Empty, area.Size)
                    End Using
                    Dim fileName As String = New String(Text.Select(Function(c) If(Char.IsLetterOrDigit(c) OrElse " -_.".IndexOf(c) >= 0, c, "_"c)).ToArray).Trim
                    shot.Save(Path.Combine(folder, If(fileName = String.Empty, Name, fileName) & ".png"), System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End If
            LastShown = Me
            Close()
            Return DialogResult.OK
        End Function

    End Class

    ''' <summary>A banner: an image, a bold title and a description line, with an optional border.</summary>
    Public Class RALNONOMessagePanel
        Inherits Control

        Private _image As Image
        Private _title As String = String.Empty
        Private _description As String = String.Empty
        Private _showBorder As Boolean
        Private _innerPadding As Padding

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(ByVal value As Image)
                _image = value
                Invalidate()
            End Set
        End Property

        Public Property MessageTitle As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                _title = value
                Invalidate()
            End Set
        End Property

        Public Property MessageDescription As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
                Invalidate()
            End Set
        End Property

        Public Property ShowBorder As Boolean
            Get
                Return _showBorder
            End Get
            Set(ByVal value As Boolean)
                _showBorder = value
                Invalidate()
            End Set
        End Property

        Public Property InnerPadding As Padding
            Get
                Return _innerPadding
            End Get
            Set(ByVal value As Padding)
                _innerPadding = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim area As New Rectangle(Padding.Left, Padding.Top, Width - Padding.Horizontal - 1, Height - Padding.Vertical - 1)
            If _showBorder Then e.Graphics.DrawRectangle(SystemPens.ControlDark, area)
            area = New Rectangle(area.Left + _innerPadding.Left + 1, area.Top + _innerPadding.Top + 1, area.Width - _innerPadding.Horizontal - 2, area.Height - _innerPadding.Vertical - 2)
            If _image IsNot Nothing Then
                Dim side As Integer = Math.Min(Math.Min(_image.Height, _image.Width), area.Height)
                e.Graphics.DrawImage(_image, area.Left, area.Top + (area.Height - side) \ 2, side, side)
                area = New Rectangle(area.Left + side + 6, area.Top, area.Width - side - 6, area.Height)
            End If
            Using bold As New Font(Font, FontStyle.Bold)
                TextRenderer.DrawText(e.Graphics, _title, bold, area, ForeColor, TextFormatFlags.Left Or TextFormatFlags.Top Or TextFormatFlags.EndEllipsis)
                Dim titleHeight As Integer = TextRenderer.MeasureText(If(_title = String.Empty, " ", _title), bold).Height
                TextRenderer.DrawText(e.Graphics, _description, Font, New Rectangle(area.Left, area.Top + titleHeight, area.Width, area.Height - titleHeight), ForeColor, TextFormatFlags.Left Or TextFormatFlags.Top Or TextFormatFlags.EndEllipsis)
            End Using
        End Sub

    End Class

End Namespace
