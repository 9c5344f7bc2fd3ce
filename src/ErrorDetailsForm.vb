' Fills the details dialog from one DTSException and picks a warning or error title and icon.
Imports Obtaza.Connect.Common

Public Class ErrorDetailsForm

  Public Sub InitializeForm(ByVal exceptionOrWarning As DTSException)
    MyBase.InitializeForm(RALNONOModules.DirectToStock)

    ' This checks the exact runtime type, so a class derived from DTSWarning is shown as an error.
    If exceptionOrWarning.GetType Is GetType(DTSWarning) Then
      Me.Text = "DTS Warning Details"
      RalnonoMessagePanel1.MessageTitle = "Warning Details"
      RalnonoMessagePanel1.Image = My.Resources.Symbol_Exclamation.ToBitmap
    Else
      Me.Text = "DTS Error Details"
      RalnonoMessagePanel1.MessageTitle = "Error Details"
      RalnonoMessagePanel1.Image = My.Resources.Symbol_Error.ToBitmap
    End If

    RalnonoMessagePanel1.MessageDescription = String.Format("Supplier A/C: {0} - Doc. No.: {1}", exceptionOrWarning.SupplierCode, exceptionOrWarning.DocumentNumber)
    TextBox1.Text = exceptionOrWarning.Message
  End Sub

End Class
