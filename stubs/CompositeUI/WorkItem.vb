' Stand-in for the Composite UI Application Block (Microsoft.Practices.CompositeUI and
' Microsoft.Practices.ObjectBuilder): a small working replacement written from its callers in
' this module. Work items with services, smart parts, workspaces and child work items; objects
' built through their injection constructor and dependency attributes; an event broker that joins
' publications to subscriptions by topic.
Imports System.Reflection
Imports Microsoft.Practices.CompositeUI.Collections
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.ObjectBuilder

Namespace Microsoft.Practices.CompositeUI

    ''' <summary>
    ''' A container of services, smart parts, workspaces and child work items; lookups of services
    ''' and workspaces go on to the parent work item.
    ''' </summary>
    Public Class WorkItem

#Region "Fields"
        Private _parent As WorkItem
        Private ReadOnly _services As ServiceCollection
        Private ReadOnly _workItems As ManagedObjectCollection(Of WorkItem)
        Private ReadOnly _smartParts As ManagedObjectCollection(Of Object)
        Private ReadOnly _items As ManagedObjectCollection(Of Object)
        Private ReadOnly _workspaces As ManagedObjectCollection(Of IWorkspace)
        Private ReadOnly _eventTopics As ManagedObjectCollection(Of EventTopic)
#End Region

        Public Sub New()
            _services = New ServiceCollection(Me)
            _workItems = New ManagedObjectCollection(Of WorkItem)(Me)
            _smartParts = New ManagedObjectCollection(Of Object)(Me)
            _items = New ManagedObjectCollection(Of Object)(Me)
            _workspaces = New ManagedObjectCollection(Of IWorkspace)(Me)
            _eventTopics = New ManagedObjectCollection(Of EventTopic)(Me)
        End Sub

#Region "Properties"
        Public ReadOnly Property Parent() As WorkItem
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property RootWorkItem() As WorkItem
            Get
                Return If(_parent Is Nothing, Me, _parent.RootWorkItem)
            End Get
        End Property

        Public ReadOnly Property Services() As ServiceCollection
            Get
                Return _services
            End Get
        End Property

        Public ReadOnly Property WorkItems() As ManagedObjectCollection(Of WorkItem)
            Get
                Return _workItems
            End Get
        End Property

        Public ReadOnly Property SmartParts() As ManagedObjectCollection(Of Object)
            Get
                Return _smartParts
            End Get
        End Property

        Public ReadOnly Property Items() As ManagedObjectCollection(Of Object)
            Get
                Return _items
            End Get
        End Property

        Public ReadOnly Property Workspaces() As ManagedObjectCollection(Of IWorkspace)
            Get
                Return _workspaces
            End Get
        End Property

        ''' <summary>
        ''' The event topics; every work item reaches the topics of its root, so a global
        ''' publication reaches every subscriber.
        ''' </summary>
        Public ReadOnly Property EventTopics() As ManagedObjectCollection(Of EventTopic)
            Get
                Return If(_parent Is Nothing, _eventTopics, RootWorkItem.EventTopics)
            End Get
        End Property
#End Region

