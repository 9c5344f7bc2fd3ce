' Holds one incoming supplier file's state for an import list. The constructor derives a supplier
' from the file and a default invoice number from its name. The caller then sets the import
' manager, the exception and the response message as the import runs. ResponseIcon and
' StatusString read that state to show the outcome, and EDIFileImportCollection builds one entry
' per matching file in a folder.
Imports System.IO
Imports Obtaza.Connect.Franchise.Component
Imports Obtaza.Connect.Franchise.PersistentObjects

Public Class EDIFileImport
    Public Const FIELD_FileName As String = "FileName"
    Private _fileName As String
    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property

    Public Const FIELD_EDISupplier As String = "EDISupplier"
    Private _ediSupplier As EDISupplier
    Public Property EDISupplier As EDISupplier
        Get
            Return _ediSupplier
        End Get
        Set(value As EDISupplier)
            _ediSupplier = value
        End Set
    End Property

    ''' <summary>
    ''' A read-through view of EDISupplier. The getter returns an empty string when no supplier is
    ''' set. The setter replaces the whole supplier object with what EDISuppliers.Fetch returns for
    ''' the given code, rather than storing the text.
    ''' </summary>
    Public Const FIELD_EDISupplierCode As String = "EDISupplierCode"
    Public Property EDISupplierCode As String
        Get
            If _ediSupplier Is Nothing Then
                Return String.Empty
            Else
                Return _ediSupplier.FCEDISupplierCode
            End If
        End Get
        Set
            _ediSupplier = EDISuppliers.Fetch(value)
        End Set
    End Property

    Public Const FIELD_InvoiceNumber As String = "InvoiceNumber"
    Private _invoiceNumber As String
    Public Property InvoiceNumber As String
        Get
            Return _invoiceNumber
        End Get
        Set
            _invoiceNumber = Value
        End Set
    End Property

    Public Const FIELD_InvoiceDate As String = "InvoiceDate"
    ''' <summary>
    ''' Defaults to the date the instance is created, not to a date read from the file.
    ''' </summary>
    Private _invoiceDate As Date = Date.Today
    Public Property InvoiceDate As Date
        Get
            Return _invoiceDate
        End Get
        Set
            _invoiceDate = Value
        End Set
    End Property

    Public Const FIELD_ResponseMessage As String = "ResponseMessage"
    Private _responseMessage As String
    Public Property ResponseMessage As String
        Get
            Return _responseMessage
        End Get
        Set(value As String)
            _responseMessage = value
        End Set
    End Property

    Public Const FIELD_ResponseIcon As String = "ResponseIcon"
    ''' <summary>
    ''' Chooses an icon by precedence: a stored exception wins, then manager errors, then manager
    ''' warnings, then a check mark. With no exception and no manager assigned yet, a blank icon is
    ''' shown.
    ''' </summary>
    Public ReadOnly Property ResponseIcon As Image
        Get
            If HasException Then
                Return My.Resources.Symbol_Error.ToBitmap
            ElseIf ImportManager IsNot Nothing Then

                If ImportManager.HasErrors Then
                    Return My.Resources.Symbol_Error.ToBitmap
                ElseIf ImportManager.HasWarnings Then
                    Return My.Resources.Symbol_Exclamation.ToBitmap
                Else
                    Return My.Resources.Symbol_Check.ToBitmap
                End If

            Else
                Return My.Resources.Icon_Blank.ToBitmap
            End If
        End Get
    End Property

    Private _importManager As SupplierInvoiceManagerBase
    Public Property ImportManager As SupplierInvoiceManagerBase
        Get
            Return _importManager
        End Get
        Set
            _importManager = value
        End Set
    End Property

    Private _imported As Boolean = False
    Public Property Imported As Boolean
        Get
            Return _imported
        End Get
        Set
            _imported = value
        End Set

    End Property

    Private _error As Exception
    Public Property Exception As Exception
        Get
            Return _error
        End Get
        Set
            _error = value
        End Set
    End Property

    Public Const FIELD_HasException As String = "HasException"
    ''' <summary>
    ''' True as soon as Exception holds any non-Nothing value; StatusString and ResponseIcon both
    ''' depend on it.
    ''' </summary>
    Public ReadOnly Property HasException As Boolean
        Get
            Return _error IsNot Nothing
        End Get
    End Property

    Private _companyID As String

    Public Const FIELD_StatusString As String = "StatusString"
    ''' <summary>
    ''' Only the exception is consulted, so a file whose manager reported errors still reads Ready
    ''' for import.
    ''' </summary>
    Public ReadOnly Property StatusString As String
        Get
            If HasException Then
                Return "Failed"
            Else
                Return "Ready for import"
            End If
        End Get
    End Property

    Public ReadOnly Property CompanyID As Object
        Get
            Return _companyID
        End Get
    End Property

    ''' <summary>
    ''' The invoice number starts as the file name without folder or extension, e.g.
    ''' C:\In\INV1001.xml gives INV1001. The supplier is looked up from the file at construction
    ''' time.
    ''' </summary>
    Public Sub New(filename As String)
        _fileName = filename
        _ediSupplier = Component.GetEDISupplierFromFile(filename)
        _invoiceNumber = Path.GetFileNameWithoutExtension(filename)
    End Sub
End Class

Public Class EDIFileImportCollection
    Inherits Generic.List(Of EDIFileImport)

    Public Sub New()
        ' Default constructor
    End Sub

    ''' <summary>
    ''' Only the top level of folderPath is searched. Files are added grouped by extension: all CSV
    ''' first, then XML, then EDI, each group in the order GetFiles returns them. Each constructor
    ''' call runs the supplier lookup, so it runs once per file while the collection is built.
    ''' </summary>
    Public Sub New(folderPath As String)
        ' Load CSV files
        For Each file As String In IO.Directory.GetFiles(folderPath, "*.csv")
            Me.Add(New EDIFileImport(file))
        Next

        ' Load XML files
        For Each file As String In IO.Directory.GetFiles(folderPath, "*.xml")
            Me.Add(New EDIFileImport(file))
        Next

        ' Load EDI files
        For Each file As String In IO.Directory.GetFiles(folderPath, "*.edi")
            Me.Add(New EDIFileImport(file))
        Next
    End Sub
End Class
