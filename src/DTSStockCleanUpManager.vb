' Deletes the active company's stock items that appear in no invoice or credit line and no
' purchase order line, and never deletes items from the PriceHistory source. RemoveUnsedStockItems
' raises the progress events and runs base initialisation before RemoveUnsedStockItemsInternal
' scans the items from GetStockItemsToScan. Items that are kept have their FCNominalAccountID
' reset to 0 when it is positive but NominalInfo is Nothing. A failure on one item is recorded as
' a DTSException and the scan continues. The deletion count is kept in _deletedRecords.
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Franchise

Public Class DTSStockCleanUpManager : Inherits ManagerBase

#Region "Overridden properties"
    Public Overrides ReadOnly Property ImportType() As ManagerBase.ImportTypeEnumX
        Get
            Return ManagerBase.ImportTypeEnumX.StockItemsCleanUp
        End Get
    End Property

    Public Overrides ReadOnly Property ProgressFormDescription() As String
        Get
            Return "Please wait while the program scans the stock items to find unused items"
        End Get
    End Property

    Public Overrides ReadOnly Property ProgressFormTitle() As String
        Get
            Return "Removing unused stock items"
        End Get
    End Property
    ''' <summary>
    ''' Reset at the start of each scan, so it counts only the deletions from the latest run.
    ''' </summary>
    Private _deletedRecords As Integer = 0
    Public ReadOnly Property DeletedRecords() As Integer
        Get
            Return _deletedRecords
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns True whenever initialisation succeeds, even if some items failed. Per-item failures
    ''' show only in the error and warning counts.
    ''' </summary>
    Public Function RemoveUnsedStockItems() As Boolean

        Dim stepArgs As Obtaza.Windows.Forms.StepStartEventArgs = Nothing

        Try
            Me.RaiseProcessStartEvent()
            MyBase._currentStep = -1
            'Writes the start message to the progress bar
            stepArgs = Me.RaiseStepStartEvent(String.Format("{0} Stock Item clean-up process started...", Component.IntegratedTillSystemName))

            If Me.InitializeImportInternal() = False Then
                Me.RaiseStepErrorEvent(stepArgs, "Process failed!")
                Return False
            End If

            Me.RemoveUnsedStockItemsInternal(stepArgs)

            'Checks if the process produced warnings or errors
            If Me.HasWarnings Or Me.HasErrors Then
                ' When either warnings or errors exist, both counts are reported, even if one of
                ' them is zero.
                Me.RaiseStepWarningEvent(stepArgs, String.Format("{0} Warnings", Me.Warnings.Count))
                Me.RaiseStepWarningEvent(stepArgs, String.Format("{0} Errors", Me.Errors.Count))
            Else
                Me.RaiseStepEndEvent(stepArgs)
            End If

            Return True

        Catch ex As Exception
            Me.RaiseStepErrorEvent(stepArgs, ex.Message)
            Throw ex
        Finally
            Me.RaiseProcessEndEvent()
        End Try

    End Function


    ''' <summary>
    ''' Two kinds of progress are reported. Each deletion advances deleteStepArgs to _deletedRecords
    ''' of the total, and the scan count advances the caller's step every 100 items.
    ''' </summary>
    Private Sub RemoveUnsedStockItemsInternal(ByVal args As Obtaza.Windows.Forms.StepStartEventArgs)

        Dim deleteStepArgs As Obtaza.Windows.Forms.StepStartEventArgs = Me.RaiseStepStartEvent("deleted items:")
        Try
            'Get Stock Items to remove
            Dim itemsToScan As StockItems = Me.GetStockItemsToScan
            Dim scannedCount As Integer = 0
            Dim totalItems As Integer = itemsToScan.Count
            _deletedRecords = 0

            'Initialises the transaction line classes
            Dim invoiceCreditLines As New InvoiceCreditLines
            Dim orderLines As New PurchaseOrderLines

            For Each item As StockItem In itemsToScan
                Try
                    'Price history items are never removed
                    If item.SourceID = FCStockItemSourceEnum.PriceHistory Then
                        ' The query in GetStockItemsToScan already leaves out this source, so this
                        ' check skips any such item that still appears.
                        Continue For
                    End If

                    'We don't remove any item that is used in at least one transaction
                    Dim isUnused As Boolean = False
                    ' Purchase order lines are queried only when no invoice or credit line is
                    ' found. An item counts as unused only when both lookups find nothing.
                    If Not invoiceCreditLines.LoadByStockItemID(item.FCStockItemID) Then
                        If Not orderLines.LoadByStockItemID(item.FCStockItemID) Then
                            isUnused = True
                        End If
                    End If

                    If isUnused Then
                        'Remove the item from the database
                        _deletedRecords += 1
                        itemsToScan.Delete(item.FCStockItemID)
                        Me.RaiseStepProcessEvent(deleteStepArgs, _deletedRecords, totalItems)
                    Else
                        'Checks if the item contains Nominal ID, which indicates it contains a match
                        If item.FCNominalAccountID > 0 Then
                            ' A positive FCNominalAccountID whose NominalInfo resolves to Nothing
                            ' is reset to 0 and saved.
                            If item.NominalInfo Is Nothing Then
                                'FC Nominal Account is cleared when it doesn't have a match 
                                item.FCNominalAccountID = 0
                                item.Update()
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' The error is keyed by the item's supplier code and display text.
                    Me.AddDTSException(New DTSException(item.FCSupplierCode, item.DisplayText, ex))
                    Me.RaiseStepErrorEvent(args, ex.Message)
                Finally
                    scannedCount += 1
                    'Updates the progress dialog every 100 lines
                    If scannedCount Mod 100 = 0 Then
                        ' For example, with 250 items the scan is reported at 100 and 200, and no
                        ' final report is made for the last 50.
                        Me.RaiseStepProcessEvent(args, scannedCount, totalItems)
                    End If
                End Try
            Next

        Catch ex As Exception
            Throw ex
        Finally
            ' The deletion step is ended in Finally, so it closes even when the scan throws.
            Me.RaiseStepEndEvent(deleteStepArgs)
        End Try
    End Sub

    'Gets the Stock items that match the selected criteria
    Private Function GetStockItemsToScan() As StockItems
        ' For example, with company 5 the query reads "select * from [FCStockItem2] where
        ' CompanyID=5 and SourceID<>" followed by the Int16 value of the PriceHistory source.
        Dim SQL As String = "select * from {0} where {1}={2} and {3}<>{4}"
        SQL = String.Format(SQL, "[FCStockItem2]", _
                            "CompanyID", Component.ActiveCompanyId, _
                            "SourceID", Convert.ToInt16(FCStockItemSourceEnum.PriceHistory))

        Dim itemsToScan As New StockItems
        itemsToScan.LoadBySQL(SQL)

        Return itemsToScan
    End Function

End Class
