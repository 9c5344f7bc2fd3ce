' The host's part and no more: opens a shop database, signs in and runs one job of the module by
' name, as the host's menu would.
Imports Obtaza.Connect.Franchise.DTS
Imports Obtaza.Connect.Franchise.PersistentObjects

Module Program

    ''' <summary>
    ''' Entry point whose return value is the process exit code: 2 for a usage error, 1 when opening
    ''' the session or running the job throws, and 0 otherwise.
    ''' </summary>
    <STAThread>
    Function Main(ByVal args As String()) As Integer
        ' Only the database and the job name are checked here. A job given too few arguments fails
        ' when it indexes jobArgs, and Main catches that and returns 1.
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: DTSHost.exe <shop database> <job> [arguments]")
            Console.Error.WriteLine("jobs: ImportVALVIDORFile <file> <invoice no> <invoice date> <EDI supplier code>")
            Console.Error.WriteLine("      ImportBelritixWarehouseFile <file> <invoice no> <invoice date> <EDI supplier code>")
            Console.Error.WriteLine("      ImportVALVIDORDeliveryFile <file> [file ...]")
            Console.Error.WriteLine("      ImportMelrirelFiles <folder> <EDI supplier code> | ImportMelrirelFile <file> <EDI supplier code>")
            Console.Error.WriteLine("      GetEDISupplierFromFile <file> | EDIFileImportCollection <folder>")
            Console.Error.WriteLine("      ImportPurchaseOrders | ImportPurchaseInvoices | ImportPriceHistoryDetails | ImportSuppliers")
            Console.Error.WriteLine("      ImportStockItems | ImportStockItems_Initialize | ImportStockItems_Initialize2")
            Console.Error.WriteLine("      ValidateInvoiceLinesIncorrectlyMapped | RunStockItemsCleanUp")
            Return 2
        End If
        Try
            ' The Finally block below calls CloseSession on every path, including when OpenSession
            ' itself threw.
            Obtaza.Connect.Component.OpenSession(args(0))
            ' Everything after the job name goes to the job. For example, "shop.db
            ' ImportMelrirelFile a.csv X1" gives jobArgs {"a.csv", "X1"}.
            RunJob(args(1), args.Skip(2).ToArray())
            Return 0
        Catch ex As Exception
            ' Only the exception's message is printed, so the report for an unknown job reads "Foo
            ' failed: unknown job Foo".
            Console.Error.WriteLine("{0} failed: {1}", args(1), ex.Message)
            Return 1
        Finally
            Obtaza.Connect.Component.CloseSession()
        End Try
    End Function

    Private Sub RunJob(ByVal job As String, ByVal jobArgs As String())
        Select Case job
            Case "ImportVALVIDORFile"
                ' Arguments are evaluated left to right, so a date that Date.Parse rejects (under
                ' the current culture) or an unknown supplier code throws before the import
                ' starts.
                Report(Component.ImportVALVIDORFile(jobArgs(0), jobArgs(1), Date.Parse(jobArgs(2)), Supplier(jobArgs(3))))
            Case "ImportBelritixWarehouseFile"
                Report(Component.ImportBelritixWarehouseFile(jobArgs(0), jobArgs(1), Date.Parse(jobArgs(2)), Supplier(jobArgs(3))))
            Case "ImportVALVIDORDeliveryFile"
                ' Every argument is taken as a file name, and nothing is reported afterwards.
                Component.ImportVALVIDORDeliveryFile(jobArgs)
            Case "ImportMelrirelFiles"
                Report(Component.ImportMelrirelFiles(jobArgs(0), Supplier(jobArgs(1))))
            Case "ImportMelrirelFile"
                Report(Component.ImportMelrirelFile(jobArgs(0), Supplier(jobArgs(1))))
            Case "GetEDISupplierFromFile"
                Dim found As EDISupplier = Component.GetEDISupplierFromFile(jobArgs(0))
                ' A file that yields no EDI supplier prints a placeholder instead of a code.
                Console.WriteLine(If(found Is Nothing, "(no EDI supplier)", found.FCEDISupplierCode))
            Case "EDIFileImportCollection"
                ' The collection is built from the folder. Each entry prints one tab-separated
                ' line: file name without folder, supplier code, invoice number and status text.
                For Each item As EDIFileImport In New EDIFileImportCollection(jobArgs(0))
                    Console.WriteLine("{0}" & vbTab & "{1}" & vbTab & "{2}" & vbTab & "{3}", IO.Path.GetFileName(item.FileName), item.EDISupplierCode, item.InvoiceNumber, item.StatusString)
                Next
            ' These jobs take no arguments, and any extra ones are ignored.
            Case "ImportPurchaseOrders" : Component.ImportPurchaseOrders()
            Case "ImportPurchaseInvoices" : Component.ImportPurchaseInvoices()
            Case "ImportPriceHistoryDetails" : Component.ImportPriceHistoryDetails()
            Case "ImportSuppliers" : Component.ImportSuppliers()
            Case "ImportStockItems" : Component.ImportStockItems()
            Case "ImportStockItems_Initialize" : Component.ImportStockItems_Initialize()
            Case "ImportStockItems_Initialize2" : Component.ImportStockItems_Initialize2()
            Case "ValidateInvoiceLinesIncorrectlyMapped" : Component.ValidateInvoiceLinesIncorrectlyMapped()
            Case "RunStockItemsCleanUp" : Component.RunStockItemsCleanUp()
            Case Else
                ' This exception reaches Main's handler, which makes the exit code 1.
                Throw New ArgumentException("unknown job " & job)
        End Select
    End Sub

    ''' <summary>
    ''' Turns a lookup that finds nothing into an ArgumentException naming the code, so the job
    ''' stops before it runs with no supplier.
    ''' </summary>
    Private Function Supplier(ByVal code As String) As EDISupplier
        Dim found As EDISupplier = EDISuppliers.Fetch(code)
        If found Is Nothing Then Throw New ArgumentException("no EDI supplier " & code)
        Return found
    End Function

    ''' <summary>
    ''' A Nothing result prints nothing. Otherwise the single invoice is wrapped in a one-item
    ''' collection and goes through the overload below.
    ''' </summary>
    Private Sub Report(ByVal invoice As SupplierInvoice)
        If invoice IsNot Nothing Then Report(New SupplierInvoices From {invoice})
    End Sub

    ''' <summary>
    ''' Prints one line for each document of each invoice, with both totals to two decimals. For
    ''' example, a net of 12.5 prints as 12.50.
    ''' </summary>
    Private Sub Report(ByVal invoices As SupplierInvoices)
        For Each invoice As SupplierInvoice In invoices
            For Each doc As InvoiceCredit In invoice.Documents
                Console.WriteLine("document {0} {1} {2}: net {3:0.00} tax {4:0.00}", doc.DocumentType, doc.DocumentNumber, doc.FCSupplierCode, doc.TotalNetValue, doc.TotalTaxValue)
            Next
        Next
    End Sub

End Module
