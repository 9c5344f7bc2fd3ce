''' <summary>
''' Error raised for one row of a supplier invoice import. It carries the row's position together
''' with the supplier code, document number and message given to the DTSException base. The overload
''' taking an Exception passes on only its message, so the inner exception itself is not kept.
''' </summary>
Public Class SuppInvoiceMangerException
    Inherits DTSException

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
                    ByVal ex As Exception)

        Me.New(fileLineNo, supplierCode, documentNumber, ex.Message)
    End Sub

    Public Sub New( _
                    ByVal fileLineNo As Integer, _
                    ByVal supplierCode As String, _
                    ByVal documentNumber As String, _
                    ByVal errorMessage As String)

        MyBase.New(supplierCode, documentNumber, errorMessage)
        Me._fileLineNumber = fileLineNo
    End Sub

#End Region

End Class
