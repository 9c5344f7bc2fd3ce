''' <summary>
''' Non-fatal counterpart of the import error: it records a row's position with the supplier code,
''' document number and warning text given to DTSWarning. The importer throws it to skip a row and
''' collects it as a warning.
''' </summary>
Public Class SuppInvoiceMangerWarning
    Inherits DTSWarning

#Region " Private Fields "

    Protected _fileLineNumber As Integer

#End Region


#Region " Public Properties "

    Public ReadOnly Property FileLineNumber() As Integer
        Get
            Return _fileLineNumber
        End Get
    End Property

#End Region


#Region " Constructors "

    Public Sub New( _
                    ByVal fileLineNo As Integer, _
                    ByVal supplierCode As String, _
                    ByVal documentNumber As String, _
                    ByVal warningMessage As String)

        MyBase.New(supplierCode, documentNumber, warningMessage)
        Me._fileLineNumber = fileLineNo
    End Sub

#End Region

End Class
