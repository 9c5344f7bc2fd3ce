' Stand-in for the host's persistent objects: suppliers, EDI suppliers and the company's franchise parameters.
Imports Obtaza.Connect.Database
Imports Obtaza.Data.Core

Namespace Obtaza.Connect.Franchise.PersistentObjects

    ''' <summary>The company's suppliers (table FCSupplier). A blank code never matches: it means "not set".</summary>
    Public Class Suppliers
        Inherits PersistentCollection(Of Supplier)

        Public Function LoadByFCSupplierCode(ByVal code As String) As Boolean
            Return LoadByCode("FCSupplierCode", code)
        End Function

        ''' <summary>Suppliers known to the wholesaler by that code (the wholesaler's own code for them).</summary>
        Public Function LoadByVALVIDORSupplierCode(ByVal code As String) As Boolean
            Return LoadByCode("VALVIDORSupplierCode", code)
        End Function

        ''' <summary>Suppliers named by that Supplier/Party reference in VALVIDOR delivery files.</summary>
        Public Function LoadByVALVIDORDeliveryPartyCode(ByVal code As String) As Boolean
            Return LoadByCode("VALVIDORDeliveryPartyCode", code)
        End Function

        Private Function LoadByCode(ByVal column As String, ByVal code As String) As Boolean
            code = If(code, String.Empty).Trim
            If code = String.Empty Then
                Clear()
                Return False
            End If
            Return LoadWhere(column & " = @p0", code)
        End Function

        Public Shared Function FetchSupplierByVALVIDORCode(ByVal code As String) As Supplier
            Dim list As New Suppliers
            Return If(list.LoadByVALVIDORSupplierCode(code), list(0), Nothing)
        End Function

        Public Shared Function FetchSupplierByConsolidatedCode(ByVal code As String) As Supplier
            Dim list As New Suppliers
            Return If(list.LoadByCode("ConsolidatedSupplierCode", code), list(0), Nothing)
        End Function

        ''' <summary>The FC code of the supplier the wholesaler knows by that code; the code itself when none.</summary>
        Public Shared Function GetFCSupplierCode(ByVal code As String) As String
            Dim found As Supplier = FetchSupplierByVALVIDORCode(code)
            Return If(found Is Nothing, code, found.FCSupplierCode)
        End Function

        ''' <summary>The FC code of the supplier with that consolidated reference; the code itself when none.</summary>
        Public Shared Function GetFCSupplierCodeByConsolidatedRef(ByVal code As String) As String
            Dim found As Supplier = FetchSupplierByConsolidatedCode(code)
            Return If(found Is Nothing, code, found.FCSupplierCode)
        End Function

    End Class

    Public Class Supplier
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCSupplier", "FCSupplierID")
        End Sub

        Public Property FCSupplierID As Long
        Public Property CompanyID As Integer
        Public Property FCSupplierCode As String
        ''' <summary>Set for wholesalers whose invoices come as EDI files (their till invoices are skipped).</summary>
        Public Property FCEDISupplierCode As String
        Public Property SupplierName As String
        Public Property SupplierShortName As String
        Public Property VALVIDORSupplierCode As String
        Public Property ConsolidatedSupplierCode As String
        ''' <summary>Multiplier applied to every incoming money value (1 for home suppliers).</summary>
        Public Property ExRate As Decimal = 1
        ''' <summary>Foreign supplier: no tax on its documents.</summary>
        Public Property IsForeing As Boolean
        Public Property AccountBalance As Decimal
        Public Property AddressLine1 As String
        Public Property AddressLine2 As String
        Public Property AddressLine3 As String
        Public Property AddressLine4 As String
        Public Property ContactName As String
        Public Property ContactPhoneNo As String
        Public Property ContactEmail As String
        Public Property SyncPrimaryKey As Long
        Public Property LoginName As String

        ''' <summary>A supplier needs its code, unique in the company, and a short name of at most 8 characters.</summary>
        Protected Overrides Sub Validate(ByVal broken As List(Of AvDataException))
            If FCSupplierCode.Trim = String.Empty Then
                broken.Add(New AvDataException(FieldOf("FCSupplierCode"), "The supplier code is required."))
            ElseIf CLng(DataServer.ExecuteScalar("select count(*) from FCSupplier where CompanyID = @p0 and FCSupplierCode = @p1 and FCSupplierID <> @p2",
                                                 CompanyID, FCSupplierCode, FCSupplierID)) > 0 Then
                broken.Add(New AvDataException(FieldOf("FCSupplierCode"), String.Format("Supplier code '{0}' is already used by another supplier.", FCSupplierCode)))
            End If
            If SupplierShortName.Length > 8 Then
                broken.Add(New AvDataException(FieldOf("SupplierShortName"), "The short name can have at most 8 characters."))
            End If
        End Sub

    End Class

    ''' <summary>The company's EDI suppliers (table FCEDISupplier), in the order they were set up.</summary>
    Public Class EDISuppliers
        Inherits PersistentCollection(Of EDISupplier)

        Public Shared Function Fetch(ByVal fcEDISupplierCode As String) As EDISupplier
            Return FetchWhere("FCEDISupplierCode = @p0", fcEDISupplierCode)
        End Function

    End Class

    ''' <summary>
    ''' A wholesaler that sends invoice files, with the expression that recognises its files.
    ''' FileCheckExpression is a list of KEY=VALUE settings separated by ";" (keys in any case,
    ''' spaces around keys and values ignored, entries without "=" ignored):
    '''   FORMAT=CELTRINO | EDIFACT   the file format (UBL XML or UN/EDIFACT); absent = the partner's own file
    '''   ID=sender id                Celtrino EndpointID / EDIFACT UNB sender (and NAD+SU code) of the supplier
    '''   NAME=text                   part of the file name, for files of no FORMAT (any case)
    '''   EXT=ext                     file extension, with or without the dot (any case)
    '''   any other KEY=number        a numeric setting, e.g. COL_COUNT=12 (columns of a Musgraves file)
    ''' e.g. "NAME=inv_;EXT=csv;COL_COUNT=12", "FORMAT=CELTRINO;ID=5012345678903", "FORMAT=EDIFACT;ID=5000000000001".
    ''' An empty expression: the file is never recognised automatically.
    ''' </summary>
    Public Class EDISupplier
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCEDISupplier", "FCEDISupplierID")
        End Sub

        Public Property FCEDISupplierID As Long
        Public Property CompanyID As Integer
        Public Property FCEDISupplierCode As String
        Public Property FileCheckExpression As String

        ''' <summary>The settings of FileCheckExpression, by key (any case).</summary>
        Private Function Settings() As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each entry As String In If(FileCheckExpression, String.Empty).Split(";"c)
                Dim at As Integer = entry.IndexOf("="c)
                If at > 0 Then result(entry.Substring(0, at).Trim) = entry.Substring(at + 1).Trim
            Next
            Return result
        End Function

        Private Function Setting(ByVal key As String) As String
            Dim value As String = Nothing
            Return If(Settings().TryGetValue(key, value), value, String.Empty)
        End Function

        Public ReadOnly Property IsCeltrino As Boolean
            Get
                Return Setting("FORMAT").Equals("CELTRINO", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsEDIFact As Boolean
            Get
                Return Setting("FORMAT").Equals("EDIFACT", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property CheckExpressionID As String
            Get
                Return Setting("ID")
            End Get
        End Property

        Public ReadOnly Property CheckExpression As String
            Get
                Return Setting("NAME")
            End Get
        End Property

        ''' <summary>The extension without its dot.</summary>
        Public ReadOnly Property CheckExpressionExt As String
            Get
                Return Setting("EXT").TrimStart("."c)
            End Get
        End Property

        Public Function GetExpressionAsInt(ByVal key As String, ByVal defaultValue As Integer) As Integer
            Dim value As Integer
            Return If(Integer.TryParse(Setting(key), value), value, defaultValue)
        End Function

    End Class

    ''' <summary>The company's franchise parameters (table FCParameter, one row a company).</summary>
    Public Class PersistentFCParameter
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCParameter", "FCParameterID")
        End Sub

        Public Property FCParameterID As Long
        Public Property CompanyID As Integer
        ''' <summary>The shop's key in the till staging tables.</summary>
        Public Property RetailShopCode As String
        Public Property ShopIsVATExempt As Boolean
        Public Property IntegrateWithConnectionsHub As Boolean
        ''' <summary>The shop's account number at the wholesaler, and a second accepted one.</summary>
        Public Property ClientAccountNo As String
        Public Property AlternativeClientAccountNo As String
        Public Property AllowStockItemFromSupplier As Boolean
        Public Property ApplyCustomAnalysisOnEPoSImport As Boolean
        Public Property ApplyCustomAnalysisOnSupplierImport As Boolean
        Public Property ArchivePath As String
        Public Property ConnectionsHubDatabaseName As String
        Public Property EDIImportCreateHeaderForEachFile As Boolean
        Public Property InvoiceImportNominalMapSource As FCInvoiceImportNominalMapSource
        Public Property WarehouseSupplierCode As String
        Public Property ExportPath As String

    End Class

End Namespace
