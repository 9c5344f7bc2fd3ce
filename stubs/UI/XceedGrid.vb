' Stand-in for the third-party Xceed grid's row and column types (Xceed.Grid), as the viewer form and RALNONOGridBase use them.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Xceed.Grid

    ''' <summary>A grid row: header, group or data row. The designer initialises rows with BeginInit/EndInit.</summary>
    Public MustInherit Class Row
        Implements ISupportInitialize

        Private _initializing As Boolean

        Public Property Visible As Boolean = True

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _initializing = False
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

        Private ReadOnly _column As DataGridViewColumn

        Friend Sub New(ByVal column As DataGridViewColumn)
            _column = column
        End Sub

        Public ReadOnly Property FieldName As String
            Get
                Return _column.Name
            End Get
        End Property

        ''' <summary>The position asked for by ShowColumn (-1 while hidden).</summary>
        Public Property VisibleIndex As Integer = -1

        ''' <summary>The width; a column that springs to fill the grid takes it as its least width.</summary>
        Public Property Width As Integer
            Get
                Return _column.Width
            End Get
            Set(ByVal value As Integer)
                If _column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill Then _column.MinimumWidth = Math.Max(2, value) Else _column.Width = value
            End Set
        End Property

        ''' <summary>The width that shows the caption and every value in full.</summary>
        Public Function GetFittedWidth() As Integer
            Dim font As Font = If(_column.DataGridView IsNot Nothing, _column.DataGridView.Font, Control.DefaultFont)
            Dim widest As Integer = TextRenderer.MeasureText(_column.HeaderText, font).Width
            If _column.DataGridView IsNot Nothing Then
                For Each r As DataGridViewRow In _column.DataGridView.Rows
                    widest = Math.Max(widest, TextRenderer.MeasureText(Convert.ToString(r.Cells(_column.Index).Value), font).Width)
                Next
            End If
            Return widest + 8
        End Function

    End Class

End Namespace
