Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

''' <summary>
''' Copies a nutrition education record to the family's other participants as new records of
''' theirs, and keeps the outcome in the root work item's state "NutritionCopy".
''' </summary>
Public Class CopyCompletedNtrnEdu
    Inherits Form

#Region "Class Member Declarations"
    ''' <summary>
    ''' Shows each participant's Name; a single click checks or unchecks an entry.
    ''' </summary>
    Friend ReadOnly lstParticipants As New CheckedListBox With {.Dock = DockStyle.Fill, .DisplayMember = "Name", .CheckOnClick = True}
    ''' <summary>
    ''' Its DialogResult closes the modal dialog with OK.
    ''' </summary>
    Friend ReadOnly btnOK As New Button With {.Dock = DockStyle.Bottom, .Text = "OK", .DialogResult = DialogResult.OK}
#End Region

#Region "Constructor and Dependency Injections"
    Public Sub New()
        Text = "Copy Nutrition Education"
        Controls.AddRange(New Control() {lstParticipants, btnOK})
    End Sub

    <ServiceDependency()> _
    Public Property WorkItem As WorkItem

    <ServiceDependency()> _
    Public Property DataModule As IClinicServicesDataModuleService
#End Region

#Region "Event Subscriptions"
    <EventSubscription("CopyCompletedNtrnEdu", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnCopyCompletedNtrnEdu(ByVal sender As Object, ByVal e As EventArgs(Of cCompletedNtrEd))
        ' Cleared first, because the same form is reused for each request.
        lstParticipants.Items.Clear()
        For Each fm As cFamilyMember In DataModule.BenefitFamily.cFamilyMemberList
            ' Lists the participants of every other family member; participants belonging to
            ' CurrentFamilyMember are left out.
            If fm IsNot DataModule.CurrentFamilyMember Then lstParticipants.Items.AddRange(fm.cParticipantList.ToArray())
        Next
        ' True only for OK with at least one participant checked. Cancel, or OK with nothing
        ' checked, leaves every participant unchanged.
        Dim copied As Boolean = ShowDialog() = DialogResult.OK AndAlso lstParticipants.CheckedItems.Count > 0
        If copied Then
            For Each part As cParticipant In lstParticipants.CheckedItems
                ' Each copy gets its own new ID, isNew True and the chosen participant's ID.
                ' RecordedDt is taken from the source, replacing the time the constructor set.
                Dim copy As New cCompletedNtrEd(True, part.ID) With {.RecordedDt = e.Data.RecordedDt, .RefusedIn = e.Data.RefusedIn, .LA_ID = e.Data.LA_ID}
                For Each point As cParticipantCounselingPoint In e.Data.cParticipantCounselingPointList
                    ' New point objects, marked new, so the copies share no objects with the
                    ' source record.
                    copy.cParticipantCounselingPointList.Add(New cParticipantCounselingPoint With {.NECP_ID = point.NECP_ID, .isNew = True})
                Next
                For Each pamphlet As cParticipantPamphlet In e.Data.cParticipantPamphletList
                    copy.cParticipantPamphletList.Add(New cParticipantPamphlet With {.NEP_ID = pamphlet.NEP_ID})
                Next
                ' Added in memory only; nothing is written to the data files here.
                part.cCompletedNtrEdList.Add(copy)
            Next
        End If
        ' Written on every run, and False when nothing was copied, so a reader always sees this
        ' run's result.
        WorkItem.RootWorkItem.State("NutritionCopy") = copied
    End Sub
#End Region

End Class
