' Stand-in for the host's progress window (Obtaza.Windows.Forms.ProgressGrid): lists the steps a job reports.
Imports System.Windows.Forms

Namespace Obtaza.Windows.Forms

    ''' <summary>
    ''' Follows an ISupportProgress source: it shows itself (non-modal) when the source starts, lists every step
    ''' with its state and progress, and goes on Close(). Its handlers never throw, as an exception there would
    ''' abort the job that raised the event.
    ''' </summary>
    Public Class ProgressGrid
        Inherits Form

        Private ReadOnly _source As ISupportProgress
        Private ReadOnly _steps As New Dictionary(Of Integer, ListViewItem)
        Private ReadOnly _title As New Label With {.Dock = DockStyle.Top, .Height = 22, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
        Private ReadOnly _description As New Label With {.Dock = DockStyle.Top, .Height = 34}
        Private ReadOnly _stepName As New Label With {.Dock = DockStyle.Top, .Height = 18}
        Private ReadOnly _bar As New ProgressBar With {.Dock = DockStyle.Top, .Height = 18, .Maximum = 100}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HeaderStyle = ColumnHeaderStyle.Nonclickable}
        Private _extendedView As Boolean
        Private _running As Boolean
        Private _closingByCode As Boolean

        Public Sub New(ByVal source As ISupportProgress)
            _source = source
            Text = "Progress"
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(560, 114)
            Padding = New Padding(8)
            _list.Columns.Add("Step", 200)
            _list.Columns.Add("State", 70)
            _list.Columns.Add("Progress", 110)
            _list.Columns.Add("Details", 400)
            _list.Visible = False
            Controls.Add(_list)
            Controls.Add(_bar)
            Controls.Add(_stepName)
            Controls.Add(_description)
            Controls.Add(_title)
            AddHandler source.ProcessStart, AddressOf OnProcessStart
            AddHandler source.ProcessEnd, AddressOf OnProcessEnd
            AddHandler source.StepStart, AddressOf OnStepStart
            AddHandler source.StepEnd, AddressOf OnStepEnd
            AddHandler source.StepError, AddressOf OnStepError
            AddHandler source.StepWarning, AddressOf OnStepWarning
            AddHandler source.StepProgress, AddressOf OnStepProgress
        End Sub

        ''' <summary>Whether the user may close the window while the job runs.</summary>
        Public Property AllowCancel As Boolean

        ''' <summary>Whether the user is asked to confirm before the window closes.</summary>
        Public Property ConfirmOnClose As Boolean

        ''' <summary>Shows the list of steps under the progress bar.</summary>
        Public Property ExtendedView As Boolean
            Get
                Return _extendedView
            End Get
            Set(ByVal value As Boolean)
                _extendedView = value
                _list.Visible = value
                ClientSize = New Size(If(value, 800, 560), If(value, 360, 114))
            End Set
        End Property

        ''' <summary>Closes the window; on one never shown it only frees it.</summary>
        Public Shadows Sub Close()
            _closingByCode = True
            If Visible Then MyBase.Close() Else Dispose()
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            If Not _closingByCode AndAlso e.CloseReason = CloseReason.UserClosing Then
                If _running AndAlso Not AllowCancel Then
                    e.Cancel = True
                ElseIf ConfirmOnClose Then
                    e.Cancel = MessageBox.Show("Close the progress window?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes
                End If
            End If
            MyBase.OnFormClosing(e)
        End Sub

        Private Sub EnsureShown()
            If IsDisposed OrElse Visible Then Return
            _title.Text = If(_source.GetTitle(), String.Empty)
            _description.Text = If(_source.GetDescription(), String.Empty)
            If _title.Text <> String.Empty Then Text = _title.Text
            Show()
        End Sub

        Private Sub Repaint()
            If Visible Then
                Refresh()
                Application.DoEvents()
            End If
        End Sub

        Private Function StepRow(ByVal stepNo As Integer, ByVal name As String) As ListViewItem
            Dim item As ListViewItem = Nothing
            If Not _steps.TryGetValue(stepNo, item) Then
                item = New ListViewItem(New String() {name, String.Empty, String.Empty, String.Empty})
                _list.Items.Add(item)
                _steps(stepNo) = item
            End If
            Return item
        End Function

        Private Sub SetState(ByVal item As ListViewItem, ByVal state As String, ByVal details As String)
            item.SubItems(1).Text = state
            If Not String.IsNullOrEmpty(details) Then
                item.SubItems(3).Text = If(item.SubItems(3).Text = String.Empty, details, item.SubItems(3).Text & " | " & details)
            End If
            item.EnsureVisible()
        End Sub

        Private Sub OnProcessStart(ByVal sender As Object, ByVal e As EventArgs)
            Try
                _running = True
                EnsureShown()
                Repaint()
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        End Sub

        Private Sub OnProcessEnd(ByVal sender As Object, ByVal e As EventArgs)
            Try
                _running = False
                If IsDisposed Then Return
                _bar.Value = _bar.Maximum
                Repaint()
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        End Sub

        Private Sub OnStepStart(ByVal sender As Object, ByVal e As StepStartEventArgs)
            Try
                _running = True
                EnsureShown()
                If IsDisposed Then Return
                _steps.Remove(e.StepNo)
                SetState(StepRow(e.StepNo, e.StepName), "Running", Nothing)
                _bar.Value = 0
                _stepName.Text = e.StepName
                Repaint()
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        End Sub

        Private Sub OnStepProgress(ByVal sender As Object, ByVal e As StepProgressEventArgs)
            Try
                If IsDisposed Then Return
                Dim total As Integer = Math.Max(e.TotalRecords, e.RecordNo)
                Dim percent As Integer = If(total > 0, CInt(Math.Min(100L, Math.Max(0L, CLng(e.RecordNo) * 100L \ total))), 0)
                _bar.Value = percent
                StepRow(e.StepArgs.StepNo, e.StepArgs.StepName).SubItems(2).Text = String.Format("{0} / {1} ({2}%)", e.RecordNo, e.TotalRecords, percent)
                Repaint()
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        End Sub

        Private Sub OnStepEnd(ByVal sender As Object, ByVal e As StepEndEventArgs)
            Try
                If IsDisposed Then Return
                Dim item As ListViewItem = StepRow(e.StepNo, String.Empty)
                ' A step that reported a warning or an error keeps that state.
                If item.SubItems(1).Text = "Running" OrElse item.SubItems(1).Text = String.Empty Then
                    SetState(item, If(e.Cancelled, "Cancelled", If(e.Succeeded, "Done", "Failed")), Nothing)
                End If
                _bar.Value = _bar.Maximum
                Repaint()
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        End Sub

        Private Sub OnStepWarning(ByVal sender As Object, ByVal e As StepWarningEventArgs)
            Try
                If IsDisposed Then Return
                Dim item As ListViewItem = StepRow(e.StepNo, e.Title)
                SetState(item, If(item.SubItems(1).Text = "Failed", "Failed", "Warning"), e.HelpText)
                Repaint()
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        End Sub

        Private Sub OnStepError(ByVal sender As Object, ByVal e As StepErrorEventArgs)
            Try
                If IsDisposed Then Return
                SetState(StepRow(e.StepNo, e.Title), "Failed", e.HelpText)
                Repaint()
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        End Sub

    End Class

End Namespace
