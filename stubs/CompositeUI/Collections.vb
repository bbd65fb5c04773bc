' Stand-in for the Composite UI Application Block: the collections of a work item.
Imports Microsoft.Practices.CompositeUI.EventBroker

Namespace Microsoft.Practices.CompositeUI.Collections

    ''' <summary>
    ''' The services of a work item, by the type they are registered as; a lookup goes on to the
    ''' parent work item.
    ''' </summary>
    Public Class ServiceCollection
        Private ReadOnly _owner As WorkItem
        Private ReadOnly _services As New Dictionary(Of Type, Object)

        Public Sub New(ByVal owner As WorkItem)
            _owner = owner
        End Sub

        Public Sub Add(Of TService)(ByVal service As TService)
            Add(GetType(TService), service)
        End Sub

        Public Sub Add(ByVal serviceType As Type, ByVal service As Object)
            _services(serviceType) = service
        End Sub

        ''' <summary>Builds a service in the owning work item and registers it as TRegisterAs.</summary>
        Public Function AddNew(Of TService, TRegisterAs)() As TService
            Dim service As TService = CType(_owner.BuildNew(GetType(TService)), TService)
            Add(GetType(TRegisterAs), service)
            Return service
        End Function

        Public Function [Get](Of TService)() As TService
            Return CType([Get](GetType(TService), False), TService)
        End Function

        Public Function [Get](Of TService)(ByVal ensureExists As Boolean) As TService
            Return CType([Get](GetType(TService), ensureExists), TService)
        End Function

        Public Function [Get](ByVal serviceType As Type, ByVal ensureExists As Boolean) As Object
            Dim service As Object = Nothing
            If _services.TryGetValue(serviceType, service) Then Return service
            If _owner.Parent IsNot Nothing Then Return _owner.Parent.Services.Get(serviceType, ensureExists)
            If ensureExists Then Throw New ServiceMissingException(serviceType)
            Return Nothing
        End Function
    End Class

    ''' <summary>A required service that no work item up to the root holds.</summary>
    Public Class ServiceMissingException
        Inherits Exception

        Public Sub New(ByVal serviceType As Type)
            MyBase.New("Service " & serviceType.FullName & " is not available in the current context.")
        End Sub
    End Class

    ''' <summary>
    ''' Named objects of a work item; a lookup by name goes on to the parent work item. Objects
    ''' added with AddNew are built in the owning work item.
    ''' </summary>
    Public Class ManagedObjectCollection(Of TItem)
        Private ReadOnly _owner As WorkItem
        Private ReadOnly _items As New Dictionary(Of String, TItem)

        Public Sub New(ByVal owner As WorkItem)
            _owner = owner
        End Sub

        Public ReadOnly Property Values() As List(Of TItem)
            Get
                Return _items.Values.ToList()
            End Get
        End Property

        Public Function AddNew(Of TTypeToBuild As TItem)() As TTypeToBuild
            Dim item As TTypeToBuild = CType(_owner.BuildNew(GetType(TTypeToBuild)), TTypeToBuild)
            _items(Guid.NewGuid().ToString()) = item
            Return item
        End Function

        Public Sub Add(ByVal item As TItem, ByVal id As String)
            _items(id) = item
        End Sub

        ''' <summary>
        ''' The object of that name here or in a parent work item. Event topics are made when first
        ''' asked for.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal id As String) As TItem
            Get
                Dim found As TItem = Nothing
                If _items.TryGetValue(id, found) Then Return found
                Dim topicType As Boolean = GetType(TItem) Is GetType(EventTopic)
                If Not topicType AndAlso _owner.Parent IsNot Nothing Then
                    Dim parentCollection As Object = Nothing
                    If GetType(TItem) Is GetType(SmartParts.IWorkspace) Then parentCollection = _owner.Parent.Workspaces
                    If parentCollection IsNot Nothing Then Return DirectCast(parentCollection, ManagedObjectCollection(Of TItem))(id)
                End If
                If topicType Then
                    found = CType(CObj(New EventTopic(id)), TItem)
                    _items(id) = found
                End If
                Return found
            End Get
        End Property

        Public Sub Remove(ByVal item As TItem)
            For Each key As String In _items.Where(Function(p) Object.Equals(p.Value, item)).Select(Function(p) p.Key).ToList()
                _items.Remove(key)
            Next
            _owner.TearDown(item)
        End Sub
    End Class

End Namespace
