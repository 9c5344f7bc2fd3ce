' Shows the errors and warnings collected by an import manager in two read-only grids, with the
' form title and column headers chosen by the manager's import type. InitializeForm must run
' before the form is used. It stores the manager before SetFormText and InitializeGrid, which both
' read its ImportType. Double-clicking a row in either grid opens an ErrorDetailsForm for that
' entry.
Imports Obtaza.Connect.Common

Public Class ErrorAndWarningViewerForm

  Private _importManager As ManagerBase

#Region "Methods"

  Public Sub InitializeForm(ByVal importManager As ManagerBase)
    MyBase.InitializeForm(RALNONOModules.DirectToStock)

    ' Must be set before the calls below, which read _importManager.
    _importManager = importManager

    SetFormText()
    
    gridWarnings.InitalizeControl(ParameterInfo.ExportPath)
    gridErrors.InitalizeControl(ParameterInfo.ExportPath)

    gridWarnings.Title = "The below warnings were generated during processing"
    gridErrors.Title = "The below errors were generated during processing"

    InitializeGrid(gridWarnings.DataGrid, _importManager.Warnings)
    InitializeGrid(gridErrors.DataGrid, _importManager.Errors)

    ' Panel1 collapses when there are no errors, and Panel2 collapses when there are no warnings.
    SplitContainer1.Panel1Collapsed = Not _importManager.HasErrors
    SplitContainer1.Panel2Collapsed = Not _importManager.HasWarnings

    ' Both grids share one handler, and the sender tells it which grid was clicked.
    AddHandler gridWarnings.DataGrid.MouseDoubleClick, AddressOf RALNONOGrids_MouseDoubleClick
    AddHandler gridErrors.DataGrid.MouseDoubleClick, AddressOf RALNONOGrids_MouseDoubleClick

    gridWarnings.DataGrid.ResizeColumns()
    gridErrors.DataGrid.ResizeColumns()

  End Sub

  Private Sub SetFormText()
    Dim processName As String

    Select Case _importManager.ImportType

      ' Supplier invoice and delivery imports use the supplier system name, and the other types
      ' use the till system name. For StockItems the title becomes "Process: <name> Stock Item
      ' Details Import - Error / Warnings Report".
      Case ManagerBase.ImportTypeEnumX.SupplierInvoice

        processName = String.Format("{0} File Import", IntegratedSupplierSystemName)

      Case ManagerBase.ImportTypeEnumX.SupplierDelivery

        processName = String.Format("{0} Delivery File Import", IntegratedSupplierSystemName)

      Case ManagerBase.ImportTypeEnumX.SupplierAccounts

        processName = String.Format("{0} Supplier Account Import", IntegratedTillSystemName)

      Case ManagerBase.ImportTypeEnumX.ShopDelivery

        processName = String.Format("{0} Delivery Details Import", IntegratedTillSystemName)

      Case ManagerBase.ImportTypeEnumX.ShopPurchaseInvoice

        processName = String.Format("{0} Purchase Invoice Details Import", IntegratedTillSystemName)

      Case ManagerBase.ImportTypeEnumX.StockItems

        processName = String.Format("{0} Stock Item Details Import", IntegratedTillSystemName)

      Case ManagerBase.ImportTypeEnumX.PriceHistory

        processName = String.Format("{0} Price History Details", IntegratedTillSystemName)

      ' Exits before the final assignment, so processName is always set when that line runs.
      Case Else

        Text = "Error / Warnings Report"
        Exit Sub

    End Select

    Text = String.Format("Process: {0} - Error / Warnings Report", processName)
  End Sub

  Private Sub InitializeGrid(ByVal grid As RALNONOGridBase, ByVal dataSource As Object)
    grid.DataSource = dataSource

    'apply gridstylesheet to control
    grid.ApplyVisualStyleSheet1()
    ' Every column is hidden first, so only the columns shown below appear, at fixed positions 0
    ' to 3.
    grid.HideAllColumns()

    grid.ReadOnly = True

    ' The line column appears only when the bound data has a FileLineNumber field.
    If grid.HasColumn("FileLineNumber") Then
      grid.ShowColumn("FileLineNumber", 0, "Line", 30)
    End If

    Dim supplierHeader As String
    Dim documentHeader As String

    ' ShopPurchaseInvoice has no case here, so it falls to Case Else and gets blank headers for
    ' columns 1 and 2.
    Select Case _importManager.ImportType
      Case ManagerBase.ImportTypeEnumX.SupplierInvoice
        supplierHeader = "Supplier"
        documentHeader = "Document Number"

      Case ManagerBase.ImportTypeEnumX.SupplierDelivery
        supplierHeader = "Supplier"
        documentHeader = "Document Number"

      Case ManagerBase.ImportTypeEnumX.SupplierAccounts
        supplierHeader = "Supplier Code"
        documentHeader = "Supplier Name"

      Case ManagerBase.ImportTypeEnumX.ShopDelivery
        supplierHeader = "Supplier"
        documentHeader = "Document Number"

      Case ManagerBase.ImportTypeEnumX.StockItems
        supplierHeader = "Item Code"
        documentHeader = "Item BarCode"

      Case ManagerBase.ImportTypeEnumX.PriceHistory
        supplierHeader = "Item Code"
        documentHeader = "Item BarCode"

      Case Else
        supplierHeader = String.Empty
        documentHeader = String.Empty
    End Select

    grid.ShowColumn("SupplierCode", 1, supplierHeader, 120)
    grid.ShowColumn("DocumentNumber", 2, documentHeader, 180)
    grid.ShowColumn("Message", 3, "Message", 300)

    ' The Message column at position 3 takes up any leftover width.
    grid.SpringColumnVisibleIndex = 3

    Dim messageWidth As Integer

    ' Example: a fitted width of 400 gives 415, which replaces the 300 default. A fitted width of
    ' 250 gives 265, so the column stays at 300.
    messageWidth = grid.Columns("Message").GetFittedWidth() + 15

    If messageWidth > 300 Then
      grid.Columns("Message").Width = messageWidth
    End If

  End Sub

#End Region

  Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs)
    Me.Close()
  End Sub

  Private Sub RALNONOGrids_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Try
      CursorBusy()

      Dim thisGrid As RALNONOGridBase
      Dim currentRow As Xceed.Grid.DataRow
      Dim selectedException As DTSException

      thisGrid = CType(sender, RALNONOGridBase)
      ' Exit Sub still runs the Finally block, so the cursor is restored.
      If Not thisGrid.IsCurrentRowDataRow Then Exit Sub

      currentRow = CType(thisGrid.CurrentRow, Xceed.Grid.DataRow)

      ' Rows come from the manager's Errors and Warnings lists. If a source object is not a
      ' DTSException, the cast throws and HandleError receives the exception.
      selectedException = CType(currentRow.SourceObject, DTSException)

      Dim frm As New ErrorDetailsForm
      frm.InitializeForm(selectedException)
      frm.ShowDialog()
      ' The modal dialog has closed by this point, so it is disposed straight away.
      frm.Dispose()

    Catch ex As Exception
      HandleError(ex)
    Finally
      CursorDefault()
    End Try
  End Sub
End Class
