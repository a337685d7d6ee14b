Imports System.IO
Imports System.Windows.Forms
Imports TALMEBEX
Imports TALMEBEX.NutritionEducation
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Fixture
    ''' <summary>
    ''' Each StartScreen resets this to the folder of the latest start, and the save tests read
    ''' their files back from it.
    ''' </summary>
    Friend DataFolder As String

    ''' <summary>
    ''' The program started as its Main starts it, on a fresh copy of the shipped data, its
    ''' window shown.
    ''' </summary>
    Friend Function StartScreen() As NutritionEducation
        ' Each start copies the shipped data into its own random temporary folder, so one test's
        ' saves land where no other test reads.
        DataFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(DataFolder)
        For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
            IO.File.Copy(file, Path.Combine(DataFolder, Path.GetFileName(file)))
        Next
        StartScreen = Program.Start(DataFolder)
        StartScreen.FindForm().Show()
    End Function

    Friend Function Messages(ByVal screen As NutritionEducation) As String
        ' Joins the items with bars, giving an empty string for an empty list. The cast works
        ' because ShellForm adds only strings.
        Return String.Join("|", DirectCast(screen.FindForm(), ShellForm).lstMessages.Items.Cast(Of String))
    End Function

    Friend Sub Fire(ByVal screen As NutritionEducation, ByVal topic As String, ByVal e As EventArgs)
        ' Delivers a notice by topic name with Nothing as sender, reaching every subscriber on
        ' that topic.
        screen.Presenter.WorkItem.EventTopics(topic).Fire(Nothing, e)
    End Sub

    Friend Function Node(ByVal tree As TreeView, ByVal id As Integer) As TreeNode
        ' Searches every level depth first for a node whose Tag equals the id. It gives Nothing
        ' when none matches, which the tests use to prove a node is absent.
        Return AllNodes(tree.Nodes).Find(Function(n) Equals(n.Tag, id))
    End Function

    Friend Function AllNodes(ByVal nodes As TreeNodeCollection) As List(Of TreeNode)
        AllNodes = New List(Of TreeNode)
        For Each n As TreeNode In nodes
            AllNodes.Add(n)
            AllNodes.AddRange(AllNodes(n.Nodes))
        Next
    End Function

    ''' <summary>
    ''' Answers the next modal dialog once it shows.
    ''' </summary>
    Friend Sub WhenDialogShows(ByVal answer As Action(Of Form))
        ' A Windows Forms timer ticks from the message loop, which keeps running inside
        ' ShowDialog, so it can reach the dialog the click is blocked on.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal)
                                   If dialog Is Nothing Then Return
                                   ' Disposing first stops the timer, so it answers only one
                                   ' dialog. Until a modal form shows, each tick just returns.
                                   timer.Dispose()
                                   answer(dialog)
                               End Sub
        timer.Start()
    End Sub
End Module
