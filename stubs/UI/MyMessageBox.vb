' Stand-in for the host's message boxes (Obtaza.Windows.Forms.MyMessageBox), with an unattended switch for console runs and tests.
Imports System.Windows.Forms

Namespace Obtaza.Windows.Forms

    ''' <summary>
    ''' Modal information and error boxes. When the environment variable DTS_UNATTENDED is set (non-empty), nobody
    ''' is there to click: the text goes to the console instead. Either way it is added to Shown.
    ''' </summary>
    Public NotInheritable Class MyMessageBox

        Private Sub New()
        End Sub

        ''' <summary>The texts shown so far, oldest first.</summary>
        Public Shared ReadOnly Shown As New List(Of String)

        Public Shared ReadOnly Property Unattended As Boolean
            Get
                Return Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DTS_UNATTENDED"))
            End Get
        End Property

        Public Shared Function Show(ByVal text As String) As DialogResult
            Return Display(text, "[info] ", "Information", MessageBoxIcon.Information)
        End Function

        Public Shared Function ErrorBox(ByVal text As String) As DialogResult
            Return Display(text, "[error] ", "Error", MessageBoxIcon.Error)
        End Function

        Private Shared Function Display(ByVal text As String, ByVal prefix As String, ByVal caption As String, ByVal icon As MessageBoxIcon) As DialogResult
            Shown.Add(text)
            If Unattended Then
                Console.Out.WriteLine(prefix & text)
                Return DialogResult.OK
            End If
            Return MessageBox.Show(text, caption, MessageBoxButtons.OK, icon)
        End Function

    End Class

End Namespace
