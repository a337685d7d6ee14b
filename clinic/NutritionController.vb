Imports System.IO
Imports System.Xml.Serialization
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.NutritionController.Interface.BusinessEntities
Imports TALMEBEX.NutritionController.Interface.Services

Namespace NutritionController.Interface.BusinessEntities

    ''' <summary>
    ''' Each list entry is a Topic element in Nutrition.xml, and the properties marked XmlAttribute
    ''' are read from its attributes.
    ''' </summary>
    <XmlType("Topic")> _
    Public Class cNutritionEducationTopicReadOnly
        <XmlAttribute()> Public Property Description As String
        <XmlAttribute()> Public Property Status As String
        ''' <summary>
        ''' XmlElement with no wrapper element: each SubTopic child element becomes one entry, in
        ''' file order.
        ''' </summary>
        <XmlElement("SubTopic")> Public Property cNutritionEducationSubTopicReadOnlyList As New ClientList(Of cNutritionEducationSubTopicReadOnly)
        ''' <summary>
        ''' The topic's Pamphlet child elements, read the same way.
        ''' </summary>
        <XmlElement("Pamphlet")> Public Property cNutritionEducationPamphletReadOnlyList As New ClientList(Of cNutritionEducationPamphletReadOnly)
    End Class

    Public Class cNutritionEducationSubTopicReadOnly
        <XmlAttribute()> Public Property Description As String
        <XmlAttribute()> Public Property Status As String
        ''' <summary>
        ''' Point child elements become this subtopic's counseling points.
        ''' </summary>
        <XmlElement("Point")> Public Property cNutritionEducationCounselingPointReadOnlyList As New ClientList(Of cNutritionEducationCounselingPointReadOnly)
    End Class

    ''' <summary>
    ''' ParticipantTypes, here and on pamphlets, holds the participant type codes it is for,
    ''' separated by spaces.
    ''' </summary>
    Public Class cNutritionEducationCounselingPointReadOnly
        <XmlAttribute()> Public Property ID As Integer
        <XmlAttribute()> Public Property Description As String
        <XmlAttribute()> Public Property Status As String
        <XmlAttribute()> Public Property ParticipantTypes As String
    End Class

    Public Class cNutritionEducationPamphletReadOnly
        <XmlAttribute()> Public Property ID As Integer
        <XmlAttribute()> Public Property Description As String
        <XmlAttribute()> Public Property Status As String
        <XmlAttribute()> Public Property ParticipantTypes As String
        ''' <summary>
        ''' The local agency the pamphlet belongs to; the pamphlet queries keep only pamphlets
        ''' matching laId.
        ''' </summary>
        <XmlAttribute()> Public Property LA_ID As Integer
    End Class

End Namespace

Namespace NutritionController.Interface.Services

    Public Interface INutritionService
        Function GetNutritionEducationTopicsWithCouselingPoints(ByVal activeOnly As Boolean) As List(Of cNutritionEducationTopicReadOnly)
        Function GetNutritionEducationTopicsWithCouselingPoints(ByVal activeOnly As Boolean, ByVal participantType As String) As List(Of cNutritionEducationTopicReadOnly)
        Function GetNutritionEducationTopicsWithPamphlets(ByVal activeOnly As Boolean, ByVal laId As Integer) As List(Of cNutritionEducationTopicReadOnly)
        Function GetNutritionEducationTopicsWithPamphlets(ByVal activeOnly As Boolean, ByVal participantType As String, ByVal laId As Integer) As List(Of cNutritionEducationTopicReadOnly)
    End Interface

End Namespace

