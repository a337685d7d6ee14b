' Stand-in for the Composite UI Application Block (Microsoft.Practices.CompositeUI and its
' EventBroker), which no registry serves: work items with services, state and built objects,
' and topics that join <EventPublication> events to <EventSubscription> methods.
Imports System.Reflection

Namespace Microsoft.Practices.CompositeUI

    <AttributeUsage(AttributeTargets.Parameter Or AttributeTargets.Property)> _
    Public Class ServiceDependencyAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property)> _
    Public Class CreateNewAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' One work item, the root: its services, its state and the topics of its tree.
    ''' </summary>
    Public Class WorkItem
        Private ReadOnly _topics As New Dictionary(Of String, EventBroker.EventTopic)
        Public ReadOnly State As New Hashtable
        Public ReadOnly Services As New ServiceCollection
        Public ReadOnly Items As New ManagedObjectCollection(Me)

        Public ReadOnly Property RootWorkItem() As WorkItem
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property EventTopics(ByVal topic As String) As EventBroker.EventTopic
            Get
                If Not _topics.ContainsKey(topic) Then _topics(topic) = New EventBroker.EventTopic
                Return _topics(topic)
            End Get
        End Property
    End Class

    Public Class ServiceCollection
        Private ReadOnly _services As New Dictionary(Of Type, Object)

        Public Sub Add(Of TService)(ByVal service As TService)
            _services(GetType(TService)) = service
        End Sub

        Public Function [Get](Of TService)(ByVal ensureExists As Boolean) As TService
            If ensureExists AndAlso Not _services.ContainsKey(GetType(TService)) Then
                ' The library's collection throws its own ServiceMissingException here, not
                ' InvalidOperationException.
                Throw New InvalidOperationException("Service " & GetType(TService).Name & " is missing.")
            End If
            Return DirectCast([Get](GetType(TService)), TService)
        End Function

        Friend Function [Get](ByVal serviceType As Type) As Object
            Dim service As Object = Nothing
            _services.TryGetValue(serviceType, service)
            Return service
        End Function
    End Class

    ''' <summary>
    ''' Builds objects into the work item: constructor parameters and <ServiceDependency()>
    ''' properties from the services (the work item for a WorkItem), <CreateNew()> properties
    ''' built the same way, then the object's events and subscriptions joined by topic.
    ''' </summary>
    Public Class ManagedObjectCollection
        Private ReadOnly _workItem As WorkItem

        Friend Sub New(ByVal workItem As WorkItem)
            _workItem = workItem
        End Sub

        Public Function AddNew(Of TItem)() As TItem
            Return DirectCast(AddNew(GetType(TItem)), TItem)
        End Function

        Public Function AddNew(ByVal itemType As Type) As Object
            Dim ctor As ConstructorInfo = itemType.GetConstructors()(0)
            Dim item As Object = ctor.Invoke(Array.ConvertAll(ctor.GetParameters(), Function(p) Resolve(p.ParameterType)))
            For Each prop As PropertyInfo In itemType.GetProperties()
                If prop.IsDefined(GetType(ServiceDependencyAttribute), True) Then prop.SetValue(item, Resolve(prop.PropertyType), Nothing)
                If prop.IsDefined(GetType(CreateNewAttribute), True) Then prop.SetValue(item, AddNew(prop.PropertyType), Nothing)
            Next
            For Each ev As EventInfo In itemType.GetEvents()
                For Each pub As EventBroker.EventPublicationAttribute In ev.GetCustomAttributes(GetType(EventBroker.EventPublicationAttribute), True)
                    ev.AddEventHandler(item, [Delegate].CreateDelegate(ev.EventHandlerType, _workItem.RootWorkItem.EventTopics(pub.Topic), GetType(EventBroker.EventTopic).GetMethod("Fire")))
                Next
            Next
            For Each method As MethodInfo In itemType.GetMethods()
                For Each subscription As EventBroker.EventSubscriptionAttribute In method.GetCustomAttributes(GetType(EventBroker.EventSubscriptionAttribute), True)
                    _workItem.RootWorkItem.EventTopics(subscription.Topic).Subscribers.Add(New KeyValuePair(Of Object, MethodInfo)(item, method))
                Next
            Next
            Return item
        End Function

        Private Function Resolve(ByVal dependencyType As Type) As Object
            If dependencyType Is GetType(WorkItem) Then Return _workItem
            Return _workItem.Services.Get(dependencyType)
        End Function
    End Class

End Namespace

Namespace Microsoft.Practices.CompositeUI.EventBroker

    Public Enum PublicationScope
        [Global]
    End Enum

    Public Enum ThreadOption
        UserInterface
    End Enum

    <AttributeUsage(AttributeTargets.Event)> _
    Public Class EventPublicationAttribute
        Inherits Attribute
        Public ReadOnly Topic As String

        Public Sub New(ByVal topic As String, ByVal scope As PublicationScope)
            Me.Topic = topic
        End Sub
    End Class

    ''' <summary>
    ''' Subscribers run on the publishing thread.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)> _
    Public Class EventSubscriptionAttribute
        Inherits Attribute
        Public ReadOnly Topic As String
        ''' <summary>
        ''' Stored but never read. The CAB broker marshals a UserInterface subscriber onto the user
        ''' interface thread.
        ''' </summary>
        Public Thread As ThreadOption

        Public Sub New(ByVal topic As String)
            Me.Topic = topic
        End Sub
    End Class

    Public Class EventTopic
        Friend ReadOnly Subscribers As New List(Of KeyValuePair(Of Object, System.Reflection.MethodInfo))

        Public Sub Fire(ByVal sender As Object, ByVal e As EventArgs)
            For Each subscriber As KeyValuePair(Of Object, System.Reflection.MethodInfo) In Subscribers.ToArray()
                ' A throwing subscriber stops this loop at once, and reflection wraps its
                ' exception in TargetInvocationException. The CAB broker still calls the remaining
                ' subscribers and reports all failures together in an EventTopicException.
                subscriber.Value.Invoke(subscriber.Key, New Object() {sender, e})
            Next
        End Sub
    End Class

End Namespace
