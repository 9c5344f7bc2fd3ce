' Stand-in for the host's till (DTS) library: the comma-separated file reader of the wholesaler imports.
Imports System.IO
Imports System.Text

Namespace Obtaza.Connect.DTS

    ''' <summary>
    ''' Reads a comma-separated file into a table of string columns, one row per non-blank line.
    ''' Fields may be quoted ("a, b" and "" for a quote inside). A blank field is ""; a field a
    ''' line does not reach is DBNull.
    ''' </summary>
    Public Class CSVFileReader

        Private ReadOnly _columnCount As Integer

        ''' <summary>columnCount: the least number of columns the table gets (0: as many as the file has).</summary>
        Public Sub New(ByVal columnCount As Integer)
            _columnCount = columnCount
        End Sub

        ''' <summary>
        ''' firstLineHoldsNames: the first line names the columns (blank or repeated names, and columns
        ''' past the names, are called F0, F1, ... by position). skipHeaderLine: the first line is a
        ''' header and is not data; columns are F0, F1, .... Otherwise every line is data. No caller sets
        ''' the third flag; it changes nothing.
        ''' </summary>
        Public Function ReadFile(ByVal fileName As String, Optional ByVal firstLineHoldsNames As Boolean = False,
                                 Optional ByVal unused As Boolean = False, Optional ByVal skipHeaderLine As Boolean = False) As DataTable
            Dim records As List(Of List(Of String)) = Parse(File.ReadAllText(fileName))
            Dim names As New List(Of String)
            If records.Count > 0 AndAlso (firstLineHoldsNames OrElse skipHeaderLine) Then
                If firstLineHoldsNames Then names = records(0)
                records.RemoveAt(0)
            End If

            Dim table As New DataTable
            Dim width As Integer = Math.Max(_columnCount, Math.Max(names.Count, If(records.Count = 0, 0, records.Max(Function(r) r.Count))))
            For i As Integer = 0 To width - 1
                Dim name As String = If(i < names.Count, names(i).Trim(), String.Empty)
                If name.Length = 0 OrElse table.Columns.Contains(name) Then name = "F" & i
                table.Columns.Add(name, GetType(String))
            Next
            For Each record As List(Of String) In records
                Dim row As DataRow = table.NewRow()
                For i As Integer = 0 To record.Count - 1
                    row(i) = record(i)
                Next
                table.Rows.Add(row)
            Next
            Return table
        End Function

        ''' <summary>The file's records as lists of fields; lines holding nothing but blanks are left out.</summary>
        Private Shared Function Parse(ByVal text As String) As List(Of List(Of String))
            Dim records As New List(Of List(Of String))
            Dim fields As New List(Of String)
            Dim field As New StringBuilder
            Dim inQuotes As Boolean = False
            Dim endRecord = Sub()
                                fields.Add(field.ToString())
                                field.Clear()
                                If fields.Count > 1 OrElse fields(0).Trim().Length > 0 Then records.Add(fields)
                                fields = New List(Of String)
                            End Sub
            Dim i As Integer = 0
            While i < text.Length
                Dim c As Char = text(i)
                If inQuotes Then
                    If c = """"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                        field.Append(c)
                        i += 1
                    ElseIf c = """"c Then
                        inQuotes = False
                    Else
                        field.Append(c)
                    End If
                ElseIf c = """"c Then
                    inQuotes = True
                ElseIf c = ","c Then
                    fields.Add(field.ToString())
                    field.Clear()
                ElseIf c = vbLf OrElse c = vbCr Then
                    If c = vbCr AndAlso i + 1 < text.Length AndAlso text(i + 1) = vbLf Then i += 1
                    endRecord()
                Else
                    field.Append(c)
                End If
                i += 1
            End While
            If field.Length > 0 OrElse fields.Count > 0 Then endRecord()
            Return records
        End Function

    End Class

End Namespace
