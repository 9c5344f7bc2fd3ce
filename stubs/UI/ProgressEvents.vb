' Stand-in for the host's progress contract (Obtaza.Windows.Forms): ISupportProgress and its event arguments.

Namespace Obtaza.Windows.Forms

    ''' <summary>A long job that reports its steps to a progress display.</summary>
    Public Interface ISupportProgress
        Event ProcessStart(sender As Object, e As EventArgs)
        Event ProcessEnd(sender As Object, e As EventArgs)
        Event StepStart(sender As Object, e As StepStartEventArgs)
        Event StepEnd(sender As Object, e As StepEndEventArgs)
        Event StepError(sender As Object, e As StepErrorEventArgs)
        Event StepWarning(sender As Object, e As StepWarningEventArgs)
        Event StepProgress(sender As Object, e As StepProgressEventArgs)
        Sub RaiseProcessStartEvent()
        Sub RaiseProcessEndEvent()
        Function RaiseStepStartEvent(stepName As String) As StepStartEventArgs
        Sub RaiseStepEndEvent(args As StepStartEventArgs)
        Sub RaiseStepErrorEvent(args As StepStartEventArgs, helpText As String)
        Sub RaiseStepWarningEvent(args As StepStartEventArgs, helpText As String)
        Sub RaiseStepProcessEvent(args As StepStartEventArgs, recordNo As Integer, totalRecords As Integer)
        Function GetDescription() As String
        Function GetTitle() As String
        Function GetDataSource() As Object
    End Interface

    Public Class StepStartEventArgs
        Inherits EventArgs

        Public Sub New(ByVal stepNo As Integer, ByVal stepName As String)
            Me.StepNo = stepNo
            Me.StepName = stepName
        End Sub

        Public ReadOnly Property StepNo As Integer
        Public ReadOnly Property StepName As String
        Public Property AllowCancel As Boolean
    End Class

    Public Class StepEndEventArgs
        Inherits EventArgs

        Public Sub New(ByVal stepNo As Integer, ByVal succeeded As Boolean, ByVal cancelled As Boolean)
            Me.StepNo = stepNo
            Me.Succeeded = succeeded
            Me.Cancelled = cancelled
        End Sub

        Public ReadOnly Property StepNo As Integer
        Public ReadOnly Property Succeeded As Boolean
        Public ReadOnly Property Cancelled As Boolean
    End Class

    Public Class StepErrorEventArgs
        Inherits EventArgs

        Public Sub New(ByVal stepNo As Integer, ByVal title As String, ByVal helpText As String)
            Me.StepNo = stepNo
            Me.Title = title
            Me.HelpText = helpText
        End Sub

        Public ReadOnly Property StepNo As Integer
        Public ReadOnly Property Title As String
        Public ReadOnly Property HelpText As String
    End Class

    Public Class StepWarningEventArgs
        Inherits EventArgs

        Public Sub New(ByVal stepNo As Integer, ByVal title As String, ByVal helpText As String)
            Me.StepNo = stepNo
            Me.Title = title
            Me.HelpText = helpText
        End Sub

        Public ReadOnly Property StepNo As Integer
        Public ReadOnly Property Title As String
        Public ReadOnly Property HelpText As String
    End Class

    Public Class StepProgressEventArgs
        Inherits EventArgs

        Public Sub New(ByVal stepArgs As StepStartEventArgs, ByVal recordNo As Integer, ByVal totalRecords As Integer)
            Me.StepArgs = stepArgs
            Me.RecordNo = recordNo
            Me.TotalRecords = totalRecords
        End Sub

        Public ReadOnly Property StepArgs As StepStartEventArgs
        Public ReadOnly Property RecordNo As Integer
        Public ReadOnly Property TotalRecords As Integer
    End Class

End Namespace
