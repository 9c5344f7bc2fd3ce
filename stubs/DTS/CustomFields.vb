' Stand-in for the host's till (DTS) library: custom fields of imported invoices and their lines.
Imports Obtaza.Connect.Database

Namespace Obtaza.Connect.DTS

    ''' <summary>
    ''' The configured custom fields (table DTSCustomField): header fields and line fields. The caller
    ''' fills each field's Value, then InsertRecord stores them against the saved header or line.
    ''' </summary>
    Public Class DTSCustomFieldManager

        Public Sub New()
            HeaderFields = New DTSCustomFields
            HeaderFields.LoadByLevel(False)
            LineFields = New DTSCustomFields
            LineFields.LoadByLevel(True)
        End Sub

        Public ReadOnly Property HeaderFields As DTSCustomFields
        Public ReadOnly Property LineFields As DTSCustomFields

    End Class

    Public Class DTSCustomFields
        Inherits PersistentCollection(Of DTSCustomField)

        Friend Function LoadByLevel(ByVal lineFields As Boolean) As Boolean
            Return LoadWhere("IsLineField = @p0", If(lineFields, 1, 0))
        End Function

        ''' <summary>Stores each field's current Value (table DTSCustomFieldValue) for the header or line recordID.</summary>
        Public Sub InsertRecord(ByVal recordID As Long)
            For Each field As DTSCustomField In Me
                DataServer.Execute("insert into [DTSCustomFieldValue] (DTSCustomFieldID, RecordID, Value) values (@p0, @p1, @p2)",
                                   field.DTSCustomFieldID, recordID, field.Value)
            Next
        End Sub

    End Class

    ''' <summary>One configured field; Name is also the source column it is filled from.</summary>
    Public Class DTSCustomField
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("DTSCustomField", "DTSCustomFieldID")
        End Sub

        Public Property DTSCustomFieldID As Long
        Public Property Name As String
        Public Property IsLineField As Boolean
        ''' <summary>The value to store with the next InsertRecord (not a column).</summary>
        Public Property Value As Object
    End Class

End Namespace
