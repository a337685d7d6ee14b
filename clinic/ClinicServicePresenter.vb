Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities

Namespace CSViewModule

    ''' <summary>
    ''' Base of the Clinic Services presenters: the view and its work item, the family save,
    ''' messages, and closing the screen.
    ''' </summary>
    Public MustInherit Class ClinicServicePresenter(Of TView)

#Region "Events Raised by the Presenter"
        <EventPublication("ShowMessages", PublicationScope.Global)> _
        Public Event ShowMessages As EventHandler(Of EventArgs(Of ClientList(Of cErrorMessage)))
#End Region

#Region "Properties"
        Public Property View As TView

        <ServiceDependency()> _
        Public Property WorkItem As WorkItem
#End Region

#Region "View and Family Events"
        Public Overridable Sub OnViewReady()
        End Sub

        <EventSubscription("RefreshFamily", Thread:=ThreadOption.UserInterface)> _
        Public Sub OnFamilyRefreshed(ByVal sender As Object, ByVal e As EventArgs)
            OnRefreshFamily()
        End Sub

        Protected Overridable Sub OnRefreshFamily()
        End Sub
#End Region

#Region "Closing"
        Protected Overridable Sub PrepareToClose()
        End Sub

        ''' <summary>
        ''' Leaving the Clinic Services area closes the screen.
        ''' </summary>
        Public Overridable Sub OnChangingCSUIArea(ByVal sender As Object, ByVal e As EventArgs(Of String, Boolean))
            OnCloseView()
        End Sub

        Public Sub CloseMyView(ByVal sender As Object, ByVal e As EventArgs)
            OnCloseView()
        End Sub

        ''' <summary>
        ''' PrepareToClose, then the screen leaves its window.
        ''' </summary>
        Public Overridable Sub OnCloseView()
            PrepareToClose()
            CType(CObj(View), Control).Dispose()
        End Sub
#End Region

#Region "Save and Messages"
        Protected MustOverride Function Save() As Boolean

        ''' <summary>
        ''' The screen's save: runs Save and returns its result.
        ''' </summary>
        Public Function OnSave() As Boolean
            Return Save()
        End Function

        ''' <summary>
        ''' Saves the family and the appointments through the data module; True on success.
        ''' </summary>
        Protected Function SaveBenefitFamily() As Boolean
            Return WorkItem.Services.Get(Of IClinicServicesDataModuleService)(True).SaveBenefitFamily()
        End Function

        Protected Function ConfirmDeletion(ByVal name As String) As Boolean
            Return MessageBox.Show("Delete this " & name & "?", "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End Function

        Protected Sub DisplayErrorMessages(ByVal errors As ClientList(Of cErrorMessage))
            RaiseEvent ShowMessages(Me, New EventArgs(Of ClientList(Of cErrorMessage))(errors))
        End Sub
#End Region

        ''' <summary>
        ''' True when the participant is 11 months old or more on the date.
        ''' </summary>
        Public Function DetermineCertificationFor11MonthOld(ByVal onDate As Date, ByVal flag As Boolean, ByVal participant As cParticipant) As Boolean
            Return participant.BirthDt.AddMonths(11) <= onDate.Date
        End Function

    End Class

End Namespace
