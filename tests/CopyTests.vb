Imports TALMEBEX.NutritionEducation
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports Xunit

''' <summary>
''' Both tests open the copy dialog with the screen's Copy button and answer it through the timer in
''' WhenDialogShows.
''' </summary>
Public Class CopyTests

    <Fact()> _
    Public Sub CopyGivesTheChosenParticipantANewRecordWithTheSamePoints()
        Dim screen As NutritionEducation = StartScreen()
        ' Must be armed before the click, because PerformClick does not return until the modal
        ' dialog closes.
        WhenDialogShows(Sub(dialog)
                            DirectCast(dialog, CopyCompletedNtrnEdu).lstParticipants.SetItemChecked(0, True)
                            DirectCast(dialog, CopyCompletedNtrnEdu).btnOK.PerformClick()
                        End Sub)
        screen.btnCopy.PerformClick()
        ' The dialog's first row is expected to be this infant, the first participant of the
        ' second family member, and the copy should get agency 12 and the original's points 101
        ' and 103.
        Dim infant As cParticipant = screen.Presenter.Data.cFamilyMemberList(1).cParticipantList(0)
        Dim copy As cCompletedNtrEd = infant.cCompletedNtrEdList.Single()
        Assert.Equal({infant.ID.ToString, "12", "True"}, {copy.ParticipantID.ToString, copy.LA_ID.ToString, copy.isNew.ToString})
        Assert.Equal({101, 103}, copy.cParticipantCounselingPointList.Select(Function(p) p.NECP_ID))
        Assert.Equal(True, screen.Presenter.WorkItem.State("NutritionCopy"))
    End Sub

    <Fact()> _
    Public Sub ClosingWithoutCopyingSetsTheFlagFalseAndTheNextValidationLists10054()
        Dim screen As NutritionEducation = StartScreen()
        WhenDialogShows(Sub(dialog) dialog.Close())
        screen.btnCopy.PerformClick()
        Assert.Equal(False, screen.Presenter.WorkItem.State("NutritionCopy"))
        ' With the flag False, validation is expected to list error 10054 first.
        screen.Presenter.Validate(screen.CurrentBoundItem, False)
        Assert.StartsWith("10054:", Messages(screen))
    End Sub

End Class
