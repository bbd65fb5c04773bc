' Stand-in for the Composite UI Application Block: the event broker.
Imports System.Reflection
Imports System.Threading

Namespace Microsoft.Practices.CompositeUI.EventBroker

    Public Enum PublicationScope
        [Global]
        WorkItem
        Descendants
    End Enum

    Public Enum ThreadOption
        Publisher
        UserInterface
        Background
    End Enum

    ''' <summary>Marks an event that publishes the topic.</summary>
    <AttributeUsage(AttributeTargets.Event, AllowMultiple:=True)>
    Public Class EventPublicationAttribute
        Inherits Attribute

        Private ReadOnly _topic As String
        Private ReadOnly _scope As PublicationScope

        Public Sub New(ByVal topic As String, ByVal scope As PublicationScope)
            _topic = topic
            _scope = scope
        End Sub

        Public ReadOnly Property Topic() As String
            Get
                Return _topic
            End Get
        End Property

        Public ReadOnly Property Scope() As PublicationScope
            Get
                Return _scope
            End Get
        End Property
    End Class

    ''' <summary>Marks a method that the topic calls with (sender, e).</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class EventSubscriptionAttribute
        Inherits Attribute

        Private ReadOnly _topic As String

        Public Sub New(ByVal topic As String)
            _topic = topic
        End Sub

        Public ReadOnly Property Topic() As String
            Get
                Return _topic
            End Get
        End Property

        Public Property Thread() As ThreadOption = ThreadOption.Publisher
    End Class

    ''' <summary>
    ''' One topic of the broker: the events that publish it and the methods that subscribe to it.
    ''' </summary>
    Public Class EventTopic

        Private Class Subscription
            Public Subscriber As Object
            Public Method As MethodInfo
            Public Context As SynchronizationContext
        End Class

        Private Class Publication
            Public Publisher As Object
            Public EventInfo As EventInfo
            Public Handler As [Delegate]
        End Class

        ''' <summary>Hands a publisher's event on to its topic.</summary>
        Private Class Relay
            Private ReadOnly _topic As EventTopic

            Public Sub New(ByVal topic As EventTopic)
                _topic = topic
            End Sub

            Public Sub Handle(ByVal sender As Object, ByVal e As EventArgs)
                _topic.Fire(sender, e, Nothing, PublicationScope.Global)
            End Sub
        End Class

        Private ReadOnly _name As String
        Private ReadOnly _subscriptions As New List(Of Subscription)
        Private ReadOnly _publications As New List(Of Publication)

        Public Sub New(ByVal name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property SubscriptionCount() As Integer
            Get
                Return _subscriptions.Count
            End Get
        End Property

        Public Sub AddPublication(ByVal publisher As Object, ByVal eventInfo As EventInfo)
            Dim relayMethod As MethodInfo = GetType(Relay).GetMethod("Handle")
            Dim handler As [Delegate] = [Delegate].CreateDelegate(eventInfo.EventHandlerType, New Relay(Me), relayMethod)
            eventInfo.AddEventHandler(publisher, handler)
            _publications.Add(New Publication With {.Publisher = publisher, .EventInfo = eventInfo, .Handler = handler})
        End Sub

        Public Sub AddSubscription(ByVal subscriber As Object, ByVal method As MethodInfo, ByVal thread As ThreadOption)
            Dim context As SynchronizationContext = Nothing
            ' Background subscribers get no context and run on the publisher's thread in this
            ' stub, unlike CAB, which runs them on a background thread.
            If thread = ThreadOption.UserInterface Then context = SynchronizationContext.Current
            _subscriptions.Add(New Subscription With {.Subscriber = subscriber, .Method = method, .Context = context})
        End Sub

        Public Sub RemoveObject(ByVal item As Object)
            _subscriptions.RemoveAll(Function(s) s.Subscriber Is item)
            For Each pub As Publication In _publications.Where(Function(p) p.Publisher Is item).ToList()
                pub.EventInfo.RemoveEventHandler(pub.Publisher, pub.Handler)
                _publications.Remove(pub)
            Next
        End Sub

        ''' <summary>
        ''' Calls every subscriber of the topic; a user-interface subscriber runs on the thread that
        ''' subscribed it.
        ''' </summary>
        Public Sub Fire(ByVal sender As Object, ByVal e As EventArgs, ByVal workItem As WorkItem, ByVal scope As PublicationScope)
            ' Every subscriber is called whatever the scope and work item, so WorkItem and
            ' Descendants publications reach all of them in this stub, unlike CAB, which limits
            ' them to the publisher's work item and its children.
            For Each s As Subscription In _subscriptions.ToList()
                Dim callback As SendOrPostCallback = Sub(state) Invoke(s, sender, e)
                If s.Context IsNot Nothing AndAlso SynchronizationContext.Current IsNot s.Context Then
                    s.Context.Send(callback, Nothing)
                Else
                    callback(Nothing)
                End If
            Next
        End Sub

        Private Shared Sub Invoke(ByVal s As Subscription, ByVal sender As Object, ByVal e As EventArgs)
            Try
                ' The first subscriber that throws stops the rest, unlike CAB, which calls every
                ' subscriber and then throws one exception holding all failures.
                s.Method.Invoke(s.Subscriber, New Object() {sender, e})
            Catch ex As TargetInvocationException
                Throw New EventTopicException(ex.InnerException)
            End Try
        End Sub
    End Class

    ''' <summary>A subscriber of a topic threw.</summary>
    Public Class EventTopicException
        Inherits Exception

        Public Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

End Namespace
