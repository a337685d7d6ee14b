Imports System.IO
Imports TALMEBEX.NutritionController
Imports TALMEBEX.NutritionController.Interface.BusinessEntities
Imports Xunit

Public Class NutritionServiceTests
    ''' <summary>
    ''' Reads the shipped data folder itself rather than a temporary copy.
    ''' </summary>
    Private ReadOnly _service As New NutritionService(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))

    <Fact()> _
    Public Sub CounselingPointsFollowActiveOnlyAndParticipantType()
        Assert.Equal({101, 102, 103, 111, 112, 113, 114, 115, 121}, PointIds(_service.GetNutritionEducationTopicsWithCouselingPoints(False)))
        Assert.Equal({101, 102, 111, 112, 113, 114}, PointIds(_service.GetNutritionEducationTopicsWithCouselingPoints(True)))
        Assert.Equal({101, 102, 113}, PointIds(_service.GetNutritionEducationTopicsWithCouselingPoints(True, "I")))
    End Sub

    <Fact()> _
    Public Sub PamphletsFollowActiveOnlyParticipantTypeAndLocalAgency()
        ' For agency 12, active only drops 213 and 221, and type B then drops 211. Agency 7 gives
        ' only 202.
        Assert.Equal({201, 211, 212, 213, 221}, PamphletIds(_service.GetNutritionEducationTopicsWithPamphlets(False, 12)))
        Assert.Equal({201, 211, 212}, PamphletIds(_service.GetNutritionEducationTopicsWithPamphlets(True, 12)))
        Assert.Equal({201, 212}, PamphletIds(_service.GetNutritionEducationTopicsWithPamphlets(True, "B", 12)))
        Assert.Equal({202}, PamphletIds(_service.GetNutritionEducationTopicsWithPamphlets(True, "B", 7)))
    End Sub

    Private Shared Function PointIds(ByVal topics As List(Of cNutritionEducationTopicReadOnly)) As IEnumerable(Of Integer)
        ' Flattens topics through subtopics to point ids in list order, so Assert.Equal also fixes
        ' the order the service returns.
        Return topics.SelectMany(Function(t) t.cNutritionEducationSubTopicReadOnlyList).SelectMany(Function(s) s.cNutritionEducationCounselingPointReadOnlyList).Select(Function(p) p.ID)
    End Function

    Private Shared Function PamphletIds(ByVal topics As List(Of cNutritionEducationTopicReadOnly)) As IEnumerable(Of Integer)
        ' Pamphlets hang straight off topics, with no subtopic level.
        Return topics.SelectMany(Function(t) t.cNutritionEducationPamphletReadOnlyList).Select(Function(p) p.ID)
    End Function
End Class
