Imports System.Reflection

Namespace Infrastructure.Interface.BusinessEntities

    ''' <summary>
    ''' A business entity that remembers the values of its properties as they were when it was
    ''' loaded or its changes were last accepted.
    ''' </summary>
    Public Class cWICBusinessObject

        Private _originalValues As Dictionary(Of String, Object)

        ''' <summary>
        ''' The value the named property had when the object was loaded or last accepted;
        ''' Nothing for an object never accepted.
        ''' </summary>
        Public ReadOnly Property OriginalValues(ByVal propertyName As String) As Object
            Get
                Dim value As Object = Nothing
                If _originalValues IsNot Nothing Then _originalValues.TryGetValue(propertyName, value)
                Return value
            End Get
        End Property

        ''' <summary>True while the object has never been accepted (it is not saved yet).</summary>
        Public ReadOnly Property isNew As Boolean
            Get
                Return _originalValues Is Nothing
            End Get
        End Property

        ''' <summary>True when a property value differs from its original value.</summary>
        Public ReadOnly Property isChanged As Boolean
            Get
                Return _originalValues IsNot Nothing AndAlso
                    ValueProperties().Any(Function(p) Not Object.Equals(p.GetValue(Me, Nothing), _originalValues(p.Name)))
            End Get
        End Property

        ''' <summary>
        ''' Takes the current property values as the original ones, for this object and for the
        ''' business objects in its lists. The data service calls it after loading or saving.
        ''' </summary>
        Public Sub AcceptChanges()
            _originalValues = ValueProperties().ToDictionary(Function(p) p.Name, Function(p) p.GetValue(Me, Nothing))
            For Each prop As PropertyInfo In StoredProperties().Where(Function(p) GetType(IList).IsAssignableFrom(p.PropertyType))
                Dim items As IList = CType(prop.GetValue(Me, Nothing), IList)
                If items IsNot Nothing Then
                    For Each child As cWICBusinessObject In items.OfType(Of cWICBusinessObject)()
                        child.AcceptChanges()
                    Next
                End If
            Next
        End Sub

        ''' <summary>The properties that hold data: readable, writable and not indexed.</summary>
        Private Function StoredProperties() As IEnumerable(Of PropertyInfo)
            Return Me.GetType().GetProperties().Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0)
        End Function

        ''' <summary>The stored properties that are not lists.</summary>
        Private Function ValueProperties() As IEnumerable(Of PropertyInfo)
            Return StoredProperties().Where(Function(p) Not GetType(IList).IsAssignableFrom(p.PropertyType))
        End Function

    End Class

End Namespace
