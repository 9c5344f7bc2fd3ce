' Stand-in for the host's Obtaza.Data.Core: data fields and validation exceptions of persistent objects.
Imports System.Reflection

Namespace Obtaza.Data.Core

    ''' <summary>One mapped column of a persistent object; its value is the object's property.</summary>
    Public Class DataField
        Private ReadOnly _owner As Object
        Private ReadOnly _property As PropertyInfo

        Public Sub New(ByVal owner As Object, ByVal prop As PropertyInfo)
            _owner = owner
            _property = prop
        End Sub

        Public ReadOnly Property FieldName As String
            Get
                Return _property.Name
            End Get
        End Property

        Public Property CurrentValue As Object
            Get
                Return _property.GetValue(_owner, Nothing)
            End Get
            Set(ByVal value As Object)
                _property.SetValue(_owner, Obtaza.Connect.Database.PersistentObject.ConvertTo(value, _property.PropertyType), Nothing)
            End Set
        End Property
    End Class

    Public Class DataFieldCollection
        Inherits List(Of DataField)

        Default Public Overloads ReadOnly Property Item(ByVal fieldName As String) As DataField
            Get
                Return Find(Function(f) f.FieldName.Equals(fieldName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    ''' <summary>One broken rule of a persistent object.</summary>
    Public Class AvDataException
        Inherits Exception

        Public Sub New(ByVal field As DataField, ByVal message As String)
            MyBase.New(message)
            DataField = field
        End Sub

        Public ReadOnly Property DataField As DataField
    End Class

    ''' <summary>Thrown by Update when an object breaks one or more rules.</summary>
    Public Class AvValidationException
        Inherits Exception

        Public Sub New(ByVal broken As List(Of AvDataException))
            MyBase.New(broken(0).Message)
            ExceptionList = broken
        End Sub

        Public ReadOnly Property ExceptionList As List(Of AvDataException)
    End Class

End Namespace
