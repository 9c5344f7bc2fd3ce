' Stand-in for the third-party Xceed grid's row and column types (Xceed.Grid), as the viewer form and RALNONOGridBase use them.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Xceed.Grid

    ''' <summary>A grid row: header, group or data row. The designer initialises rows with BeginInit/EndInit.</summary>
    Public MustInherit Class Row
        Implements ISupportInitialize

        Public Property Visible As Boolean = True

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

    ''' <summary>A row bound to one item of the grid's data source.</summary>
    Public Class DataRow
        Inherits Row

        Public Property SourceObject As Object
    End Class

    Public Class GroupByRow
        Inherits Row
    End Class

    Public Class ColumnManagerRow
        Inherits Row
    End Class

    ''' <summary>A column of the grid: one field of the bound items.</summary>
    Public Class Column

        Private ReadOnly _view As DataGridView

        Friend Sub New(ByVal view As DataGridView, ByVal fieldName As String)
            _view = view
            Me.FieldName = fieldName
        End Sub

        Public ReadOnly Property FieldName As String

        Private ReadOnly Property GridColumn As DataGridViewColumn
            Get
                Return _view.Columns(FieldName)
            End Get
        End Property

        ''' <summary>The position asked for by ShowColumn (-1 while hidden).</summary>
        Public Property VisibleIndex As Integer = -1

        ''' <summary>The width; a column that springs to fill the grid takes it as its least width.</summary>
        Public Property Width As Integer
            Get
                Return GridColumn.Width
            End Get
            Set(ByVal value As Integer)
                If GridColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill Then GridColumn.MinimumWidth = Math.Max(2, value) Else GridColumn.Width = value
            End Set
        End Property

        ''' <summary>The width that shows the caption and every value in full.</summary>
        Public Function GetFittedWidth() As Integer
            Dim widest As Integer = TextRenderer.MeasureText(GridColumn.HeaderText, _view.Font).Width
            For Each r As DataGridViewRow In _view.Rows
                widest = Math.Max(widest, TextRenderer.MeasureText(Convert.ToString(r.Cells(GridColumn.Index).Value), _view.Font).Width)
            Next
            Return widest + 8
        End Function

    End Class

End Namespace