#Region "Building"
        ''' <summary>
        ''' Called once the work item has been added to its parent.
        ''' </summary>
        Protected Overridable Sub OnBuiltUp()
        End Sub

        Friend Sub Attach(ByVal parent As WorkItem)
            _parent = parent
            OnBuiltUp()
        End Sub

        ''' <summary>
        ''' Builds an object of the given type in this work item: its injection constructor, its
        ''' service dependencies and CreateNew properties, then its event publications and
        ''' subscriptions.
        ''' </summary>
        Public Function BuildNew(ByVal typeToBuild As Type) As Object
            Dim instance As Object = Construct(typeToBuild)
            If TypeOf instance Is WorkItem Then
                DirectCast(instance, WorkItem).Attach(Me)
            End If
            BuildUp(instance)
            Return instance
        End Function

        Private Function Construct(ByVal typeToBuild As Type) As Object
            Dim ctors As ConstructorInfo() = typeToBuild.GetConstructors()
            Dim ctor As ConstructorInfo = ctors.FirstOrDefault(Function(c) c.IsDefined(GetType(InjectionConstructorAttribute), True))
            If ctor Is Nothing Then ctor = ctors.FirstOrDefault(Function(c) c.GetParameters().Length = 0)
            If ctor Is Nothing Then ctor = ctors.First()
            Dim args As Object() = ctor.GetParameters().Select(Function(p) Resolve(p.ParameterType, p.IsDefined(GetType(CreateNewAttribute), True))).ToArray()
            Return ctor.Invoke(args)
        End Function

        Private Function Resolve(ByVal dependencyType As Type, ByVal createNew As Boolean) As Object
            If createNew Then Return BuildNew(dependencyType)
            If dependencyType.IsAssignableFrom(GetType(WorkItem)) OrElse dependencyType.IsInstanceOfType(Me) Then Return Me
            Return _services.Get(dependencyType, True)
        End Function

        ''' <summary>
        ''' Fills the dependencies of an existing object and joins it to the event broker.
        ''' </summary>
        Public Sub BuildUp(ByVal instance As Object)
            Const flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            Dim t As Type = instance.GetType()
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each prop As PropertyInfo In t.GetProperties(flags Or BindingFlags.DeclaredOnly)
                    If prop.GetIndexParameters().Length > 0 OrElse Not prop.CanWrite Then Continue For
                    Dim isNew As Boolean = prop.IsDefined(GetType(CreateNewAttribute), True)
                    If isNew OrElse prop.IsDefined(GetType(ServiceDependencyAttribute), True) Then
                        prop.SetValue(instance, Resolve(prop.PropertyType, isNew), Nothing)
                    End If
                Next
                For Each field As FieldInfo In t.GetFields(flags Or BindingFlags.DeclaredOnly)
                    Dim isNew As Boolean = field.IsDefined(GetType(CreateNewAttribute), True)
                    If isNew OrElse field.IsDefined(GetType(ServiceDependencyAttribute), True) Then
                        field.SetValue(instance, Resolve(field.FieldType, isNew))
                    End If
                Next
                t = t.BaseType
            End While
            For Each evt As EventInfo In instance.GetType().GetEvents(flags)
                For Each pub As EventPublicationAttribute In evt.GetCustomAttributes(GetType(EventPublicationAttribute), True)
                    EventTopics(pub.Topic).AddPublication(instance, evt)
                Next
            Next
            t = instance.GetType()
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each method As MethodInfo In t.GetMethods(flags Or BindingFlags.DeclaredOnly)
                    For Each subscription As EventSubscriptionAttribute In method.GetCustomAttributes(GetType(EventSubscriptionAttribute), True)
                        EventTopics(subscription.Topic).AddSubscription(instance, method, subscription.Thread)
                    Next
                Next
                t = t.BaseType
            End While
        End Sub

        ''' <summary>
        ''' Takes an object out of the event broker.
        ''' </summary>
        Public Sub TearDown(ByVal instance As Object)
            For Each topic As EventTopic In EventTopics.Values
                topic.RemoveObject(instance)
            Next
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Marks a constructor parameter, property or field that is filled from the work item's services.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Parameter Or AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class ServiceDependencyAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' A module's entry point: the shell builds it in the root work item and calls Load.
    ''' </summary>
    Public MustInherit Class ModuleInit
        Public Overridable Sub Load()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Practices.ObjectBuilder

    ''' <summary>The constructor the builder uses.</summary>
    <AttributeUsage(AttributeTargets.Constructor)>
    Public Class InjectionConstructorAttribute
        Inherits Attribute
    End Class

    ''' <summary>A property, field or parameter that gets a newly built object.</summary>
    <AttributeUsage(AttributeTargets.Parameter Or AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class CreateNewAttribute
        Inherits Attribute
    End Class

End Namespace
