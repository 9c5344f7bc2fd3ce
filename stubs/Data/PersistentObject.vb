' Stand-in for the host's persistent-object layer: an object is one row of a SQLite table of the
' session's data server; each read/write property whose name is a column of that table is mapped.
Imports System.Reflection
Imports Obtaza.Data.Core

Namespace Obtaza.Connect.Database

    Public MustInherit Class PersistentObject

        Private Shared ReadOnly _columns As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _table As String
        Private ReadOnly _key As String
        Private _isNew As Boolean = True

        Protected Sub New(ByVal table As String, ByVal key As String)
            _table = table
            _key = key
            For Each prop As PropertyInfo In MappedProperties()
                If prop.PropertyType Is GetType(String) Then prop.SetValue(Me, String.Empty, Nothing)
            Next
        End Sub

        Public ReadOnly Property TableName As String
            Get
                Return _table
            End Get
        End Property

        Public ReadOnly Property KeyName As String
            Get
                Return _key
            End Get
        End Property

        ''' <summary>True until the object is first inserted or loaded.</summary>
        Public ReadOnly Property IsNew As Boolean
            Get
                Return _isNew
            End Get
        End Property

        Protected Shared ReadOnly Property DataServer As DataServer
            Get
                Return Obtaza.Connect.Component.DataServer
            End Get
        End Property

        Public Property KeyValue As Long
            Get
                Return Convert.ToInt64(Me.GetType().GetProperty(_key).GetValue(Me, Nothing))
            End Get
            Set(ByVal value As Long)
                Dim prop As PropertyInfo = Me.GetType().GetProperty(_key)
                prop.SetValue(Me, Convert.ChangeType(value, prop.PropertyType), Nothing)
            End Set
        End Property

        ''' <summary>The table's columns, as the database has them.</summary>
        Public Shared Function Columns(ByVal table As String) As List(Of String)
            SyncLock _columns
                Dim list As List(Of String) = Nothing
                If Not _columns.TryGetValue(table, list) Then
                    list = (From row As DataRow In DataServer.Query(String.Format("pragma table_info([{0}])", table)).Rows
                            Select CStr(row("name"))).ToList()
                    _columns(table) = list
                End If
                Return list
            End SyncLock
        End Function

        Public Shared Sub ForgetColumns()
            SyncLock _columns
                _columns.Clear()
            End SyncLock
        End Sub

        Private Function MappedProperties() As IEnumerable(Of PropertyInfo)
            Return From prop In Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                   Where prop.CanRead AndAlso prop.CanWrite AndAlso prop.GetIndexParameters().Length = 0 AndAlso IsSimple(prop.PropertyType)
        End Function

        Private Function ColumnProperties() As IEnumerable(Of PropertyInfo)
            Dim cols As List(Of String) = Columns(_table)
            Return MappedProperties().Where(Function(p) cols.Contains(p.Name, StringComparer.OrdinalIgnoreCase))
        End Function

        Private Shared Function IsSimple(ByVal t As Type) As Boolean
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date)
        End Function

        ''' <summary>The mapped column values, by column name.</summary>
        Public ReadOnly Property Fields As DataFieldCollection
            Get
                Dim list As New DataFieldCollection
                For Each prop As PropertyInfo In ColumnProperties()
                    list.Add(New DataField(Me, prop))
                Next
                Return list
            End Get
        End Property

        ''' <summary>Fills the mapped properties from a row; the object is then a stored one.</summary>
        Public Sub LoadRow(ByVal row As DataRow)
            For Each prop As PropertyInfo In MappedProperties()
                If row.Table.Columns.Contains(prop.Name) Then prop.SetValue(Me, ConvertTo(row(prop.Name), prop.PropertyType), Nothing)
            Next
            _isNew = False
        End Sub

        Public Shared Function ConvertTo(ByVal value As Object, ByVal t As Type) As Object
            If value Is Nothing OrElse IsDBNull(value) Then
                If t Is GetType(String) Then Return String.Empty
                Return If(t.IsValueType, Activator.CreateInstance(t), Nothing)
            End If
            If t.IsEnum Then Return [Enum].ToObject(t, Convert.ToInt64(value))
            If t Is GetType(Date) AndAlso TypeOf value Is String Then Return Date.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
            If t Is GetType(Boolean) AndAlso TypeOf value Is String Then Return CStr(value) = "1" OrElse CStr(value).ToLower = "true"
            Return Convert.ChangeType(value, t, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Broken rules of this object; Update refuses to store it while any is listed.</summary>
        Protected Overridable Sub Validate(ByVal broken As List(Of AvDataException))
        End Sub

        Protected Function FieldOf(ByVal name As String) As DataField
            Return New DataField(Me, Me.GetType().GetProperty(name))
        End Function

        ''' <summary>Inserts a new object (and sets its identity) or updates a stored one by key.</summary>
        Public Overridable Sub Update()
            Dim broken As New List(Of AvDataException)
            Validate(broken)
            If broken.Count > 0 Then Throw New AvValidationException(broken)

            Dim props = ColumnProperties().Where(Function(p) Not p.Name.Equals(_key, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim sql As String
            If _isNew Then
                sql = String.Format("insert into [{0}] ({1}) values ({2})", _table,
                                    String.Join(", ", props.Select(Function(p) "[" & p.Name & "]")),
                                    String.Join(", ", props.Select(Function(p) "@" & p.Name)))
            Else
                sql = String.Format("update [{0}] set {1} where [{2}] = @{2}", _table,
                                    String.Join(", ", props.Select(Function(p) String.Format("[{0}] = @{0}", p.Name))), _key)
            End If
            Using cmd As IDbCommand = DataServer.PrepareTextCommand(sql)
                For Each prop As PropertyInfo In props
                    DataServer.AddParameter(cmd, "@" & prop.Name, prop.GetValue(Me, Nothing))
                Next
                If Not _isNew Then DataServer.AddParameter(cmd, "@" & _key, KeyValue)
                cmd.ExecuteNonQuery()
            End Using
            If _isNew Then
                KeyValue = CLng(DataServer.ExecuteScalar("select last_insert_rowid()"))
                _isNew = False
            End If
        End Sub

        ''' <summary>Deletes the stored row of this object.</summary>
        Public Overridable Sub Delete()
            If Not _isNew Then DataServer.Execute(String.Format("delete from [{0}] where [{1}] = @p0", _table, _key), KeyValue)
        End Sub

    End Class

    ''' <summary>A list of persistent objects of one table, loaded for the active company.</summary>
    Public Class PersistentCollection(Of T As {PersistentObject, New})
        Inherits List(Of T)

        Protected Shared ReadOnly Property DataServer As DataServer
            Get
                Return Obtaza.Connect.Component.DataServer
            End Get
        End Property

        Protected Shared ReadOnly Property Table As String
            Get
                Return New T().TableName
            End Get
        End Property

        Protected Shared ReadOnly Property Key As String
            Get
                Return New T().KeyName
            End Get
        End Property

        ''' <summary>A new unsaved object, appended to this list; its first Update inserts it.</summary>
        Public Function AddNew() As T
            Dim item As New T
            Add(item)
            Return item
        End Function

        ''' <summary>Clears the list, then loads every row the caller's SQL returns.</summary>
        Public Function LoadBySQL(ByVal sql As String, ByVal ParamArray values() As Object) As Boolean
            Clear()
            For Each row As DataRow In DataServer.Query(sql, values).Rows
                Dim item As New T
                item.LoadRow(row)
                Add(item)
            Next
            Return Count > 0
        End Function

        ''' <summary>
        ''' Clears the list, then loads the active company's rows that meet the condition (values bound
        ''' to @p0, @p1, ...), in key order.
        ''' </summary>
        Protected Function LoadWhere(ByVal condition As String, ByVal ParamArray values() As Object) As Boolean
            Dim scope As String = If(PersistentObject.Columns(Table).Contains("CompanyID", StringComparer.OrdinalIgnoreCase),
                                     "CompanyID = " & Obtaza.Connect.Component.ActiveCompanyId & " and ", String.Empty)
            Return LoadBySQL(String.Format("select * from [{0}] where {1}({2}) order by [{3}]", Table, scope, condition, Key), values)
        End Function

        Protected Shared Function FetchWhere(ByVal condition As String, ByVal ParamArray values() As Object) As T
            Dim list As New PersistentCollection(Of T)
            list.LoadWhere(condition, values)
            Return list.FirstOrDefault()
        End Function

        ''' <summary>Deletes the stored row with that key; the list itself is left as it is.</summary>
        Public Sub Delete(ByVal id As Long)
            DataServer.Execute(String.Format("delete from [{0}] where [{1}] = @p0", Table, Key), id)
        End Sub

    End Class

End Namespace
