Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.NutritionEducation
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.NutritionController
Imports TALMEBEX.NutritionController.Interface.Services
Imports TALMEBEX.SystemParameterController
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.ErrorMessageController
Imports TALMEBEX.ErrorMessageController.Interface.Services

Public Module Program

    ''' <summary>
    ''' Starts on the data folder given, else on the one shipped beside the program.
    ''' </summary>
    <STAThread()> _
    Public Sub Main(ByVal args() As String)
        Application.Run(Start(If(args.Length > 0, args(0), Path.Combine(Application.StartupPath, "data"))).FindForm())
    End Sub

    ''' <summary>
    ''' The root work item with the services over the data folder and the copy dialog, and the
    ''' screen in the window with the message list.
    ''' </summary>
    Public Function Start(ByVal folder As String) As NutritionEducation.NutritionEducation
        Dim root As New WorkItem
        root.Services.Add(Of IClinicServicesDataModuleService)(New ClinicServicesDataModuleService(folder))
        root.Services.Add(Of INutritionService)(New NutritionService(folder))
        root.Services.Add(Of ISystemParameterService)(New SystemParameterService(folder))
        root.Services.Add(Of IErrorMessageService)(New ErrorMessageService(folder))
        root.Items.AddNew(Of CopyCompletedNtrnEdu)()
        Dim screen As NutritionEducation.NutritionEducation = root.Items.AddNew(Of NutritionEducation.NutritionEducation)()
        screen.Dock = DockStyle.Fill
        root.Items.AddNew(Of ShellForm)().Controls.Add(screen)
        screen.BringToFront()
        Return screen
    End Function

End Module
