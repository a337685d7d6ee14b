Imports System.IO
Imports System.Xml.Serialization
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' Root object of Family.xml. The data module loads one of these at construction and writes it
    ''' back whole on every save.
    ''' </summary>
    Public Class cBenefitFamily
        Public Property LocalAgencyId As Integer
        Public Property cFamilyMemberList As New ClientList(Of cFamilyMember)
    End Class

    Public Class cFamilyMember
        Public Property cParticipantList As New ClientList(Of cParticipant)
    End Class

    Public Class cParticipant
        Public Property ID As Guid
        Public Property Name As String
        Public Property BirthDt As Date
        Public Property CurrentParticipantType As cParticipantType
        Public Property MostRecentParticipantStatus As cParticipantStatus
        Public Property FormattedWICStatus As String
        Public Property cInterviewChildList As New ClientList(Of cInterviewChild)
        Public Property cInterviewInfantList As New ClientList(Of cInterviewInfant)
        Public Property cCompletedNtrEdList As New ClientList(Of cCompletedNtrEd)
        ''' <summary>
        ''' Back-reference to the owning family member. It is not written to the file, and the data
        ''' module's constructor sets it again after every load.
        ''' </summary>
        <XmlIgnore()> Public Property FamilyMember As cFamilyMember

        ''' <summary>
        ''' Whole years completed as of today: the calendar-year difference, less one when this
        ''' year's birthday has not come yet. Take someone born nine calendar years back, in a later
        ''' month than today's: the difference is 9, BirthDt.AddYears(9) falls after today, so the
        ''' result is 8.
        ''' </summary>
        Public ReadOnly Property AgeInYears() As Integer
            Get
                AgeInYears = Date.Today.Year - BirthDt.Year
                If BirthDt.AddYears(AgeInYears) > Date.Today Then AgeInYears -= 1
            End Get
        End Property

        Public ReadOnly Property IsInfant() As Boolean
            Get
                ' Compares the trimmed, upper-cased type code with "I", so "i " also counts. A
                ' participant with no type is not an infant.
                Return CurrentParticipantType IsNot Nothing AndAlso CurrentParticipantType.ParticipantTypeCD.Trim.ToUpper = "I"
            End Get
        End Property
    End Class

    Public Class cParticipantType
        Public Property ParticipantTypeCD As String
    End Class

    Public Class cParticipantStatus
        Public Property WICStatusCd As String
    End Class

    Public Class cInterviewChild
        Public Property RecordedDt As Date
    End Class

    Public Class cInterviewInfant
        Public Property RecordedDt As Date
    End Class

    Public Class cCompletedNtrEd
        ''' <summary>
        ''' Each new instance gets a fresh ID. When a record is read from the file, the stored ID
        ''' replaces it.
        ''' </summary>
        Public Property ID As Guid = Guid.NewGuid
        Public Property ParticipantID As Guid
        Public Property LA_ID As Integer
        ''' <summary>
        ''' Not serialized itself. The Recorded string property carries this value to and from the
        ''' file.
        ''' </summary>
        <XmlIgnore()> Public Property RecordedDt As DateTimeOffset
        Public Property RefusedIn As Boolean
        Public Property cParticipantCounselingPointList As New ClientList(Of cParticipantCounselingPoint)
        Public Property cParticipantPamphletList As New ClientList(Of cParticipantPamphlet)
        ''' <summary>
        ''' Marks a record that has not been saved yet. Records read from the file, and records
        ''' after SaveBenefitFamily, have False, and the screen uses the flag to choose which topics
        ''' to offer.
        ''' </summary>
        <XmlIgnore()> Public isNew As Boolean

        ''' <summary>
        ''' Parameterless constructor, needed by XmlSerializer to create records while reading.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Used for records created in the program. It stamps RecordedDt with the current local
        ''' time and offset.
        ''' </summary>
        Public Sub New(ByVal isNew As Boolean, ByVal participantId As Guid)
            Me.isNew = isNew
            Me.ParticipantID = participantId
            RecordedDt = DateTimeOffset.Now
        End Sub

        ''' <summary>
        ''' RecordedDt as the data file holds it.
        ''' </summary>
        Public Property Recorded() As String
            Get
                ' The round-trip format "o" keeps the offset and full precision, so Parse in the
                ' setter gives back the same value.
                Return RecordedDt.ToString("o")
            End Get
            Set(ByVal value As String)
                RecordedDt = DateTimeOffset.Parse(value)
            End Set
        End Property
    End Class

    Public Class cParticipantCounselingPoint
        Public Property NECP_ID As Integer
        ''' <summary>
        ''' Both flags stay out of the file, and SaveBenefitFamily clears them after each write.
        ''' </summary>
        <XmlIgnore()> Public isNew As Boolean
        <XmlIgnore()> Public isChanged As Boolean
    End Class

    Public Class cParticipantPamphlet
        Public Property NEP_ID As Integer
    End Class

    Public Class cAppointment
        Public Property StartTime As Date
        Public Property AppointmentTypeCd As String
        Public Property AppointmentStatusCd As String
        Public Property cAppointmentParticipantList As New ClientList(Of cAppointmentParticipant)
    End Class

    Public Class cAppointmentParticipant
        Public Property ParticipantID As Guid
        Public Property AppointmentStatusCd As String
    End Class

End Namespace

Namespace ClinicServicesDataModule.Interface.Services

    Public Interface IClinicServicesDataModuleService
        ReadOnly Property BenefitFamily() As cBenefitFamily
        ReadOnly Property Appointments() As ClientList(Of cAppointment)
        Property CurrentFamilyMember() As cFamilyMember
        ReadOnly Property CurrentParticipant() As cParticipant
        Function SaveBenefitFamily() As Boolean
    End Interface

End Namespace

Namespace ClinicServicesDataModule

    ''' <summary>
    ''' The family and its appointments, loaded from Family.xml and Appointments.xml in the data
    ''' folder and written back there on save.
    ''' </summary>
    Public Class ClinicServicesDataModuleService
        Implements IClinicServicesDataModuleService
        Private ReadOnly _folder As String

        ''' <summary>
        ''' Reads both files at once. A missing or malformed file makes the constructor throw.
        ''' </summary>
        Public Sub New(ByVal folder As String)
            _folder = folder
            BenefitFamily = DataFile.Load(Of cBenefitFamily)(Path.Combine(folder, "Family.xml"))
            Appointments = DataFile.Load(Of ClientList(Of cAppointment))(Path.Combine(folder, "Appointments.xml"))
            ' FamilyMember is not stored in the file, so each participant's link to its member is
            ' rebuilt here.
            For Each fm As cFamilyMember In BenefitFamily.cFamilyMemberList
                For Each part As cParticipant In fm.cParticipantList
                    part.FamilyMember = fm
                Next
            Next
            ' Starts on the first member and its first participant, so Family.xml needs at least
            ' one of each or the indexing throws.
            CurrentFamilyMember = BenefitFamily.cFamilyMemberList(0)
            CurrentParticipant = CurrentFamilyMember.cParticipantList(0)
        End Sub

        Public ReadOnly Property BenefitFamily() As cBenefitFamily Implements IClinicServicesDataModuleService.BenefitFamily
        Public ReadOnly Property Appointments() As ClientList(Of cAppointment) Implements IClinicServicesDataModuleService.Appointments
        Public Property CurrentFamilyMember() As cFamilyMember Implements IClinicServicesDataModuleService.CurrentFamilyMember
        ''' <summary>
        ''' Assigned only by the constructor.
        ''' </summary>
        Public ReadOnly Property CurrentParticipant() As cParticipant Implements IClinicServicesDataModuleService.CurrentParticipant

        Public Function SaveBenefitFamily() As Boolean Implements IClinicServicesDataModuleService.SaveBenefitFamily
            ' Both files are overwritten whole. An exception from a write reaches the caller
            ' before the flags below are touched.
            DataFile.Save(Path.Combine(_folder, "Family.xml"), BenefitFamily)
            DataFile.Save(Path.Combine(_folder, "Appointments.xml"), Appointments)
            ' After a write, every record and counseling point counts as saved, so the screen then
            ' treats the record as a saved one.
            For Each fm As cFamilyMember In BenefitFamily.cFamilyMemberList
                For Each part As cParticipant In fm.cParticipantList
                    For Each edu As cCompletedNtrEd In part.cCompletedNtrEdList
                        edu.isNew = False
                        For Each cpc As cParticipantCounselingPoint In edu.cParticipantCounselingPointList
                            cpc.isNew = False
                            cpc.isChanged = False
                        Next
                    Next
                Next
            Next
            ' Returns True whenever the writes finish; failures surface only as exceptions.
            Return True
        End Function
    End Class

End Namespace
