''' <summary>
''' Wraps one fixed-width text record and exposes its fields as typed properties, each read by
''' 1-based column position and length. The constructor picks the record kind from length alone:
''' more than 300 characters is a header, anything else a detail line. H_ properties read header
''' columns and L_ properties read line columns, but nothing stops either set being read on the
''' other kind. Each field property goes through GetValue, and the typed helpers return 0 or
''' Date.MinValue for text that does not parse, so bad or short data shows up as zero values rather
''' than exceptions.
''' </summary>
Public Class MelrirelFileLineParser
    Private _rawLine As String
    Private _type As MelrirelFileLineTypeEnum

    Public ReadOnly Property Type() As MelrirelFileLineTypeEnum
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property H_ClientCode() As String
        Get
            Return GetValue(1, 5)
        End Get
    End Property

    Public ReadOnly Property H_SupplierCode() As String
        Get
            Return GetValue(6, 5)
        End Get
    End Property

    Public ReadOnly Property H_InvoiceNo() As String
        Get
            Return GetValue(11, 8)
        End Get
    End Property

    Public ReadOnly Property H_DeliveryNo() As String
        Get
            ' Parsing as Long drops leading zeros, so "00012345" becomes "12345"; text that is not
            ' a whole number is returned unchanged.
            Dim value As String = H_InvoiceNo
            Dim valueAsLong As Long

            If Long.TryParse(value, valueAsLong) Then
                Return valueAsLong.ToString
            Else
                Return value
            End If
        End Get
    End Property

    Public ReadOnly Property H_OrderType() As String
        Get
            Return GetValue(19, 3)
        End Get
    End Property

    Public ReadOnly Property H_CustomerOrderRef() As String
        Get
            Return GetValue(22, 6)
        End Get
    End Property

    Public ReadOnly Property H_WeekNo() As String
        Get
            ' The two-character week is prefixed with the order date's year; if the date did not
            ' parse, the year is 1, so week "07" gives "107".
            Return $"{H_OrderDate.Year}{GetValue(28, 2)}"
        End Get
    End Property

    Public ReadOnly Property H_OrderDate() As Date
        Get
            Return GetValueAsDateTime(30, 8)
        End Get
    End Property

    Public ReadOnly Property L_InvoiceNo() As String
        Get
            Return GetValue(1, 8)
        End Get
    End Property

    Public ReadOnly Property L_LineNo() As Int32
        Get
            Return GetValueAsInt(9, 4)
        End Get
    End Property

    Public ReadOnly Property L_ItemCode() As String
        Get
            Return GetValue(16, 7)
        End Get
    End Property

    Public ReadOnly Property L_ItemDescr() As String
        Get
            Return GetValue(59, 25)
        End Get
    End Property

    Public ReadOnly Property L_ItemMainCode() As String
        Get
            Return GetValue(23, 7)
        End Get
    End Property

    Public ReadOnly Property L_ItemBarCode() As String
        Get
            Return GetValue(30, 13)
        End Get
    End Property

    Public ReadOnly Property L_ItemBarCode2() As String
        Get
            Return GetValue(45, 14)
        End Get
    End Property

    Public ReadOnly Property L_DeliveredQty() As Int32
        Get
            Return GetValueAsInt(119, 5)
        End Get
    End Property

    Public ReadOnly Property L_SellingPrice() As Decimal
        Get
            Return GetValueAsDecimal(163, 7)
        End Get
    End Property

    Public ReadOnly Property L_CostPrice() As Decimal
        Get
            Return GetValueAsDecimal(155, 8)
        End Get
    End Property

    Public ReadOnly Property L_Surcharge() As Decimal
        Get
            Return GetValueAsDecimal(195, 8)
        End Get
    End Property

    Public ReadOnly Property L_TaxRate() As Decimal
        Get
            Return GetValueAsDecimal(267, 5)
        End Get
    End Property

    Public ReadOnly Property L_PackSize() As Decimal
        Get
            Return GetValueAsDecimal(110, 4)
        End Get
    End Property

    Public ReadOnly Property L_WeightedItem() As Integer
        Get
            Return GetValueAsInt(130, 1)
        End Get
    End Property

    Public ReadOnly Property L_CommodityGroup() As String
        Get
            ' The three-character group is parsed and reformatted with at least two digits, so
            ' "005" becomes "05" while "123" stays "123"; unparseable text gives "00".
            Return GetValueAsInt(13, 3).ToString("00")
        End Get
    End Property

    Public ReadOnly Property L_WeightInKilograms() As Decimal
        Get
            ' Whole kilograms come from columns 131 to 135 and grams from 136 to 138, so "00012"
            ' and "500" give 12.5.
            Dim kilograms As Decimal = GetValueAsDecimal(131, 5)
            Dim grams As Decimal = GetValueAsDecimal(136, 3) / 1000

            Return kilograms + grams
        End Get
    End Property

    Public Sub New(rawLine As String)
        _rawLine = rawLine
        ' A null rawLine throws here; a line of exactly 300 characters counts as a detail line.
        _type = IIf(_rawLine.Length > 300, MelrirelFileLineTypeEnum.Header, MelrirelFileLineTypeEnum.Line)
    End Sub

    Private Function GetValueAsInt(position As Integer, length As Integer) As Integer
        Dim value As String = GetValue(position, length)
        Dim valueAsInt As Integer = 0

        If Integer.TryParse(value, valueAsInt) Then
            Return valueAsInt
        Else
            Return 0
        End If
    End Function

    Private Function GetValueAsDecimal(position As Integer, length As Integer) As Decimal
        Dim value As String = GetValue(position, length)
        ' Nothing for a Decimal is zero, so failed parses return 0.
        Dim valueAsDecimal As Decimal = Nothing

        If Decimal.TryParse(value, valueAsDecimal) Then
            Return valueAsDecimal
        Else
            Return Nothing
        End If
    End Function

    Private Function GetValueAsDateTime(position As Integer, length As Integer) As Date
        Dim value As String = GetValue(position, length)
        Dim valueAsDateTime As Date = Date.MinValue

        ' Parsing follows the current culture's date rules.
        If Date.TryParse(value, valueAsDateTime) Then
            Return valueAsDateTime
        Else
            Return Date.MinValue
        End If
    End Function

    Private Function GetValue(position As Integer, length As Integer) As String
        ' Converts the 1-based column to the 0-based index Substring expects.
        position -= 1

        ' A start beyond the end of the line yields an empty string instead of an exception.
        If position > _rawLine.Length Then
            Return String.Empty
        ElseIf (position + length) > _rawLine.Length Then
            Return _rawLine.Substring(position)
        Else
            ' Only complete fields are trimmed of padding spaces.
            Return _rawLine.Substring(position, length).Trim
        End If
    End Function
End Class
