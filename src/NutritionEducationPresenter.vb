' Presenter for the nutrition education view. It serves topic and pamphlet lists filtered by the
' current participant and by record status, and it checks a completed nutrition education record
' before it is saved. It also publishes a copy event and updates today's appointments when
' counseling points change. Several pieces of state are shared between calls. _strErrorMsg carries
' the outcome of Validate, and errorval keeps a counseling point error that Validate keeps adding
' until ClearErrorVal runs. The root work item value "NutritionCopy" is read by Validate and
' cleared whenever the user leaves or closes the view.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports System.Text
Imports TALMEBEX.Infrastructure.Layout
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.CSViewModule
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.LoginController.Interface
Imports TALMEBEX.NutritionController.Interface
Imports TALMEBEX.NutritionController.Interface.BusinessEntities
Imports System.Windows.Forms
Imports TALMEBEX.ErrorMessageController.Interface
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Control
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.NutritionController.Interface.Services
Imports TALMEBEX.NutritionEducation.Interface
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports Microsoft.Practices.EnterpriseLibrary.Validation

Public Class NutritionEducationPresenter
    Inherits ClinicServicePresenter(Of INutritionEducation)

#Region "Class Member Declarations"
    ''' <summary>
    ''' Validate returns True only when this builder is empty. Anything left in it from an earlier
    ''' call still decides the result when Validate runs with Navigating set to True.
    ''' </summary>
    Dim _strErrorMsg As New StringBuilder
    Private _datamodule As IClinicServicesDataModuleService
    Private _codeEntity As cCodeType
    Private _codeService As ICodeService
    Private _systemParmService As ISystemParameterService
    Public _userLoginService As ILoginService
    Private _nutritionService As INutritionService
    ''' <summary>
    ''' Set by DisplayErrorMessage and reset by ClearErrorVal. While it holds an entry, every
    ''' non-navigating Validate call adds its first message to the list it displays.
    ''' </summary>
    Dim errorval As ClientList(Of cErrorMessage)
#End Region

