' Declares the members an implementing class must provide to bind, focus, lock and close a view of
' a cCompletedNtrEd record and its cParticipant.
Imports TALMEBEX.ClinicServicesDataModule.Interface

Public Interface INutritionEducation

#Region "Methods"

    Sub Binddata()
    Sub SetBindingSource()
    Sub setfocus()
    Sub MakeReadOnly(ByVal value As Boolean)
    ''' <summary>
    ''' Overload of Binddata that takes a Guid; how that Guid is used is left to each implementer.
    ''' </summary>
    Sub Binddata(ByVal newID As System.Guid)
    Sub PrepareToClose()
    Sub BindParticipantHeaderData()

#End Region

#Region "Properties"
    ReadOnly Property CurrentBoundItem() As BusinessEntities.cCompletedNtrEd
    ReadOnly Property CurrentBoundParticipant() As BusinessEntities.cParticipant

#End Region
End Interface
