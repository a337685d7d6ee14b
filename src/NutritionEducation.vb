Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.NutritionController.Interface.BusinessEntities

''' <summary>
''' The nutrition education screen: the participant's records, and the counseling points,
''' pamphlets and refusal of the chosen one.
''' </summary>
Public Class NutritionEducation
    Inherits UserControl
    Implements INutritionEducation

#Region "Class Member Declarations"
    Private _presenter As NutritionEducationPresenter
    Private _datamodule As IClinicServicesDataModuleService
    ''' <summary>
    ''' The record whose trees are currently shown. CurrentChanged compares it with the new current
    ''' record to decide whether to validate.
    ''' </summary>
    Private _shownItem As cCompletedNtrEd
    ''' <summary>
    ''' Starts with the type as its data source, so bindings can be created before a participant's
    ''' list is attached.
    ''' </summary>
    Friend WithEvents bsCompletedNtrEd As New BindingSource With {.DataSource = GetType(cCompletedNtrEd)}
    Friend ReadOnly lblParticipant As New Label With {.Dock = DockStyle.Top}
    ''' <summary>
    ''' Bound to bsCompletedNtrEd in the constructor, and each entry shows its RecordedDt.
    ''' </summary>
    Friend ReadOnly lstCompletedNtrEd As New ListBox With {.Dock = DockStyle.Left, .Width = 200, .DisplayMember = "RecordedDt"}
    Friend WithEvents tvCounselingPoints As New TreeView With {.Dock = DockStyle.Fill, .CheckBoxes = True}
    Friend WithEvents tvPamphlets As New TreeView With {.Dock = DockStyle.Right, .Width = 280, .CheckBoxes = True}
    Friend ReadOnly chkRefused As New CheckBox With {.Text = "Refused"}
    Friend WithEvents btnNew As New Button With {.Text = "New"}
    Friend WithEvents btnSave As New Button With {.Text = "Save"}
    Friend WithEvents btnDelete As New Button With {.Text = "Delete"}
    Friend WithEvents btnCopy As New Button With {.Text = "Copy"}
#End Region

#Region "Constructor and Dependency Injections"
    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34}
        buttons.Controls.AddRange(New Control() {btnNew, btnSave, btnDelete, btnCopy, chkRefused})
        Controls.AddRange(New Control() {tvCounselingPoints, tvPamphlets, lstCompletedNtrEd, buttons, lblParticipant})
        lstCompletedNtrEd.DataSource = bsCompletedNtrEd
        ' OnPropertyChanged writes RefusedIn as soon as the box changes, without waiting for focus
        ' to leave.
        chkRefused.DataBindings.Add("Checked", bsCompletedNtrEd, "RefusedIn", False, DataSourceUpdateMode.OnPropertyChanged)
    End Sub

    <CreateNew()> _
    Public Property Presenter() As NutritionEducationPresenter
        Get
            Return _presenter
        End Get
        Set(ByVal value As NutritionEducationPresenter)
            _presenter = value
            ' Hands the presenter this view as soon as the presenter is injected.
            _presenter.View = Me
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property DataModule() As IClinicServicesDataModuleService
        Set(ByVal value As IClinicServicesDataModuleService)
            _datamodule = value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' The presenter is told only once the control has loaded.
        _presenter.OnViewReady()
    End Sub
#End Region

#Region "INutritionEducation"
    Public ReadOnly Property CurrentBoundItem() As cCompletedNtrEd Implements INutritionEducation.CurrentBoundItem
        Get
            ' Nothing when the list is empty or has no current record.
            Return TryCast(bsCompletedNtrEd.Current, cCompletedNtrEd)
        End Get
    End Property

    Public ReadOnly Property CurrentBoundParticipant() As cParticipant Implements INutritionEducation.CurrentBoundParticipant
        Get
            ' Always the data module's current participant; the screen keeps no participant of its
            ' own.
            Return _datamodule.CurrentParticipant
        End Get
    End Property

    Public Sub Binddata() Implements INutritionEducation.Binddata
        BindParticipantHeaderData()
        SetBindingSource()
    End Sub

    Public Sub Binddata(ByVal newID As Guid) Implements INutritionEducation.Binddata
        Binddata()
        ' After rebinding, selects the record with newID. FindIndex gives -1 when no record has
        ' that ID.
        bsCompletedNtrEd.Position = CurrentBoundParticipant.cCompletedNtrEdList.FindIndex(Function(item) item.ID = newID)
    End Sub

    Public Sub SetBindingSource() Implements INutritionEducation.SetBindingSource
        ' Cleared before the list is swapped, so the CurrentChanged raised by rebinding does not
        ' validate a record from the previous list.
        _shownItem = Nothing
        bsCompletedNtrEd.DataSource = CurrentBoundParticipant.cCompletedNtrEdList
        bsCompletedNtrEd.ResetBindings(False)
        ' Called directly, so the trees are rebuilt even when rebinding raises no CurrentChanged.
        ShowCurrentItem()
    End Sub

    Public Sub BindParticipantHeaderData() Implements INutritionEducation.BindParticipantHeaderData
        With CurrentBoundParticipant
            ' Reads the type code directly, so the participant must have a type.
            lblParticipant.Text = String.Format("{0}   Type: {1}   Age: {2}   WIC status: {3}", .Name, .CurrentParticipantType.ParticipantTypeCD, .AgeInYears, .FormattedWICStatus)
        End With
    End Sub

    Public Sub MakeReadOnly(ByVal value As Boolean) Implements INutritionEducation.MakeReadOnly
        ' The record list is not in this set, so records can still be browsed while editing is
        ' off.
        For Each editor As Control In New Control() {tvCounselingPoints, tvPamphlets, chkRefused, btnNew, btnSave, btnDelete, btnCopy}
            editor.Enabled = Not value
        Next
    End Sub

    Public Sub PrepareToClose() Implements INutritionEducation.PrepareToClose
        ' Commits any pending edit of the current record, such as the Refused box, before the
        ' screen goes.
        bsCompletedNtrEd.EndEdit()
    End Sub

    Public Sub setfocus() Implements INutritionEducation.setfocus
        lstCompletedNtrEd.Focus()
    End Sub
#End Region

#Region "Records, Counseling Points and Pamphlets"
    ''' <summary>
    ''' Moving to another record stays on the shown one while the last validation failed.
    ''' </summary>
    Private Sub bsCompletedNtrEd_CurrentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bsCompletedNtrEd.CurrentChanged
        ' Validation runs only when the position has moved off a record that is still in the list;
        ' a removed record is not checked. Moving back raises CurrentChanged again, and because
        ' the shown record is then current, that second pass rebuilds its trees.
        If _shownItem IsNot Nothing AndAlso _shownItem IsNot CurrentBoundItem AndAlso bsCompletedNtrEd.Contains(_shownItem) AndAlso Not _presenter.Validate(_shownItem, True) Then
            bsCompletedNtrEd.Position = bsCompletedNtrEd.IndexOf(_shownItem)
        Else
            ShowCurrentItem()
        End If
    End Sub

    ''' <summary>
    ''' A new record lists what its participant may choose; a saved one also what it holds.
    ''' </summary>
    Private Sub ShowCurrentItem()
        ' Remembered for the next CurrentChanged check.
        _shownItem = CurrentBoundItem
        tvCounselingPoints.Nodes.Clear()
        tvPamphlets.Nodes.Clear()
        ' With no record, the trees stay empty.
        If _shownItem Is Nothing Then Return
        For Each topic As cNutritionEducationTopicReadOnly In If(_shownItem.isNew, _presenter.NutritionEducationTopicsActiveByParticipant, _presenter.NutritionEducationTopicsActiveOrSelected(_shownItem.cParticipantCounselingPointList))
            Dim topicNode As TreeNode = tvCounselingPoints.Nodes.Add(topic.Description)
            For Each subTopic As cNutritionEducationSubTopicReadOnly In topic.cNutritionEducationSubTopicReadOnlyList
                Dim subTopicNode As TreeNode = topicNode.Nodes.Add(subTopic.Description)
                For Each point As cNutritionEducationCounselingPointReadOnly In subTopic.cNutritionEducationCounselingPointReadOnlyList
                    ' Tag holds the counseling point ID that AfterCheck adds or removes, while
                    ' topic and subtopic nodes carry no Tag. Checked shows whether the record
                    ' already holds the point.
                    subTopicNode.Nodes.Add(New TreeNode(point.Description) With {.Tag = point.ID, .Checked = _shownItem.cParticipantCounselingPointList.Exists(Function(selected) selected.NECP_ID = point.ID)})
                Next
            Next
        Next
        For Each topic As cNutritionEducationTopicReadOnly In If(_shownItem.isNew, _presenter.NutritionPamphletsActiveByParticipant, _presenter.NutritionPamphletsActiveOrSelected(_shownItem.cParticipantPamphletList))
            Dim topicNode As TreeNode = tvPamphlets.Nodes.Add(topic.Description)
            For Each pamphlet As cNutritionEducationPamphletReadOnly In topic.cNutritionEducationPamphletReadOnlyList
                ' Same for pamphlets, keyed by NEP_ID.
                topicNode.Nodes.Add(New TreeNode(pamphlet.Description) With {.Tag = pamphlet.ID, .Checked = _shownItem.cParticipantPamphletList.Exists(Function(selected) selected.NEP_ID = pamphlet.ID)})
            Next
        Next
        tvCounselingPoints.ExpandAll()
        tvPamphlets.ExpandAll()
    End Sub

    ''' <summary>
    ''' Past the counseling-point limit the presenter shows 10219; back within, it clears it.
    ''' </summary>
    Private Sub tvCounselingPoints_AfterCheck(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvCounselingPoints.AfterCheck
        ' Topic and subtopic nodes have no Tag, so checking them changes nothing.
        If e.Node.Tag Is Nothing Then Return
        Dim points As ClientList(Of cParticipantCounselingPoint) = CurrentBoundItem.cParticipantCounselingPointList
        If e.Node.Checked Then
            ' A point that is checked again after being unchecked comes back as a new object
            ' marked new.
            points.Add(New cParticipantCounselingPoint With {.NECP_ID = CInt(e.Node.Tag), .isNew = True})
        Else
            ' Removes every entry with that ID, so no duplicate of the point is left behind.
            points.RemoveAll(Function(point) point.NECP_ID = CInt(e.Node.Tag))
        End If
        ' Example: with a limit of 5, checking a sixth point gives 6 > 5 and the message shows;
        ' unchecking one gives 5 and the message is cleared. The check itself stays either way.
        If points.Count > _presenter.MaxNumberOfCounselingPoints Then
            _presenter.DisplayErrorMessage()
        Else
            _presenter.ClearErrorVal()
            _presenter.ClearErrorMessages()
        End If
    End Sub

    Private Sub tvPamphlets_AfterCheck(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvPamphlets.AfterCheck
        If e.Node.Tag Is Nothing Then Return
        If e.Node.Checked Then
            ' Pamphlets have no limit; the record's list follows the tree directly.
            CurrentBoundItem.cParticipantPamphletList.Add(New cParticipantPamphlet With {.NEP_ID = CInt(e.Node.Tag)})
        Else
            CurrentBoundItem.cParticipantPamphletList.RemoveAll(Function(pamphlet) pamphlet.NEP_ID = CInt(e.Node.Tag))
        End If
    End Sub
#End Region

#Region "Buttons"
    Private Sub btnNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNew.Click
        ' Add returns the new index. Moving there raises CurrentChanged, which can send the
        ' position back to the previous record if that record fails validation, leaving the new
        ' record in the list.
        bsCompletedNtrEd.Position = bsCompletedNtrEd.Add(_presenter.CreateCompletedNtrEd())
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ' Commits pending bindings first, so the record that is validated and saved holds the
        ' latest Refused value.
        bsCompletedNtrEd.EndEdit()
        ' Only the current record is validated before OnSave runs.
        If CurrentBoundItem IsNot Nothing AndAlso _presenter.Validate(CurrentBoundItem, False) Then _presenter.OnSave()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        If CurrentBoundItem IsNot Nothing AndAlso _presenter.DeletionConfirm() Then
            ' Removes the record from the participant's list, which is the data source, and saves
            ' at once without validation.
            bsCompletedNtrEd.RemoveCurrent()
            _presenter.OnSave()
        End If
    End Sub

    Private Sub btnCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCopy.Click
        ' Does nothing when no record is selected.
        If CurrentBoundItem IsNot Nothing Then _presenter.LoadCopyCompletedNtrnEduPopup()
    End Sub
#End Region

End Class
