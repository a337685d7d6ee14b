Imports System.IO
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services

Namespace SystemParameterController.Interface.BusinessEntities
    Public Class cSystemParameter
        Public Property Name As String
        Public Property IntegerValue As Integer
    End Class
End Namespace

Namespace SystemParameterController.Interface.Services
    Public Interface ISystemParameterService
        Function GetSystemParameter(ByVal name As String) As cSystemParameter
    End Interface
End Namespace

Namespace SystemParameterController
    ''' <summary>
    ''' The system parameters in SystemParameters.xml.
    ''' </summary>
    Public Class SystemParameterService
        Implements ISystemParameterService
        ''' <summary>
        ''' Loaded once in the constructor, so later edits to the file are not seen.
        ''' </summary>
        Private ReadOnly _parameters As ClientList(Of cSystemParameter)

        Public Sub New(ByVal folder As String)
            ' A missing or malformed file makes construction throw.
            _parameters = DataFile.Load(Of ClientList(Of cSystemParameter))(Path.Combine(folder, "SystemParameters.xml"))
        End Sub

        ''' <summary>
        ''' Returns the first parameter whose Name equals name exactly, or Nothing when none does,
        ''' so callers must check the result before reading IntegerValue.
        ''' </summary>
        Public Function GetSystemParameter(ByVal name As String) As cSystemParameter Implements ISystemParameterService.GetSystemParameter
            Return _parameters.Find(Function(p) p.Name = name)
        End Function
    End Class
End Namespace

Namespace ErrorMessageController.Interface.BusinessEntities
    ''' <summary>
    ''' PublicErrorDc is a format text. MessageBoxType is a MsgBoxStyle: Critical blocks a save;
    ''' Exclamation, Question and Information warn.
    ''' </summary>
    Public Class cErrorMessage
        ''' <summary>
        ''' The key that GetErrorMessage matches against.
        ''' </summary>
        Public Property ErrorId As Integer
        Public Property PublicErrorDc As String
        ''' <summary>
        ''' Nullable, so a message may carry no box type at all.
        ''' </summary>
        Public Property MessageBoxType As Integer?
    End Class
End Namespace

Namespace ErrorMessageController.Interface.Services
    Public Interface IErrorMessageService
        Function GetErrorMessage(ByVal errorId As Integer) As cErrorMessage
    End Interface
End Namespace

Namespace ErrorMessageController
    ''' <summary>
    ''' The messages in ErrorMessages.xml, read anew at every call, since callers format the
    ''' text in place.
    ''' </summary>
    Public Class ErrorMessageService
        Implements IErrorMessageService
        Private ReadOnly _file As String

        ''' <summary>
        ''' The path is built once here; the file need not exist until GetErrorMessage runs.
        ''' </summary>
        Public Sub New(ByVal folder As String)
            _file = Path.Combine(folder, "ErrorMessages.xml")
        End Sub

        Public Function GetErrorMessage(ByVal errorId As Integer) As cErrorMessage Implements IErrorMessageService.GetErrorMessage
            ' Each call parses the whole file and returns a fresh object. A caller that formats
            ' PublicErrorDc in place therefore leaves no trace for the next caller. An unknown ID
            ' gives Nothing.
            Return DataFile.Load(Of ClientList(Of cErrorMessage))(_file).Find(Function(m) m.ErrorId = errorId)
        End Function
    End Class
End Namespace

Namespace CodeController.Interface.BusinessEntities
    Public Class cCodeType
    End Class
End Namespace

Namespace CodeController.Interface.Services
    Public Interface ICodeService
    End Interface
End Namespace

Namespace LoginController.Interface.Services
    Public Interface ILoginService
    End Interface
End Namespace
