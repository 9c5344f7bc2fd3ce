' Imports pending price history records for the current retail shop into the franchise database
' and reports progress through the base class step events. TransferInHistory runs base
' initialisation and then TransferInPriceHistoryInternal, which takes each staged header in turn:
' CreatePriceHistoryHeader saves the header, then CreatePriceHistoryLines saves its lines,
' resolving or creating a stock item for each line. A staged record is deleted only after its
' header and all its lines are saved. When a DTSException occurs, the header created for that
' record is deleted and the error is added to the base error list. Nominal account problems are
' recorded as warnings, merged into one entry per supplier reference and import time.
Imports Obtaza.Connect.DTS
Imports Obtaza.Connect.Common
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Franchise
Imports Obtaza.CodeBase
Imports System.Data.SqlClient

''' <summary>
''' Management class to import Price History information 
''' </summary>
Public Class DTSPriceHistoryManager : Inherits ManagerBase

#Region " Overridden Class Properties "
    Public Overrides ReadOnly Property ProgressFormDescription() As String
        Get
            Return "Please wait while the program imports and validates the information from source tables"
        End Get
    End Property

    Public Overrides ReadOnly Property ProgressFormTitle() As String
        Get
            Return String.Format("Import {0} Price History Details", Component.IntegratedTillSystemName)
        End Get
    End Property

    Public Overrides ReadOnly Property ImportType() As ManagerBase.ImportTypeEnumX
        Get
            Return ImportTypeEnumX.PriceHistory
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Initialisation must succeed before the transfer runs, and a False from either step returns
    ''' False. An exception is shown on the opening step and then rethrown, and the Finally block
    ''' raises the process end event on every path.
    ''' </summary>
    Public Function TransferInHistory() As Boolean

        Dim stepArgs As Obtaza.Windows.Forms.StepStartEventArgs = Nothing

        Try
            Me.RaiseProcessStartEvent()
            MyBase._currentStep = -1
            'Writes the start message to the progress bar
            stepArgs = Me.RaiseStepStartEvent(String.Format("{0} Price History Transfer Started...", Component.IntegratedTillSystemName))

            If Me.InitializeImportInternal() = False Then
                Me.RaiseStepErrorEvent(stepArgs, "Import process failed!")
                Return False
            End If

            If Me.TransferInPriceHistoryInternal() = False Then
                Me.RaiseStepErrorEvent(stepArgs, "Import process failed!")
                Return False
            End If

            ' Warnings do not cause a failure: the run ends with a warning step that shows the
            ' count, and both branches return True.
            If Me.HasWarnings Then
                Me.RaiseStepWarningEvent(stepArgs, String.Format("{0} Warnings", Me.Warnings.Count))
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
    ''' If no staged records are found for the shop, this throws instead of returning False, because
    ''' the check sits outside the Try. TransferInHistory then reports that exception and rethrows
    ''' it. A DTSException only skips the current record. Any other exception type reaches the outer
    ''' Catch, which stops the loop and returns False. The result is Not HasErrors, so one failed
    ''' record makes it return False even though the other records were committed.
    ''' </summary>
    Private Function TransferInPriceHistoryInternal() As Boolean

        'Creates the progress message for price history transfer
        Dim stepArgs As Obtaza.Windows.Forms.StepStartEventArgs = Me.RaiseStepStartEvent("Transferring Price History Details")
        ' This collection both supplies the records to process and deletes each staged record once
        ' it has transferred.
        Dim dtsPriceHistories As New DTSPurchasePriceHistories

        'Loads Price Histories
        If Not dtsPriceHistories.LoadByShop(Component.ParameterInfo.RetailShopCode) Then
            'Writes a progress message
            Me.RaiseStepErrorEvent(stepArgs, "There are no New Price History Details to be transferred!")
            'Raises an exception containing the failed message
            Throw New Exception("There are no New Price History Details to be transferred!")
        End If

        Try
            Dim counter As Integer = 1
            Dim max As Integer = dtsPriceHistories.Count

            Dim objPriceHistory As PriceHistory = Nothing

            ' Because counter starts at 1, the first record shows as 1 of max before it is
            ' processed.
            For Each dtsPriceHistory As DTSPurchasePriceHistory In dtsPriceHistories
                Me.RaiseStepProcessEvent(stepArgs, counter, max)
                ' Clearing the variable here means a header that fails to be created in this pass
                ' cannot cause the previous record's header to be deleted.
                objPriceHistory = Nothing

                Try
                    'Create new price history
                    objPriceHistory = CreatePriceHistoryHeader(dtsPriceHistory)

                    'Create new price history lines
                    CreatePriceHistoryLines(dtsPriceHistory, objPriceHistory)

                    'If it gets to this point the entire price history is transfered,
                    'if it fails at any point before then it isn't
                    dtsPriceHistories.Delete(dtsPriceHistory.PurchasePriceHistoryID)

                Catch dtsEx As DTSException
                    ' The error is stored in the base list, so HasErrors becomes true and this
                    ' method returns False at the end.
                    Me.AddDTSException(dtsEx)
                    Me.RaiseStepErrorEvent(stepArgs, dtsEx.Message)

                    ' objPriceHistory is still Nothing when CreatePriceHistoryHeader threw, so a
                    ' header is deleted only if it was actually created for this record.
                    Try
                        'Delete all price history header and lines
                        If Not objPriceHistory Is Nothing Then
                            Dim priceHistoryList As New PriceHistories()
                            priceHistoryList.Delete(objPriceHistory.FCStockItemPriceHistoryID)
                        End If

                    Catch delEx As SqlClient.SqlException
                        ' A SQL failure during cleanup is recorded as a separate DTSException with
                        ' the same supplier reference and import time. Other exception types from
                        ' the delete reach the outer Catch.
                        Dim deleteError As New DTSException(dtsPriceHistory.SupplierReference, dtsPriceHistory.ImportDateTime.ToString, New Exception(delEx.Message))
                        Me.AddDTSException(deleteError)
                    End Try
                Finally
                    ' Because the counter advances in Finally, failed records still move the
                    ' progress bar.
                    counter += 1
                End Try
            Next

            'Ends the step
            Me.RaiseStepEndEvent(stepArgs)

            'Either returns true if the process completed without errors
            'or it returns false to indicate the process failed
            Return Not HasErrors

        Catch ex As Exception
            ' vbCrLf fills both {0} slots, so a blank line separates the heading from the
            ' exception message.
            Dim errorMessage As String = String.Format("Error occurred while transferring Price History Details:{0}{0}{1}", vbCrLf, ex.Message)
            Me.RaiseStepErrorEvent(stepArgs, errorMessage)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' The supplier lookup runs after AddNew but before Update, so an unknown supplier throws
    ''' before the header is saved. Every exception is wrapped in a DTSException keyed by supplier
    ''' reference and import time, so the caller's DTSException handler catches it with
    ''' objPriceHistory still Nothing.
    ''' </summary>
    Private Function CreatePriceHistoryHeader(ByVal dtsPriceHistory As DTSPurchasePriceHistory) As PriceHistory

        Try
            'Checks if the supplier exists on Connect
            Dim connectSupplier As New Suppliers
            Dim connectPriceHistory As New PriceHistories

            'Adds a new Price History
            Dim objPriceHistory As PriceHistory = connectPriceHistory.AddNew
            With objPriceHistory

                If connectSupplier.LoadByFCSupplierCode(dtsPriceHistory.SupplierReference) = False Then
                    Throw New Exception("Supplier Code is not found on Connect database!")
                End If

                .CompanyID = Component.ActiveCompanyId
                'Set the header values
                .FileType = dtsPriceHistory.FileType
                .FileTypeDescription = dtsPriceHistory.FileTypeDescription
                .ImportDateTime = dtsPriceHistory.ImportDateTime
                ' The code is stored trimmed, but the lookup above used the untrimmed reference.
                .FCSupplierCode = dtsPriceHistory.SupplierReference.Trim

                .LoginName = Component.SecurityToken.Identity.Name
                ' The header is saved before any line is created, because each line copies this
                ' header's FCStockItemPriceHistoryID.
                .Update()

            End With

            'Returns the finalised Price History
            CreatePriceHistoryHeader = objPriceHistory
        Catch ex As Exception
            Throw New DTSException(dtsPriceHistory.SupplierReference, dtsPriceHistory.ImportDateTime.ToString, ex)
        End Try

    End Function

    ''' <summary>
    ''' Each line's own supplier reference is checked. The first failing line stops the loop, and
    ''' the exception is wrapped in a DTSException keyed by the header's supplier reference and
    ''' import time. Lines saved before the failure are left for the caller's cleanup, which deletes
    ''' the header.
    ''' </summary>
    Private Sub CreatePriceHistoryLines(ByVal dtsPriceHistory As DTSPurchasePriceHistory, ByVal oPriceHistory As PriceHistory)

        Dim lineStepArgs As Obtaza.Windows.Forms.StepStartEventArgs = Me.RaiseStepStartEvent("Transferring Price History Line Details")

        Try
            Dim lineCount As Integer = 0
            Dim connectSupplier As New Suppliers

            For Each dtsPriceHistoryLine As DTSPurchasePriceHistoryLine In dtsPriceHistory.Lines
                ' One Suppliers object is reused for the lookup on every line.
                If connectSupplier.LoadByFCSupplierCode(dtsPriceHistoryLine.SupplierReference) = False Then
                    Throw New Exception(String.Format("Supplier Code [{0}] is not found on Connect database!", dtsPriceHistoryLine.SupplierReference))
                End If

                'Loads an empty object
                Dim oPriceHistoryLine As PriceHistoryLine = oPriceHistory.Lines.AddNew

                With oPriceHistoryLine
                    'Loads existing stock item
                    Dim foundStockItem As StockItem = Me.CreateStockItemObject(dtsPriceHistory, dtsPriceHistoryLine)
                    ' FCStockItemID is stored as 0 when no stock item is returned.
                    If foundStockItem Is Nothing Then
                        .FCStockItemID = 0
                    Else
                        .FCStockItemID = foundStockItem.FCStockItemID
                    End If

                    .FCStockItemPriceHistoryID = oPriceHistory.FCStockItemPriceHistoryID
                    .FCSupplierCode = dtsPriceHistoryLine.SupplierReference.Trim
                    .MessageType = dtsPriceHistoryLine.MessageType
                    .Message = dtsPriceHistoryLine.Message
                    .ErrorMessage = dtsPriceHistoryLine.ErrorMessage
                    .ItemCost = dtsPriceHistoryLine.ItemCost
                    .ItemPrice = dtsPriceHistoryLine.ItemPrice
                    .VolumeDescription = dtsPriceHistoryLine.VolumeDescription
                    .Status = dtsPriceHistoryLine.Status
                    .LineNumber = dtsPriceHistoryLine.LineNumber
                    .UnitsInOuter = dtsPriceHistoryLine.UnitsInOuter
                    .UnitVolumeID = dtsPriceHistoryLine.UnitVolumeID
                    'Only sets the promotion dates when they are given
                    If dtsPriceHistoryLine.PromoStartDate > MyDateTime.MinValue Then
                        .PromotionStartDate = dtsPriceHistoryLine.PromoStartDate
                    End If

                    If dtsPriceHistoryLine.PromoEndDate > MyDateTime.MinValue Then
                        .PromotionEndDate = dtsPriceHistoryLine.PromoEndDate
                    End If

                    .LoginName = Component.SecurityToken.Identity.Name
                    .Update()

                End With

                'We set this object to nothing because we don't care about it after updating the database
                'any changes to it will not affect anything.
                oPriceHistoryLine = Nothing
                ' For example, with 120 lines progress is reported at 50 and 100, and the call
                ' after the loop brings it to 120 of 120.
                lineCount += 1
                'Updates the progress dialog every 50 lines
                If lineCount Mod 50 = 0 Then
                    Me.RaiseStepProcessEvent(lineStepArgs, lineCount, dtsPriceHistory.Lines.Count)
                End If
            Next

            'We set the progress to 100%
            'Because the process is skiping if the line count MOD 50 is not equal to 0
            Me.RaiseStepProcessEvent(lineStepArgs, dtsPriceHistory.Lines.Count, dtsPriceHistory.Lines.Count)

            'Tidies up the progress bar
            Me.RaiseStepEndEvent(lineStepArgs)
        Catch ex As Exception
            ' The error is shown on the line step first and then rethrown wrapped, which aborts
            ' this header in the caller.
            RaiseStepErrorEvent(lineStepArgs, ex.Message)
            Throw New DTSException(dtsPriceHistory.SupplierReference, dtsPriceHistory.ImportDateTime.ToString, ex)
        End Try

    End Sub

    ''' <summary>
    ''' At least one of the three barcodes or the item code must be present. FindStockItem is
    ''' searched first, and AddStockItem is called only on a miss. Any non-empty item code or
    ''' description in the line then overwrites the item's value, and the item is saved, so a newly
    ''' added item is saved a second time. Every failure is rethrown as a DTSException keyed by
    ''' supplier reference and item code.
    ''' </summary>
    Protected Function CreateStockItemObject(ByVal dtsPriceHistory As DTSPurchasePriceHistory, ByVal dtsPriceHistoryLine As DTSPurchasePriceHistoryLine) As StockItem

        Try

            'Checks the BarCodes and the Item Code in the order of preference
            If String.IsNullOrEmpty(dtsPriceHistoryLine.ItemBarcode1) And String.IsNullOrEmpty(dtsPriceHistoryLine.ItemBarcode2) And _
                   String.IsNullOrEmpty(dtsPriceHistoryLine.ItemBarcode3) AndAlso String.IsNullOrEmpty(dtsPriceHistoryLine.ItemCode) Then
                ' All four values must be blank to reach this line. For example, a line with only
                ' ItemBarcode3 set passes the check.
                Throw New Exception("All Barcodes and the Item code are blank, cannot map the Stock Item")
            End If

            'Looks for an existing stock item by barcodes, item code and supplier reference
            Dim foundStockItem As StockItem = MyBase.FindStockItem(FCStockItemSourceEnum.DTSPriceHistory, _
                                                                 dtsPriceHistoryLine.ItemBarcode1, _
                                                                 dtsPriceHistoryLine.ItemBarcode2, _
                                                                 dtsPriceHistoryLine.ItemBarcode3, _
                                                                 dtsPriceHistoryLine.ItemCode, _
                                                                 dtsPriceHistoryLine.SupplierReference)
            'Checks if there is stock item
            If foundStockItem Is Nothing Then
                ' AddStockItem always returns the new object, so the block below also runs for new
                ' items.
                foundStockItem = AddStockItem(dtsPriceHistory, dtsPriceHistoryLine)
            End If

            'Returns the stock item
            If Not foundStockItem Is Nothing Then
                'Updates the item code if one is given
                If Not String.IsNullOrEmpty(dtsPriceHistoryLine.ItemCode) Then
                    ' A blank item code or description in the line leaves the stored value
                    ' unchanged.
                    foundStockItem.ItemCode = dtsPriceHistoryLine.ItemCode
                End If

                'Updates the item description if one is given
                If Not String.IsNullOrEmpty(dtsPriceHistoryLine.ItemDescription) Then
                    foundStockItem.ItemDescription = dtsPriceHistoryLine.ItemDescription
                End If

                'Update the stock item code if id does exist
                foundStockItem.Update()
            End If

            'Returns the stock item
            CreateStockItemObject = foundStockItem

        Catch ex As Exception
            ' Only the original exception's message text is put into the new exception, after two
            ' line breaks.
            Throw New DTSException(dtsPriceHistoryLine.SupplierReference, dtsPriceHistoryLine.ItemCode, String.Format("Unexpected error occurred while creating stock item:{0}{0}{1}", vbCrLf, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Creates a stock item with a trimmed code and description, marked with the DTSPriceHistory
    ''' source. Only ItemBarcode1 is copied, after ClearBarCode, as an EAN barcode. Barcodes 2 and 3
    ''' are used only for the lookup in CreateStockItemObject. The nominal account is found or
    ''' created from the line's department and subdepartment. A confirmation entry is then recorded
    ''' for the new item.
    ''' </summary>
    Private Function AddStockItem(ByVal dtsPriceHistory As DTSPurchasePriceHistory, ByVal dtsPriceHistoryLine As DTSPurchasePriceHistoryLine) As StockItem

        Dim stockItemList As New StockItems
        Dim objStockItem As StockItem = stockItemList.AddNew

        'Creates a new stock item 
        With objStockItem
            .CompanyID = Component.ActiveCompanyId
            .ItemCode = Trim(dtsPriceHistoryLine.ItemCode)
            .ItemDescription = Trim(dtsPriceHistoryLine.ItemDescription)
            .SourceID = FCStockItemSourceEnum.DTSPriceHistory
            .FCSupplierCode = dtsPriceHistoryLine.SupplierReference

            'Load or Create Nominal account for this item
            If MyBase.NominalUtil.LoadByIntegrationNominal(dtsPriceHistoryLine.Department, dtsPriceHistoryLine.SubDepartment, String.Empty) Then
                'Update nominal
                .FCNominalAccountID = MyBase.NominalUtil(0).FCNominalAccountID
            Else
                ' If the new nominal account cannot be created, the failure becomes a warning
                ' only. The item is still saved without FCNominalAccountID being set.
                Try
                    'Add and update nominal
                    Dim newNominal As NominalAccount = MyBase.NominalUtil.AddNew()
                    newNominal.CompanyID = Component.ActiveCompanyId
                    newNominal.LoginName = Component.SecurityToken.Identity.Name
                    newNominal.IntegrationDepartment = dtsPriceHistoryLine.Department
                    newNominal.IntegrationSubDepartment = dtsPriceHistoryLine.SubDepartment
                    newNominal.Update()
                    .FCNominalAccountID = newNominal.FCNominalAccountID
                Catch ex As Exception
                    'Add warning for missing nominal
                    Dim warningMessage As String = "Department/SubDepartment combination: [{0}/{1}] was not found, an error occurred while trying to add it"
                    ' The two placeholders are filled with the department and subdepartment, for
                    ' example "[X/Y]".
                    Me.AddDTSWarning(dtsPriceHistory, String.Format(warningMessage, dtsPriceHistoryLine.Department, dtsPriceHistoryLine.SubDepartment))
                End Try
            End If

            .BarCode = Obtaza.Connect.DTS.Component.ClearBarCode(dtsPriceHistoryLine.ItemBarcode1)
            .BarCodeTypeID = BarCodeTypeEnum.EAN
            .LoginName = Component.SecurityToken.Identity.Name
            .Update()

        End With

        'Adds a confirmation message for the item added
        MyBase.AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.DTSItem, _
                                               FCStockItemConfirmationActionEnum.ItemAdded, _
                                               objStockItem, dtsPriceHistoryLine.Department, _
                                               dtsPriceHistoryLine.SubDepartment, 0L)

        Return objStockItem

    End Function

    ''' <summary>
    ''' Keeps one warning per supplier reference and import time string. A matching warning gets the
    ''' new message appended unless its current Message equals the new text, and the method then
    ''' returns without adding a warning. A new DTSWarning is created only when no match exists.
    ''' </summary>
    Private Sub AddDTSWarning(ByVal dtsPriceHistory As DTSPurchasePriceHistory, ByVal warningMessage As String)
        For Each dtsWarning As DTSWarning In MyBase._warnings
            If dtsWarning.SupplierCode = dtsPriceHistory.SupplierReference And _
               dtsWarning.DocumentNumber = dtsPriceHistory.ImportDateTime.ToString Then
                If dtsWarning.Message <> warningMessage Then
                    dtsWarning.AppendMessage(warningMessage)
                End If
                Return
            End If
        Next
        MyBase._warnings.Add(New DTSWarning(dtsPriceHistory.SupplierReference, dtsPriceHistory.ImportDateTime.ToString, warningMessage))
    End Sub

End Class
