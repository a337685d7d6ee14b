Imports TALMEBEX.NutritionEducation
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.NutritionController.Interface.BusinessEntities
Imports Xunit

''' <summary>
''' Each test starts the whole program on a fresh copy of the shipped data and drives the screen
''' through its controls and presenter.
''' </summary>
Public Class NutritionEducationTests

    <Fact()> _
    Public Sub OpeningShowsTheCurrentParticipantsRecordsAndHeader()
        Dim screen As NutritionEducation = StartScreen()
        ' The header joins name, participant type, age in years and WIC status, with three spaces
        ' between the parts.
        Assert.Equal("Maria Lopez   Type: B   Age: " & screen.CurrentBoundParticipant.AgeInYears & "   WIC status: Active", screen.lblParticipant.Text)
        Assert.Equal(1, screen.lstCompletedNtrEd.Items.Count)
        ' The opening record's counseling point 101 and pamphlet 201 are expected to show as
        ' checked nodes.
        Assert.True(Node(screen.tvCounselingPoints, 101).Checked)
        Assert.True(Node(screen.tvPamphlets, 201).Checked)
    End Sub

    <Fact()> _
    Public Sub NewRecordCarriesTheParticipantAndTheFamilysAgency()
        Dim screen As NutritionEducation = StartScreen()
        screen.btnNew.PerformClick()
        Assert.Equal(2, screen.lstCompletedNtrEd.Items.Count)
        Assert.Equal(screen.CurrentBoundParticipant.ID, screen.CurrentBoundItem.ParticipantID)
        ' A new record is expected to take agency 12 from the family and today's date.
        Assert.Equal(12, screen.CurrentBoundItem.LA_ID)
        Assert.Equal(Date.Today, screen.CurrentBoundItem.RecordedDt.Date)
        ' A time zone east of UTC, which Mono takes from TZ.
        Dim zone As String = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo")
        ' Without clearing the cache, TimeZoneInfo.Local would keep the zone it read before TZ
        ' changed.
        TimeZoneInfo.ClearCachedData()
        Try
            ' With the zone east of UTC, local and UTC dates can differ, and a further new record
            ' must still be added, making three.
            screen.btnNew.PerformClick()
            Assert.Equal(3, screen.lstCompletedNtrEd.Items.Count)
        Finally
            ' Putting back Nothing removes TZ if it was unset, and clearing the cache again lets
            ' later tests see the original zone.
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact()> _
    Public Sub InfantGetsInfantTopicsUntilElevenMonthsThenChildTopics()
        Dim screen As NutritionEducation = StartScreen()
        screen.CurrentBoundParticipant.CurrentParticipantType.ParticipantTypeCD = "I"
        ' One day short of eleven months, an infant is expected to get infant point 113 and not
        ' child point 112.
        screen.CurrentBoundParticipant.BirthDt = Date.Today.AddMonths(-11).AddDays(1)
        ' Clicking New again is what makes the tree show the points for the changed birth date.
        screen.btnNew.PerformClick()
        Assert.NotNull(Node(screen.tvCounselingPoints, 113))
        Assert.Null(Node(screen.tvCounselingPoints, 112))
        ' At exactly eleven months the choice flips, giving child point 112 instead of 113.
        screen.CurrentBoundParticipant.BirthDt = Date.Today.AddMonths(-11)
        screen.btnNew.PerformClick()
        Assert.NotNull(Node(screen.tvCounselingPoints, 112))
        Assert.Null(Node(screen.tvCounselingPoints, 113))
    End Sub

    <Fact()> _
    Public Sub SavedRecordKeepsTheRetiredPointsItHoldsWithTheirSubtopicAndTopic()
        Dim screen As NutritionEducation = StartScreen()
        ' Point 121 appears in the service only when inactive points are included, yet a record
        ' holding it must still show it after Binddata.
        screen.CurrentBoundItem.cParticipantCounselingPointList.Add(New cParticipantCounselingPoint With {.NECP_ID = 121})
        screen.Binddata()
        ' Point 103 is also inactive but held by the opening record. Point 115 is inactive and
        ' held by nothing, so it stays hidden.
        Assert.Equal("Feeding schedules", Node(screen.tvCounselingPoints, 103).Parent.Text)
        Assert.Equal("Formula", Node(screen.tvCounselingPoints, 121).Parent.Parent.Text)
        Assert.Null(Node(screen.tvCounselingPoints, 115))
        ' Removing each active topic's and subtopic's text once leaves Formula and Feeding
        ' schedules. Those two parents were added only to hold the retired points.
        Dim texts As List(Of String) = AllNodes(screen.tvCounselingPoints.Nodes).ConvertAll(Function(n) n.Text)
        For Each topic As cNutritionEducationTopicReadOnly In screen.Presenter.NutritionEducationTopicsActiveOrSelected(Nothing)
            texts.Remove(topic.Description)
            topic.cNutritionEducationSubTopicReadOnlyList.ForEach(Sub(subTopic) texts.Remove(subTopic.Description))
        Next
        Assert.Contains("Formula", texts)
        Assert.Contains("Feeding schedules", texts)
    End Sub

    <Fact()> _
    Public Sub PamphletsFollowTheRecordsAgency()
        Dim screen As NutritionEducation = StartScreen()
        ' Agency 7 is expected to swap pamphlet 201 for 202, as the service gives for type B.
        screen.CurrentBoundItem.LA_ID = 7
        screen.Binddata()
        Assert.NotNull(Node(screen.tvPamphlets, 202))
        Assert.Null(Node(screen.tvPamphlets, 201))
    End Sub

    <Fact()> _
    Public Sub PastTheLimit10219StaysInValidationsUntilBackWithin()
        Dim screen As NutritionEducation = StartScreen()
        screen.btnNew.PerformClick()
        ' Three checked points pass. Checking a fourth is expected to list 10219 at once, before
        ' any Validate call.
        For Each id As Integer In {101, 102, 111, 114}
            Node(screen.tvCounselingPoints, id).Checked = True
        Next
        Assert.Equal(4, screen.CurrentBoundItem.cParticipantCounselingPointList.Count)
        Assert.StartsWith("10219:", Messages(screen))
        screen.Presenter.Validate(screen.CurrentBoundItem, False)
        Assert.Contains("10219:", Messages(screen))
        ' Unchecking back to three is expected to clear the list right away.
        Node(screen.tvCounselingPoints, 114).Checked = False
        Assert.Equal("", Messages(screen))
        screen.Presenter.Validate(screen.CurrentBoundItem, False)
        Assert.DoesNotContain("10219:", Messages(screen))
    End Sub

    <Fact()> _
    Public Sub NoticesRebindTheHeaderAndTheRecords()
        Dim screen As NutritionEducation = StartScreen()
        screen.CurrentBoundParticipant.Name = "Maria Perez"
        ' The header is expected to rebind on ShowOverAgeAndDeceased, and the record list on
        ' RefreshFamily.
        Fire(screen, "ShowOverAgeAndDeceased", EventArgs.Empty)
        Assert.StartsWith("Maria Perez", screen.lblParticipant.Text)
        screen.CurrentBoundParticipant.cCompletedNtrEdList.Add(New cCompletedNtrEd(True, screen.CurrentBoundParticipant.ID))
        Fire(screen, "RefreshFamily", EventArgs.Empty)
        Assert.Equal(2, screen.lstCompletedNtrEd.Items.Count)
    End Sub

    <Fact()> _
    Public Sub MakeReadOnlyTurnsTheEditingControlsOffAndOn()
        Dim screen As NutritionEducation = StartScreen()
        screen.MakeReadOnly(True)
        ' Non-short-circuit Or and And over Booleans make the first assert need all three controls
        ' off and the second all three on.
        Assert.False(screen.tvCounselingPoints.Enabled Or screen.chkRefused.Enabled Or screen.btnSave.Enabled)
        screen.MakeReadOnly(False)
        Assert.True(screen.tvCounselingPoints.Enabled And screen.chkRefused.Enabled And screen.btnSave.Enabled)
    End Sub

End Class