Namespace NutritionController

    ''' <summary>
    ''' The topics in Nutrition.xml, read anew at every call, since callers edit the child lists.
    ''' activeOnly leaves out status "D"; a participant type keeps only the points and
    ''' pamphlets for it; topics and subtopics left with nothing to choose go.
    ''' </summary>
    Public Class NutritionService
        Implements INutritionService
        ''' <summary>
        ''' Only the path is stored, so each query deserializes a new tree that it may prune freely.
        ''' </summary>
        Private ReadOnly _file As String

        Public Sub New(ByVal folder As String)
            _file = Path.Combine(folder, "Nutrition.xml")
        End Sub

        Public Function GetNutritionEducationTopicsWithCouselingPoints(ByVal activeOnly As Boolean) As List(Of cNutritionEducationTopicReadOnly) Implements INutritionService.GetNutritionEducationTopicsWithCouselingPoints
            ' Nothing as the participant type means no type filter.
            Return GetNutritionEducationTopicsWithCouselingPoints(activeOnly, Nothing)
        End Function

        ''' <summary>
        ''' Prunes from the bottom up: points first, then subtopics left empty or, under activeOnly,
        ''' with status "D", then topics with no subtopics left. The pamphlet lists of the returned
        ''' topics are not filtered.
        ''' </summary>
        Public Function GetNutritionEducationTopicsWithCouselingPoints(ByVal activeOnly As Boolean, ByVal participantType As String) As List(Of cNutritionEducationTopicReadOnly) Implements INutritionService.GetNutritionEducationTopicsWithCouselingPoints
            Dim topics As List(Of cNutritionEducationTopicReadOnly) = LoadTopics(activeOnly)
            For Each topic As cNutritionEducationTopicReadOnly In topics
                For Each subTopic As cNutritionEducationSubTopicReadOnly In topic.cNutritionEducationSubTopicReadOnlyList
                    ' Example: with participantType "C", a point with ParticipantTypes "I C" stays
                    ' and a point with "I" goes.
                    subTopic.cNutritionEducationCounselingPointReadOnlyList.RemoveAll(Function(point) Not Keeps(point.Status, point.ParticipantTypes, activeOnly, participantType))
                Next
                ' A subtopic whose points have all gone is dropped even when its own status is
                ' active.
                topic.cNutritionEducationSubTopicReadOnlyList.RemoveAll(Function(subTopic) (activeOnly AndAlso subTopic.Status = "D") OrElse subTopic.cNutritionEducationCounselingPointReadOnlyList.Count = 0)
            Next
            ' Topics are dropped only for lacking subtopics; their pamphlets do not keep them.
            topics.RemoveAll(Function(topic) topic.cNutritionEducationSubTopicReadOnlyList.Count = 0)
            Return topics
        End Function

        Public Function GetNutritionEducationTopicsWithPamphlets(ByVal activeOnly As Boolean, ByVal laId As Integer) As List(Of cNutritionEducationTopicReadOnly) Implements INutritionService.GetNutritionEducationTopicsWithPamphlets
            ' Same as the overload below, with no participant type filter.
            Return GetNutritionEducationTopicsWithPamphlets(activeOnly, Nothing, laId)
        End Function

        Public Function GetNutritionEducationTopicsWithPamphlets(ByVal activeOnly As Boolean, ByVal participantType As String, ByVal laId As Integer) As List(Of cNutritionEducationTopicReadOnly) Implements INutritionService.GetNutritionEducationTopicsWithPamphlets
            Dim topics As List(Of cNutritionEducationTopicReadOnly) = LoadTopics(activeOnly)
            For Each topic As cNutritionEducationTopicReadOnly In topics
                ' A pamphlet must belong to laId and pass the status and type test. Counseling
                ' points and subtopics are left as loaded.
                topic.cNutritionEducationPamphletReadOnlyList.RemoveAll(Function(pamphlet) pamphlet.LA_ID <> laId OrElse Not Keeps(pamphlet.Status, pamphlet.ParticipantTypes, activeOnly, participantType))
            Next
            ' Topics left with no pamphlet are removed, whatever their subtopics hold.
            topics.RemoveAll(Function(topic) topic.cNutritionEducationPamphletReadOnlyList.Count = 0)
            Return topics
        End Function

        Private Function LoadTopics(ByVal activeOnly As Boolean) As List(Of cNutritionEducationTopicReadOnly)
            ' Deserializes the file. Under activeOnly it then drops topics with status "D";
            ' without activeOnly nothing is removed.
            LoadTopics = DataFile.Load(Of ClientList(Of cNutritionEducationTopicReadOnly))(_file)
            LoadTopics.RemoveAll(Function(topic) activeOnly AndAlso topic.Status = "D")
        End Function

        Private Shared Function Keeps(ByVal status As String, ByVal participantTypes As String, ByVal activeOnly As Boolean, ByVal participantType As String) As Boolean
            ' Status "D" fails only under activeOnly. A Nothing participantType keeps everything.
            ' Otherwise the code must appear as a whole, case-sensitive entry in the
            ' space-separated list, so "c" does not match "C" and "IC" does not match "I".
            Return Not (activeOnly AndAlso status = "D") AndAlso (participantType Is Nothing OrElse participantTypes.Split(" "c).Contains(participantType))
        End Function
    End Class

End Namespace
