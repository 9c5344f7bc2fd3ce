' Stand-in for the host's grid controls (Obtaza.Connect.Common.RALNONOGridBase and RALNONOMessageGrid), on a WinForms DataGridView.
Imports System.Reflection
Imports System.Windows.Forms

Namespace Obtaza.Connect.Common

    ''' <summary>
    ''' A read-only list grid: one row an item of DataSource, one column a simple-typed property. The columns come
    ''' from the list's item type and from the runtime types of its items (so a subclass's extra field is a column).
    ''' </summary>
    Public Class RALNONOGridBase
        Inherits UserControl

        Private ReadOnly _view As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .AllowUserToAddRows = False,
                                                         .AllowUserToDeleteRows = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        Private ReadOnly _columns As New Dictionary(Of String, Xceed.Grid.Column)(StringComparer.OrdinalIgnoreCase)
        Private _dataSource As Object
        Private _springIndex As Integer = -1

        Public Sub New()
            Controls.Add(_view)
            AddHandler _view.MouseDoubleClick, AddressOf View_MouseDoubleClick
        End Sub

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(ByVal value As Object)
                _dataSource = value
                Bind()
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return _view.ReadOnly
            End Get
            Set(ByVal value As Boolean)
                _view.ReadOnly = value
            End Set
        End Property

        Public ReadOnly Property Columns(ByVal fieldName As String) As Xceed.Grid.Column
            Get
                Dim col As Xceed.Grid.Column = Nothing
                _columns.TryGetValue(fieldName, col)
                Return col
            End Get
        End Property

        ''' <summary>The visible index (as given to ShowColumn) of the column that takes the remaining width.</summary>
        Public Property SpringColumnVisibleIndex As Integer
            Get
                Return _springIndex
            End Get
            Set(ByVal value As Integer)
                _springIndex = value
                Dim shown As List(Of DataGridViewColumn) = VisibleColumns()
                Dim spring As DataGridViewColumn = shown.FirstOrDefault(Function(c) _columns(c.Name).VisibleIndex = value)
                If spring Is Nothing Then spring = shown.LastOrDefault
                For Each c As DataGridViewColumn In _view.Columns
                    If c Is spring Then
                        c.MinimumWidth = c.Width
                        c.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    Else
                        c.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    End If
                Next
            End Set
        End Property

        Public ReadOnly Property IsCurrentRowDataRow As Boolean
            Get
                Return _view.CurrentRow IsNot Nothing AndAlso _view.CurrentRow.Index >= 0 AndAlso _view.CurrentRow.Tag IsNot Nothing
            End Get
        End Property

        ''' <summary>The current row; a data row carries the bound item as its SourceObject.</summary>
        Public ReadOnly Property CurrentRow As Xceed.Grid.Row
            Get
                If Not IsCurrentRowDataRow Then Return Nothing
                Return New Xceed.Grid.DataRow With {.SourceObject = _view.CurrentRow.Tag}
            End Get
        End Property

        Public Sub ApplyVisualStyleSheet1()
            _view.BackgroundColor = Color.White
            _view.BorderStyle = BorderStyle.None
            _view.GridColor = Color.Gainsboro
            _view.RowHeadersVisible = False
            _view.EnableHeadersVisualStyles = False
            _view.ColumnHeadersDefaultCellStyle.BackColor = Color.LightSteelBlue
            _view.ColumnHeadersDefaultCellStyle.Font = New Font(Font, FontStyle.Bold)
            _view.AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            _view.DefaultCellStyle.SelectionBackColor = Color.SteelBlue
        End Sub

        Public Sub HideAllColumns()
            For Each c As DataGridViewColumn In _view.Columns
                c.Visible = False
                _columns(c.Name).VisibleIndex = -1
            Next
        End Sub

        Public Function HasColumn(ByVal fieldName As String) As Boolean
            Return _columns.ContainsKey(fieldName)
        End Function

        Public Sub ShowColumn(ByVal fieldName As String, ByVal visibleIndex As Integer, ByVal caption As String, ByVal width As Integer)
            If Not HasColumn(fieldName) Then Throw New ArgumentException(String.Format("The grid has no column '{0}'.", fieldName), "fieldName")
            ' Visible columns first, in the order asked for. The column is put there anew: Mono keeps the
            ' display order wrongly when DisplayIndex is set or a column is moved.
            Dim others As List(Of DataGridViewColumn) = VisibleColumns()
            others.Remove(_view.Columns(fieldName))
            _view.Columns.Remove(fieldName)
            Dim c As New DataGridViewTextBoxColumn With {.Name = fieldName, .HeaderText = caption, .Width = width, .SortMode = DataGridViewColumnSortMode.NotSortable}
            _view.Columns.Insert(others.Where(Function(x) _columns(x.Name).VisibleIndex <= visibleIndex).Count, c)
            _columns(fieldName).VisibleIndex = visibleIndex
            FillColumn(c)
        End Sub

        ''' <summary>Widens each visible column to fit its caption and values (the spring column fills the rest).</summary>
        Public Sub ResizeColumns()
            For Each c As DataGridViewColumn In VisibleColumns()
                Dim col As Xceed.Grid.Column = _columns(c.Name)
                col.Width = Math.Max(col.Width, col.GetFittedWidth())
            Next
        End Sub

        Private Function VisibleColumns() As List(Of DataGridViewColumn)
            Return _view.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) _columns(c.Name).VisibleIndex).ToList
        End Function

        Private Shared Function IsSimple(ByVal t As Type) As Boolean
            t = If(Nullable.GetUnderlyingType(t), t)
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date)
        End Function

        Private Sub Bind()
            _view.Rows.Clear()
            _view.Columns.Clear()
            _columns.Clear()
            _springIndex = -1
            Dim items As New List(Of Object)
            If TypeOf _dataSource Is IEnumerable Then items.AddRange(DirectCast(_dataSource, IEnumerable).Cast(Of Object))
            ' The declared item type first, then the runtime types of the items.
            Dim types As New List(Of Type)
            If _dataSource IsNot Nothing Then
                Dim listType As Type = _dataSource.GetType.GetInterfaces.FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition Is GetType(IEnumerable(Of )))
                If listType IsNot Nothing Then types.Add(listType.GetGenericArguments(0))
            End If
            types.AddRange(items.Where(Function(i) i IsNot Nothing).Select(Function(i) i.GetType))
            For Each t As Type In types.Distinct
                For Each p As PropertyInfo In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                    If p.CanRead AndAlso p.GetIndexParameters.Length = 0 AndAlso IsSimple(p.PropertyType) AndAlso Not _columns.ContainsKey(p.Name) Then
                        Dim c As New DataGridViewTextBoxColumn With {.Name = p.Name, .HeaderText = p.Name, .SortMode = DataGridViewColumnSortMode.NotSortable}
                        _view.Columns.Add(c)
                        _columns(p.Name) = New Xceed.Grid.Column(_view, p.Name)
                    End If
                Next
            Next
            For Each item As Object In items
                Dim row As New DataGridViewRow With {.Tag = item}
                row.CreateCells(_view)
                _view.Rows.Add(row)
            Next
            For Each c As DataGridViewColumn In _view.Columns
                FillColumn(c)
            Next
        End Sub

        ''' <summary>Puts each row's item's value of that field in the column.</summary>
        Private Sub FillColumn(ByVal c As DataGridViewColumn)
            For Each row As DataGridViewRow In _view.Rows
                Dim p As PropertyInfo = If(row.Tag Is Nothing, Nothing, row.Tag.GetType.GetProperty(c.Name, BindingFlags.Public Or BindingFlags.Instance))
                row.Cells(c.Index).Value = If(p Is Nothing, Nothing, p.GetValue(row.Tag, Nothing))
            Next
        End Sub

        ''' <summary>Makes the row under the mouse current (none on a header) and raises MouseDoubleClick from the grid itself.</summary>
        Private Sub View_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
            Dim hit As DataGridView.HitTestInfo = _view.HitTest(e.X, e.Y)
            If hit.RowIndex >= 0 Then
                _view.CurrentCell = _view.Rows(hit.RowIndex).Cells(If(hit.ColumnIndex >= 0 AndAlso _view.Columns(hit.ColumnIndex).Visible, hit.ColumnIndex, VisibleColumns.First.Index))
            Else
                _view.CurrentCell = Nothing
            End If
            OnMouseDoubleClick(e)
        End Sub

    End Class

    ''' <summary>A grid under a header that shows an icon and a title.</summary>
    Public Class RALNONOMessageGrid
        Inherits UserControl

        Private ReadOnly _picture As New PictureBox With {.Dock = DockStyle.Left, .Width = 22, .SizeMode = PictureBoxSizeMode.CenterImage}
        Private ReadOnly _title As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly _grid As New RALNONOGridBase With {.Dock = DockStyle.Fill}
        Private _exportPath As String = String.Empty

        Public Sub New()
            Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 24}
            _title.Font = New Font(Font, FontStyle.Bold)
            header.Controls.Add(_title)
            header.Controls.Add(_picture)
            Controls.Add(_grid)
            Controls.Add(header)
        End Sub

        Public Property Icon As Image
            Get
                Return _picture.Image
            End Get
            Set(ByVal value As Image)
                _picture.Image = value
            End Set
        End Property

        Public Property Title As String
            Get
                Return _title.Text
            End Get
            Set(ByVal value As String)
                _title.Text = value
            End Set
        End Property

        Public ReadOnly Property DataGrid As RALNONOGridBase
            Get
                Return _grid
            End Get
        End Property

        ''' <summary>The folder the grid's rows are exported to.</summary>
        Public ReadOnly Property ExportPath As String
            Get
                Return _exportPath
            End Get
        End Property

        ''' <summary>Starts the control afresh: an empty grid, exporting to exportPath.</summary>
        Public Sub InitalizeControl(ByVal exportPath As String)
            _exportPath = If(exportPath, String.Empty)
            _grid.DataSource = Nothing
        End Sub

    End Class

End Namespace
