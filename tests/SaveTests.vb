Imports System.IO
Imports System.Windows.Forms
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.NutritionEducation
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports Xunit

''' <summary>
''' The save tests act through the screen's buttons, then read results back with a new
''' ClinicServicesDataModuleService on the test's folder, so they check what reached the files.
''' </summary>
Public Class SaveTests

    <Fact()> _
    Public Sub ValidationListsEachErrorOnItsCondition()
        Dim screen As NutritionEducation = StartScreen()
        screen.btnNew.PerformClick()
        For Each id As Integer In {101, 102, 111, 114}
            screen.CurrentBoundItem.cParticipantCounselingPointList.Add(New cParticipantCounselingPoint With {.NECP_ID = id})
        Next
        screen.CurrentBoundItem.cParticipantPamphletList.Add(New cParticipantPamphlet With {.NEP_ID = 201})
        screen.CurrentBoundItem.RefusedIn = True
        screen.CurrentBoundParticipant.BirthDt = Date.Today.AddMonths(-20)
        screen.CurrentBoundParticipant.MostRecentParticipantStatus.WICStatusCd = "T"
        ' Setting the flag False is what brings 10054, as in the copy tests.
        screen.Presenter.WorkItem.State("NutritionCopy") = False
        Assert.False(screen.Presenter.Validate(screen.CurrentBoundItem, False))
        ' Codes must match in exactly this order, with 4400 twice.
        Assert.Equal({"9008", "2999", "4400", "4400", "10054", "10437"}, Messages(screen).Split("|"c).Select(Function(m) m.Split(":"c)(0)))
    End Sub

    <Fact()> _
    Public Sub ValidationListsNoErrorWithoutItsCondition()
        Dim screen As NutritionEducation = StartScreen()
        screen.btnNew.PerformClick()
        screen.CurrentBoundItem.cParticipantCounselingPointList.Add(New cParticipantCounselingPoint With {.NECP_ID = 101})
        screen.CurrentBoundParticipant.BirthDt = Date.Today.AddMonths(-20)
        ' With one point, no pamphlet, no refusal and an interview recorded now, the same age and
        ' flag are expected to give no message.
        screen.CurrentBoundParticipant.cInterviewChildList.Add(New cInterviewChild With {.RecordedDt = Date.Now})
        screen.Presenter.WorkItem.State("NutritionCopy") = False
        screen.Presenter.ClearWorkItemVariable()
        Assert.True(screen.Presenter.Validate(screen.CurrentBoundItem, False))
        Assert.Equal("", Messages(screen))
    End Sub

    <Fact()> _
    Public Sub ErrorBlocksTheSaveAndTheMoveWhileWarningOnlyShows()
        Dim screen As NutritionEducation = StartScreen()
        ' Read before any click so the test can show that the failed save left Family.xml
        ' unchanged.
        Dim family As String = File.ReadAllText(Path.Combine(DataFolder, "Family.xml"))
        screen.btnNew.PerformClick()
        screen.btnSave.PerformClick()
        ' An empty new record fails with 9001 alone.
        Assert.Equal("9001: Nutrition Education Covered is required.", Messages(screen))
        Assert.Equal(family, File.ReadAllText(Path.Combine(DataFolder, "Family.xml")))
        screen.bsCompletedNtrEd.Position = 0
        ' Moving to record 0 is refused while the new record at position 1 has an error, so the
        ' position stays 1.
        Assert.Equal(1, screen.bsCompletedNtrEd.Position)
        Node(screen.tvCounselingPoints, 101).Checked = True
        screen.Presenter.WorkItem.State("NutritionCopy") = False
        screen.btnSave.PerformClick()
        Assert.StartsWith("10054:", Messages(screen))
        ' 10054 shows yet the save goes through, leaving two records in the file, because a
        ' warning does not block.
        Assert.Equal(2, New ClinicServicesDataModuleService(DataFolder).CurrentParticipant.cCompletedNtrEdList.Count)
    End Sub

    <Fact()> _
    Public Sub SaveSetsTodaysAppointmentsSeenOnlyForANewPointToday()
        Dim screen As NutritionEducation = StartScreen()
        Dim appointments As ClientList(Of cAppointment) = screen.Presenter.AppointmentList
        appointments(0).StartTime = Date.Now
        appointments.Add(New cAppointment With {.StartTime = Date.Now, .AppointmentTypeCd = "1", .AppointmentStatusCd = "1"})
        screen.btnSave.PerformClick()
        ' With no new point today, saving leaves today's appointment at status 1.
        Assert.Equal("1", New ClinicServicesDataModuleService(DataFolder).Appointments(0).AppointmentStatusCd)
        screen.btnNew.PerformClick()
        Node(screen.tvCounselingPoints, 101).Checked = True
        Node(screen.tvCounselingPoints, 102).Checked = True
        screen.btnSave.PerformClick()
        Dim saved As New ClinicServicesDataModuleService(DataFolder)
        ' After a save that adds points today, the first appointment and its participant are
        ' expected at status 2, while the added appointment stays at 1.
        Assert.Equal({"2", "2", "1"}, {saved.Appointments(0).AppointmentStatusCd, saved.Appointments(0).cAppointmentParticipantList(0).AppointmentStatusCd, saved.Appointments(1).AppointmentStatusCd})
        Assert.Equal({101, 102}, saved.CurrentParticipant.cCompletedNtrEdList(1).cParticipantCounselingPointList.Select(Function(p) p.NECP_ID))
        ' The saved record keeps the ID the screen shows and is no longer new.
        Assert.Equal(screen.CurrentBoundItem.ID, saved.CurrentParticipant.cCompletedNtrEdList(1).ID)
        Assert.False(screen.CurrentBoundItem.isNew)
    End Sub

    <Fact()> _
    Public Sub DeleteAfterYesRemovesTheRecordFromTheFile()
        Dim screen As NutritionEducation = StartScreen()
        ' Answering Yes lets the delete proceed, and the only record then leaves the file.
        WhenDialogShows(Sub(dialog) dialog.DialogResult = DialogResult.Yes)
        screen.btnDelete.PerformClick()
        Assert.Empty(New ClinicServicesDataModuleService(DataFolder).CurrentParticipant.cCompletedNtrEdList)
    End Sub

    <Fact()> _
    Public Sub LeavingTheAreaAndClosingClearTheCopyFlagAndCloseTheScreen()
        ' Both notices run the same check, each on a new screen: ChangingCSUIArea carrying an
        ' empty string and True, and Close carrying True.
        For Each notice As KeyValuePair(Of String, EventArgs) In {New KeyValuePair(Of String, EventArgs)("ChangingCSUIArea", New EventArgs(Of String, Boolean)("", True)), New KeyValuePair(Of String, EventArgs)("Close", New EventArgs(Of Boolean)(True))}
            Dim screen As NutritionEducation = StartScreen()
            screen.Presenter.WorkItem.State("NutritionCopy") = True
            Fire(screen, notice.Key, notice.Value)
            ' A Hashtable gives Nothing for a missing key, so this passes only when the flag is
            ' removed or set to Nothing, not False.
            Assert.Null(screen.Presenter.WorkItem.State("NutritionCopy"))
            Assert.True(screen.IsDisposed)
        Next
    End Sub

End Class