#Region "Events Raised by the Presenter"
    <EventPublication("ShowMessages", PublicationScope.Global)> _
    Public Event SendErrorMessages As EventHandler(Of EventArgs(Of ClientList(Of cErrorMessage)))

    ''' <summary>
    ''' Raised by LoadCopyCompletedNtrnEduPopup, with the currently bound record as the payload.
    ''' </summary>
    <EventPublication("CopyCompletedNtrnEdu", PublicationScope.Global)> _
    Public Event LoadCopyCompletedNtrnEdu As EventHandler(Of EventArgs(Of cCompletedNtrEd))
#End Region

#Region "Base Class Overrides"
    ''' <summary>
    ''' The base class finishes its own setup before the view binds its data.
    ''' </summary>
    Public Overrides Sub OnViewReady()
        MyBase.OnViewReady()
        View.Binddata()
    End Sub
    ''' <summary>
    ''' Rebinds the view whenever the family data is refreshed, so it never shows stale records.
    ''' </summary>
    Protected Overrides Sub OnRefreshFamily()
        View.Binddata()
    End Sub
    Protected Overrides Sub PrepareToClose()
        MyBase.PrepareToClose()
        View.PrepareToClose()
    End Sub
#End Region
#Region "Event Subscriptions"
    ''' <summary>
    ''' Refreshes only the participant header on the global "ShowOverAgeAndDeceased" topic,
    ''' dispatched on the UI thread.
    ''' </summary>
    <EventSubscription("ShowOverAgeAndDeceased", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnShowingOverAgeAndDeceased(ByVal sender As Object, ByVal e As EventArgs)
        View.BindParticipantHeaderData()
    End Sub
#End Region
#Region "Constructor and Dependency Injections"
    ''' <summary>
    ''' Only the data module arrives through the constructor. The services below come through
    ''' ServiceDependency property setters, so they are not yet set while the constructor runs.
    ''' </summary>
    Public Sub New(<ServiceDependency()> ByVal dataModule As IClinicServicesDataModuleService)
        _datamodule = dataModule
    End Sub

    <ServiceDependency()> _
    Public WriteOnly Property UserLoginService() As ILoginService
        Set(ByVal value As ILoginService)
            _userLoginService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property CodeService() As ICodeService
        Set(ByVal value As ICodeService)
            _codeService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property SystemParmService() As ISystemParameterService
        Set(ByVal value As ISystemParameterService)
            _systemParmService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property NutritionService() As INutritionService
        Set(ByVal value As INutritionService)
            _nutritionService = value
        End Set
    End Property
#End Region

#Region "Class View Properties (Meaningful Pass-Throughs)"
    ''' <summary>
    ''' Appointments come from the shared data module, not from the view. UpdateAppointmentStatus
    ''' changes their status codes in place.
    ''' </summary>
    Public ReadOnly Property AppointmentList() As ClientList(Of cAppointment)
        Get
            AppointmentList = _datamodule.Appointments
        End Get
    End Property
    Public ReadOnly Property Data() As cBenefitFamily
        Get
            Return _datamodule.BenefitFamily
        End Get
    End Property
    ''' <summary>
    ''' Comes from the participant bound in the view. The topic list properties below instead test
    ''' the data module's CurrentParticipant before calling the service.
    ''' </summary>
    Public ReadOnly Property Participant() As cParticipant
        Get
            Participant = View.CurrentBoundParticipant
        End Get
    End Property

    ''' <summary>
    ''' Builds a new completed record for the bound participant and stamps it with the family's
    ''' local agency. A participant must be bound, because Participant.ID is read without a check.
    ''' </summary>
    Public Function CreateCompletedNtrEd() As cCompletedNtrEd
        Dim completedNtrEd As New cCompletedNtrEd(True, Participant.ID)
        completedNtrEd.LA_ID = _datamodule.BenefitFamily.LocalAgencyId
        CreateCompletedNtrEd = completedNtrEd
    End Function


    ''' <summary>
    ''' The current family member and the "ccomple" work item value are set before the event is
    ''' raised, so they are already in place when subscribers run.
    ''' </summary>
    Public Sub LoadCopyCompletedNtrnEduPopup()

        _datamodule.CurrentFamilyMember = Participant.FamilyMember
        WorkItem.State("ccomple") = View.CurrentBoundItem
        RaiseEvent LoadCopyCompletedNtrnEdu(Me, New EventArgs(Of cCompletedNtrEd)(View.CurrentBoundItem))

    End Sub

    ''' <summary>
    ''' Returned value is the integer in the "ClinicServices.MaxNutritionEdPerDate" system
    ''' parameter. Validate and DisplayErrorMessage read it each time they format their messages.
    ''' </summary>
    Public ReadOnly Property MaxNumberOfCounselingPoints() As Integer
        Get
            MaxNumberOfCounselingPoints = 10
            MaxNumberOfCounselingPoints = _systemParmService.GetSystemParameter("ClinicServices.MaxNutritionEdPerDate").IntegerValue

        End Get
    End Property

    ''' <summary>
    ''' Gives an empty list unless the data module has a current participant with a participant
    ''' type. Otherwise it returns the service's topics, calling it with False where
    ''' NutritionEducationTopicsActive passes True.
    ''' </summary>
    Public ReadOnly Property NutritionEducationTopics() As List(Of cNutritionEducationTopicReadOnly)
        Get
            NutritionEducationTopics = New List(Of cNutritionEducationTopicReadOnly)
            If _datamodule.CurrentParticipant IsNot Nothing Then
                If _datamodule.CurrentParticipant.CurrentParticipantType IsNot Nothing Then
                    NutritionEducationTopics = _nutritionService.GetNutritionEducationTopicsWithCouselingPoints(False)

                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default property. It trims the full topic tree in three passes (counseling points, then
    ''' subtopics, then topics) and mutates the lists the service returned. Status "D" on a topic or
    ''' subtopic counts against every item beneath it.
    ''' </summary>
    Default Public ReadOnly Property NutritionEducationTopicsActiveOrSelected(ByVal selectedPoints As ClientList(Of cParticipantCounselingPoint)) As List(Of cNutritionEducationTopicReadOnly)
        Get
            NutritionEducationTopicsActiveOrSelected = New List(Of cNutritionEducationTopicReadOnly)

            If _datamodule.CurrentParticipant IsNot Nothing Then
                If _datamodule.CurrentParticipant.CurrentParticipantType IsNot Nothing Then
                    NutritionEducationTopicsActiveOrSelected = _nutritionService.GetNutritionEducationTopicsWithCouselingPoints(False)
                End If
            End If

            ' Example: an active topic has subtopic S with status "D", holding point P1 (active)
            ' and point P2 ("D"), and selectedPoints holds NECP_ID of P2. Pass one removes P1 and
            ' keeps P2. Pass two keeps S, which is not empty. Pass three keeps the topic. If
            ' selectedPoints is Nothing, both points go, then S goes, but the topic stays because
            ' it is not "D".
            If NutritionEducationTopicsActiveOrSelected IsNot Nothing Then
                Dim removableTopics As New ClientList(Of cNutritionEducationTopicReadOnly)
                Dim removableSubTopics As New ClientList(Of cNutritionEducationSubTopicReadOnly)
                Dim removableCounselingPoints As New ClientList(Of cNutritionEducationCounselingPointReadOnly)
                Dim searchCriteria As New Hashtable
                Dim topicDeleted As Boolean = False
                Dim subTopicDeleted As Boolean = False

                'We first weed out inactive counselingPoints on SubTopics we're Keeping on the active list 
                'for every SubTopic marked as 'D', remove all counseling points from it's list of counseling points,
                'unless it's counseling point was marked as 'D', or has a parent SubTopic marked as 'D', then save out the
                'counseling point IDs so we can remove it from the count of initial Sub Topics
                For Each topic As cNutritionEducationTopicReadOnly In NutritionEducationTopicsActiveOrSelected
                    topicDeleted = topic.Status = "D"
                    For Each subTopic As cNutritionEducationSubTopicReadOnly In topic.cNutritionEducationSubTopicReadOnlyList
                        subTopicDeleted = subTopic.Status = "D"
                        For Each counselingPoint As cNutritionEducationCounselingPointReadOnly In subTopic.cNutritionEducationCounselingPointReadOnlyList
                            ' A point can be dropped only when it, its subtopic or its topic has
                            ' status "D". Points that are active and sit under active parents
                            ' always stay.
                            If (counselingPoint.Status = "D") OrElse (subTopicDeleted) OrElse (topicDeleted) Then
                                'If it's a counseling Point that has been selected, and we have the ClientList array of the participant's Counseling Points,
                                'just add the counseling point.  If we have no ClientList array, then the user is selecting a counseling point and we don't
                                'want this counseling point to show up in the readonly list.
                                If selectedPoints Is Nothing Then
                                    removableCounselingPoints.Add(counselingPoint)
                                Else
                                    searchCriteria.Clear()
                                    ' The criteria table is cleared and refilled for each point,
                                    ' so each lookup matches only on this point's NECP_ID.
                                    searchCriteria.Add("NECP_ID", counselingPoint.ID)
                                    Dim searchPoint As cParticipantCounselingPoint = selectedPoints.FindFirstInTheList(searchCriteria)
                                    If searchPoint Is Nothing Then
                                        removableCounselingPoints.Add(counselingPoint)
                                    End If
                                End If
                            End If
                        Next
                        ' Removals are collected first and applied after the inner loop, because
                        ' removing from a list while For Each enumerates it raises an exception.
                        For Each removableItem As cNutritionEducationCounselingPointReadOnly In removableCounselingPoints
                            subTopic.cNutritionEducationCounselingPointReadOnlyList.Remove(removableItem)
                        Next
                        removableCounselingPoints.Clear()
                    Next
                Next

                'Now, we mark any SubTopic which is inactive, and it's parent SubTopic is currently inactive.  We also run an
                'accompanying search on all the now active SubTopics to see if any of them don't have any more active counseling points.
                'in which case we add them to the list of inactive SubTopics also.
                For Each topic As cNutritionEducationTopicReadOnly In NutritionEducationTopicsActiveOrSelected
                    topicDeleted = topic.Status = "D"
                    For Each subTopic As cNutritionEducationSubTopicReadOnly In topic.cNutritionEducationSubTopicReadOnlyList
                        ' Only subtopics that are themselves "D", or whose topic is "D", can be
                        ' removed here. They are removed only when pass one left them with no
                        ' counseling points. Active subtopics stay even when empty.
                        If (subTopic.Status = "D") OrElse (topicDeleted) Then
                            If subTopic.cNutritionEducationCounselingPointReadOnlyList.Count <= 0 Then
                                removableSubTopics.Add(subTopic)
                            End If
                        End If
                    Next

                    For Each removableSubTopic As cNutritionEducationSubTopicReadOnly In removableSubTopics
                        topic.cNutritionEducationSubTopicReadOnlyList.Remove(removableSubTopic)
                    Next
                    removableSubTopics.Clear()
                Next

                'Finally, we search and remove all Topics which are marked as 'D', and have no SubTopics
                For Each topic As cNutritionEducationTopicReadOnly In NutritionEducationTopicsActiveOrSelected
                    ' Only "D" topics with no remaining subtopics are removed. An active topic
                    ' stays even if every subtopic under it was removed.
                    If topic.Status = "D" Then
                        If topic.cNutritionEducationSubTopicReadOnlyList.Count <= 0 Then
                            removableTopics.Add(topic)
                        End If
                    End If
                Next

                ' Applied after the scan for the same reason: the topic list cannot change while
                ' it is being enumerated.
                For Each removableTopic As cNutritionEducationTopicReadOnly In removableTopics
                    NutritionEducationTopicsActiveOrSelected.Remove(removableTopic)
                Next
                removableTopics.Clear()

            End If

        End Get
    End Property

    ''' <summary>
    ''' Same guard as NutritionEducationTopics, but the service call passes True.
    ''' </summary>
    Public ReadOnly Property NutritionEducationTopicsActive() As List(Of cNutritionEducationTopicReadOnly)
        Get
            NutritionEducationTopicsActive = New List(Of cNutritionEducationTopicReadOnly)
            If _datamodule.CurrentParticipant IsNot Nothing Then
                If _datamodule.CurrentParticipant.CurrentParticipantType IsNot Nothing Then
                    NutritionEducationTopicsActive = _nutritionService.GetNutritionEducationTopicsWithCouselingPoints(True)

                End If
            End If
        End Get
    End Property

    Public ReadOnly Property NutritionEducationTopicsActiveByParticipant() As List(Of cNutritionEducationTopicReadOnly)
        Get
            NutritionEducationTopicsActiveByParticipant = New List(Of cNutritionEducationTopicReadOnly)

            ' Returns an empty list when there is no bound item, no recorded date
            ' (DateTimeOffset.MinValue), no participant or no participant type.
            If View.CurrentBoundItem Is Nothing OrElse View.CurrentBoundItem.RecordedDt.Equals(DateTimeOffset.MinValue) OrElse View.CurrentBoundParticipant Is Nothing OrElse View.CurrentBoundParticipant.CurrentParticipantType Is Nothing Then
            Else
                ' Infants are looked up with type code "I" or "C", depending on the result of
                ' DetermineCertificationFor11MonthOld for the record's recorded date. Every other
                ' participant uses their own type code.
                If View.CurrentBoundParticipant.IsInfant Then
                    If Not DetermineCertificationFor11MonthOld(View.CurrentBoundItem.RecordedDt.DateTime, False, View.CurrentBoundParticipant) Then
                        NutritionEducationTopicsActiveByParticipant = _nutritionService.GetNutritionEducationTopicsWithCouselingPoints(True, "I")
                    Else
                        NutritionEducationTopicsActiveByParticipant = _nutritionService.GetNutritionEducationTopicsWithCouselingPoints(True, "C")
                    End If
                Else
                    ' The type code is trimmed and uppercased before the lookup, so a value with
                    ' trailing spaces or lowercase letters still matches.
                    NutritionEducationTopicsActiveByParticipant = _nutritionService.GetNutritionEducationTopicsWithCouselingPoints(True, View.CurrentBoundParticipant.CurrentParticipantType.ParticipantTypeCD.Trim.ToUpper)
                End If

            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns early with the service's list when the guard passes. Otherwise the empty list set
    ''' above is returned. The bound item's LA_ID narrows the pamphlets to that local agency.
    ''' </summary>
    Public ReadOnly Property NutritionPamphlets() As List(Of cNutritionEducationTopicReadOnly)
        Get
            NutritionPamphlets = New List(Of cNutritionEducationTopicReadOnly)
            If _datamodule.CurrentParticipant IsNot Nothing Then
                If _datamodule.CurrentParticipant.CurrentParticipantType IsNot Nothing Then
                    Return _nutritionService.GetNutritionEducationTopicsWithPamphlets(False, View.CurrentBoundItem.LA_ID)
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same idea as NutritionEducationTopicsActiveOrSelected, with two levels instead of three.
    ''' Pamphlets are trimmed first, then topics. Example: a "D" topic with pamphlets A and B, where
    ''' only B's NEP_ID is in selectedPamphlets, keeps B and the topic. With no selection list, both
    ''' pamphlets and then the topic are removed.
    ''' </summary>
    Public ReadOnly Property NutritionPamphletsActiveOrSelected(ByVal selectedPamphlets As ClientList(Of cParticipantPamphlet)) As List(Of cNutritionEducationTopicReadOnly)
        Get
            NutritionPamphletsActiveOrSelected = New List(Of cNutritionEducationTopicReadOnly)

            If _datamodule.CurrentParticipant IsNot Nothing Then
                If _datamodule.CurrentParticipant.CurrentParticipantType IsNot Nothing Then
                    ' Reads View.CurrentBoundItem.LA_ID, so a record must be bound whenever the
                    ' guard passes.
                    NutritionPamphletsActiveOrSelected = _nutritionService.GetNutritionEducationTopicsWithPamphlets(False, View.CurrentBoundItem.LA_ID)
                End If
            End If

            If NutritionPamphletsActiveOrSelected IsNot Nothing Then
                Dim removableTopics As New ClientList(Of cNutritionEducationTopicReadOnly)
                Dim removablePamphlets As New ClientList(Of cNutritionEducationPamphletReadOnly)
                Dim searchCriteria As New Hashtable
                Dim topicDeleted As Boolean = False

                'We first weed out inactive Pamphlets on Topics we're Keeping on the active list 
                'for every Topic marked as 'D', remove all pamphlets from it's list of pamphlets,
                'unless it's pamphlet was marked as 'D', or has a parent Topic marked as 'D', then save out the
                'pamphlet IDs so we can remove it from the count of initial topics
                For Each topic As cNutritionEducationTopicReadOnly In NutritionPamphletsActiveOrSelected
                    topicDeleted = topic.Status = "D"
                    For Each pamphlet As cNutritionEducationPamphletReadOnly In topic.cNutritionEducationPamphletReadOnlyList
                        ' Any pamphlet under a "D" topic qualifies here, whatever its own status.
                        If (pamphlet.Status = "D") OrElse (topicDeleted) Then
                            'If it's a Pamphlet that has been selected, and we have the ClientList array of the participant's Pamphlets,
                            'just add the pamphlet.  If we have no ClientList array, then the user is selecting a pamphlet and we don't
                            'want this pamphlet to show up in the readonly list.
                            If selectedPamphlets Is Nothing Then
                                removablePamphlets.Add(pamphlet)
                            Else
                                searchCriteria.Clear()
                                ' Pamphlets are matched to the participant's selections on the
                                ' NEP_ID key.
                                searchCriteria.Add("NEP_ID", pamphlet.ID)
                                Dim searchPamphlet As cParticipantPamphlet = selectedPamphlets.FindFirstInTheList(searchCriteria)
                                If searchPamphlet Is Nothing Then
                                    removablePamphlets.Add(pamphlet)
                                End If
                            End If
                        End If
                    Next
                    ' Collected and removed after the enumeration, so the pamphlet list is not
                    ' changed while it is being iterated.
                    For Each removablePamphlet As cNutritionEducationPamphletReadOnly In removablePamphlets
                        topic.cNutritionEducationPamphletReadOnlyList.Remove(removablePamphlet)
                    Next
                    removablePamphlets.Clear()
                Next


                'Finally, we search and remove all Topics which are marked as 'D', and have no pamphlets
                For Each topic As cNutritionEducationTopicReadOnly In NutritionPamphletsActiveOrSelected
                    ' Active topics are always kept. Only "D" topics left with no pamphlets are
                    ' removed.
                    If topic.Status = "D" Then
                        If topic.cNutritionEducationPamphletReadOnlyList.Count <= 0 Then
                            removableTopics.Add(topic)
                        End If
                    End If
                Next

                For Each removableTopic As cNutritionEducationTopicReadOnly In removableTopics
                    NutritionPamphletsActiveOrSelected.Remove(removableTopic)
                Next
                removableTopics.Clear()

            End If

        End Get
    End Property

    ''' <summary>
    ''' Same guard as NutritionPamphlets, passing True to the service for the same local agency.
    ''' </summary>
    Public ReadOnly Property NutritionPamphletsActive() As List(Of cNutritionEducationTopicReadOnly)
        Get
            NutritionPamphletsActive = New List(Of cNutritionEducationTopicReadOnly)
            If _datamodule.CurrentParticipant IsNot Nothing Then
                If _datamodule.CurrentParticipant.CurrentParticipantType IsNot Nothing Then
                    Return _nutritionService.GetNutritionEducationTopicsWithPamphlets(True, View.CurrentBoundItem.LA_ID)
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property NutritionPamphletsActiveByParticipant() As List(Of cNutritionEducationTopicReadOnly)
        Get
            NutritionPamphletsActiveByParticipant = New List(Of cNutritionEducationTopicReadOnly)


            ' Same empty-list conditions as NutritionEducationTopicsActiveByParticipant: no bound
            ' record, a recorded date of DateTimeOffset.MinValue, no bound participant, or no
            ' participant type.
            If View.CurrentBoundItem Is Nothing OrElse View.CurrentBoundItem.RecordedDt.Equals(DateTimeOffset.MinValue) OrElse View.CurrentBoundParticipant Is Nothing OrElse View.CurrentBoundParticipant.CurrentParticipantType Is Nothing Then
            Else
                ' Infants use "I" or "C" based on DetermineCertificationFor11MonthOld for the
                ' record date. Others use their trimmed, uppercased type code. Each call is also
                ' filtered by the record's LA_ID.
                If View.CurrentBoundParticipant.IsInfant Then
                    If Not DetermineCertificationFor11MonthOld(View.CurrentBoundItem.RecordedDt.DateTime, False, View.CurrentBoundParticipant) Then
                        NutritionPamphletsActiveByParticipant = _nutritionService.GetNutritionEducationTopicsWithPamphlets(True, "I", View.CurrentBoundItem.LA_ID)
                    Else
                        NutritionPamphletsActiveByParticipant = _nutritionService.GetNutritionEducationTopicsWithPamphlets(True, "C", View.CurrentBoundItem.LA_ID)
                    End If
                Else
                    NutritionPamphletsActiveByParticipant = _nutritionService.GetNutritionEducationTopicsWithPamphlets(True, View.CurrentBoundParticipant.CurrentParticipantType.ParticipantTypeCD.Trim.ToUpper, View.CurrentBoundItem.LA_ID)
                End If
            End If

        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Empties the builder, so the next Validate call with Navigating True returns True. It also
    ''' hands an empty error list to DisplayErrorMessages.
    ''' </summary>
    Public Sub ClearErrorMessages()
        Dim errorList As New ClientList(Of cErrorMessage)

        If _strErrorMsg IsNot Nothing Then _strErrorMsg.Length = 0
        DisplayErrorMessages(errorList)
    End Sub

    ''' <summary>
    ''' With Navigating True, no checks run, and the result depends only on what _strErrorMsg
    ''' already holds. Otherwise the checks below fill errorList, and all of it is displayed. The
    ''' final loop then decides which errors block the save.
    ''' </summary>
    Public Function Validate(ByVal item As cCompletedNtrEd, ByVal Navigating As Boolean) As Boolean

        If Not Navigating Then
            Dim val As New ValidationResults
            Dim errorService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
            Dim errorList As New ClientList(Of cErrorMessage)
            Dim interviewedToday As Boolean = False
            Dim err As cErrorMessage
            ' The builder is reset at the start of each non-navigating check, so errors from
            ' earlier calls do not carry over.
            If _strErrorMsg Is Nothing Then
                _strErrorMsg = New StringBuilder
            Else
                _strErrorMsg.Length = 0
            End If

            'Check to see if the max number of counseling points per date are exceeded
            If item.cParticipantCounselingPointList.Count > MaxNumberOfCounselingPoints Then
                err = errorService.GetErrorMessage(9008)
                err.PublicErrorDc = String.Format(err.PublicErrorDc, "Maximum Counseling Points", MaxNumberOfCounselingPoints.ToString)
                errorList.Add(err)
            End If

            ' Only new records for participants under two years old need an interview recorded
            ' today. Either an interview child or an interview infant record dated on the local
            ' current date satisfies it. Otherwise error 2999 is added.
            If item.isNew Then
                If Participant.AgeInYears < 2 Then

                    For Each ic As cInterviewChild In Participant.cInterviewChildList
                        If ic.RecordedDt.Date = (Date.Now.Date) Then
                            interviewedToday = True
                        End If
                    Next
                    For Each ii As cInterviewInfant In Participant.cInterviewInfantList
                        If ii.RecordedDt.Date = (Date.Now.Date) Then
                            interviewedToday = True
                        End If
                    Next
                    If Not interviewedToday Then
                        Dim interviewError As cErrorMessage = errorService.GetErrorMessage(2999)
                        interviewError.PublicErrorDc = String.Format(interviewError.PublicErrorDc, "Interview Record")
                        errorList.Add(interviewError)
                    End If
                End If
            End If

            ' Counseling points and a refusal on the same record conflict and add error 4400.
            ' Pamphlets with a refusal are checked separately below with their own message.
            If item.cParticipantCounselingPointList.Count > 0 And item.RefusedIn Then
                Dim refusalError As cErrorMessage = errorService.GetErrorMessage(4400)
                refusalError.PublicErrorDc = String.Format(refusalError.PublicErrorDc, "Nutrition Education Covered and Refused Nutrition Education Class")
                errorList.Add(refusalError)
            End If

            If item.cParticipantPamphletList.Count > 0 And item.RefusedIn Then
                Dim refusalError As cErrorMessage = errorService.GetErrorMessage(4400)
                refusalError.PublicErrorDc = String.Format(refusalError.PublicErrorDc, "Pamphlet Covered and Refused Nutrition Education Class")
                errorList.Add(refusalError)
            End If

            ' A record that is not refused must cover at least one counseling point, or error 9001
            ' is added. Pamphlets alone do not satisfy this check.
            If item.cParticipantCounselingPointList.Count <= 0 And item.RefusedIn = False Then
                Dim coveredError As cErrorMessage = errorService.GetErrorMessage(9001)
                coveredError.PublicErrorDc = String.Format(coveredError.PublicErrorDc, "Nutrition Education Covered")
                errorList.Add(coveredError)
            End If

            If Not item Is Nothing Then
                ' The root work item value is read as Object. The error is added only when the
                ' value is present and evaluates to False. A Nothing value, as left by
                ' ClearWorkItemVariable, never adds it.
                Dim nutritionCopy As Object = WorkItem.RootWorkItem.State("NutritionCopy")
                If nutritionCopy IsNot Nothing AndAlso Not nutritionCopy Then
                    Dim copyError As cErrorMessage = errorService.GetErrorMessage(10054)
                    copyError.PublicErrorDc = String.Format(copyError.PublicErrorDc, "Copy Nutrition Education")
                    errorList.Add(copyError)
                End If
            End If

            ' The most recent WIC status code is trimmed and uppercased. Any of the five listed
            ' codes adds error 10437, which names the participant's formatted status. This
            ' requires MostRecentParticipantStatus to be present.
            Dim lstParticipantStatus As String = Participant.MostRecentParticipantStatus.WICStatusCd.Trim.ToUpper
            Select Case lstParticipantStatus
                Case "W", "D", "I", "P", "T"
                    Dim statusError As cErrorMessage = errorService.GetErrorMessage(10437)
                    statusError.PublicErrorDc = String.Format(statusError.PublicErrorDc, "Participant's", Participant.FormattedWICStatus)
                    errorList.Add(statusError)

            End Select

            For Each result As WICValidationResult In val

                Dim resultError As cErrorMessage = errorService.GetErrorMessage(Convert.ToInt32(result.Message))
                resultError.PublicErrorDc = String.Format(resultError.PublicErrorDc, result.Parameters)

                If resultError.MessageBoxType = MsgBoxStyle.Critical OrElse resultError.MessageBoxType = MsgBoxStyle.Exclamation Then
                    errorList.Add(resultError)
                    If resultError.MessageBoxType <> MsgBoxStyle.Exclamation Then
                        _strErrorMsg.AppendLine(resultError.PublicErrorDc)
                    End If
                End If
            Next
            ' Adds only the first entry of errorval, the counseling point message that
            ' DisplayErrorMessage built. It keeps appearing until ClearErrorVal or another
            ' DisplayErrorMessage call replaces the list.
            If Not errorval Is Nothing AndAlso errorval.Count > 0 Then
                errorList.Add(errorval(0))
            End If
            DisplayErrorMessages(errorList)
            ' Sets the result of Validate. Any listed error whose MessageBoxType has a value
            ' other than Exclamation, Question or Information blocks the save. The builder is
            ' replaced each time, so it ends up holding only the last blocking message. Errors
            ' with no MessageBoxType never block.
            For Each listedError As cErrorMessage In errorList

                If listedError.MessageBoxType.HasValue Then
                    If listedError.MessageBoxType = MsgBoxStyle.Exclamation Or listedError.MessageBoxType = MsgBoxStyle.Question Or listedError.MessageBoxType = MsgBoxStyle.Information Then
                    Else
                        _strErrorMsg = New StringBuilder
                        _strErrorMsg.AppendLine(listedError.PublicErrorDc)
                    End If
                End If

            Next
        End If

        ' Example: if only a 9001 error is listed and its MessageBoxType is Critical, the builder
        ' holds its text and False is returned. If its type is Exclamation, the builder stays
        ' empty and True is returned.
        Return (_strErrorMsg.Length = 0)
    End Function

    ''' <summary>
    ''' Shows error 10219, formatted with the current maximum. The list is also kept in errorval, so
    ''' later Validate calls repeat its first message.
    ''' </summary>
    Public Sub DisplayErrorMessage()
        Dim errorService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
        errorval = New ClientList(Of cErrorMessage)
        Dim err As cErrorMessage
        err = errorService.GetErrorMessage(10219)
        err.PublicErrorDc = String.Format(err.PublicErrorDc, "Maximum Counseling Points", MaxNumberOfCounselingPoints.ToString)
        errorval.Add(err)
        DisplayErrorMessages(errorval)
    End Sub

    Public Sub ClearErrorVal()
        errorval = New ClientList(Of cErrorMessage)
    End Sub

    ''' <summary>
    ''' Setting the value to Nothing turns off Validate's copy check until something stores a value
    ''' again.
    ''' </summary>
    Public Sub ClearWorkItemVariable()
        WorkItem.RootWorkItem.State("NutritionCopy") = Nothing
    End Sub


#End Region

#Region "Save Related Functions"
    ''' <summary>
    ''' Looks through every participant in the family for a completed record dated today with a new
    ''' or changed counseling point. If it finds one, today's appointments of type "0" with status
    ''' "0" or "1" are set to status "2", along with all of their appointment participants.
    ''' </summary>
    Private Sub UpdateAppointmentStatus()
        Dim AppointmentCountChange As Boolean = False
        For Each fm As cFamilyMember In Data.cFamilyMemberList
            For Each part As cParticipant In fm.cParticipantList
                For Each edu As cCompletedNtrEd In part.cCompletedNtrEdList
                    If edu.RecordedDt.Date = (Now.Date) Then
                        For Each cpc As cParticipantCounselingPoint In edu.cParticipantCounselingPointList
                            ' Exit For leaves only the innermost loop. Each flag check below then
                            ' exits the next loop out, so the search stops at the first match.
                            If cpc.isChanged Or cpc.isNew Then
                                AppointmentCountChange = True
                                Exit For
                            End If
                        Next
                    End If
                    If AppointmentCountChange Then
                        Exit For
                    End If
                Next
                If AppointmentCountChange Then
                    Exit For
                End If
            Next
            If AppointmentCountChange Then
                Exit For
            End If
        Next
        If AppointmentCountChange Then
            For Each appoint As cAppointment In AppointmentList
                ' The codes are trimmed before comparing, so values padded with spaces still
                ' match. Only appointments starting on the local current date are touched.
                If appoint.StartTime.Date = (Now.Date) AndAlso (appoint.AppointmentStatusCd.Trim.Equals("0") Or appoint.AppointmentStatusCd.Trim.Equals("1")) AndAlso appoint.AppointmentTypeCd.Trim.Equals("0") Then
                    appoint.AppointmentStatusCd = "2"
                    For Each appointPart As cAppointmentParticipant In appoint.cAppointmentParticipantList
                        appointPart.AppointmentStatusCd = "2"
                    Next
                End If
            Next
        End If
    End Sub

    <EventSubscription("ChangingCSUIArea", Thread:=ThreadOption.UserInterface)> _
    Public Overrides Sub OnChangingCSUIArea(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of String, Boolean))
        UpdateAppointmentStatus()
        ClearWorkItemVariable()
        MyBase.OnChangingCSUIArea(sender, e)
    End Sub

    <EventSubscription("CloseYourView", Thread:=ThreadOption.UserInterface)> _
    <EventSubscription("Close", Thread:=ThreadOption.UserInterface)> _
    Public Overloads Sub CloseMyView(ByVal sender As Object, ByVal e As EventArgs(Of Boolean))

        ClearWorkItemVariable()
        MyBase.CloseMyView(sender, e)

    End Sub

    Protected Overrides Function Save() As Boolean
        'Update the Appointment Participant / Appointment Status if an Ed class is added and there
        'is an appointment scheduled for that date which is set as "Seen" or "Scheduled".
        Dim cCompNtrn As cCompletedNtrEd = View.CurrentBoundItem


        ' Appointment statuses are updated in memory first, so the changes are already made when
        ' SaveBenefitFamily runs. The bound record is captured before the save so it can be
        ' rebound by ID afterwards.
        UpdateAppointmentStatus()
        Dim returnval As Boolean = SaveBenefitFamily()
        If returnval AndAlso cCompNtrn IsNot Nothing Then
            ' Rebinds to the record that was bound before the save, using its ID. None is
            ' bound once a deletion has left the participant without records.
            View.Binddata(cCompNtrn.ID)
        End If
        Return returnval
    End Function

    ''' <summary>
    ''' The view takes focus before the base class runs its close logic.
    ''' </summary>
    Public Overrides Sub OnCloseView()
        View.setfocus()
        MyBase.OnCloseView()
    End Sub

#End Region

#Region "Public Message Functions"

    ''' <summary>
    ''' Passes the record description to the base class confirmation and returns its answer.
    ''' </summary>
    Public Function DeletionConfirm() As Boolean
        Return ConfirmDeletion("Nutrition Education record")
    End Function

#End Region

End Class
