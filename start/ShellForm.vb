Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities

''' <summary>
''' The window that holds the screen, with the message list below it.
''' </summary>
Public Class ShellForm
    Inherits Form

    ''' <summary>
    ''' Read back by the tests' Messages helper, which joins its items with bars. Docked at the
    ''' bottom at 100 pixels, it sits under the screen, which fills the rest.
    ''' </summary>
    Friend ReadOnly lstMessages As New ListBox With {.Dock = DockStyle.Bottom, .Height = 100}

    ''' <summary>
    ''' Raising this fires the global Close topic through the event broker, so every Close
    ''' subscriber hears that the window is closing.
    ''' </summary>
    <EventPublication("Close", PublicationScope.Global)> _
    Public Event CloseView As EventHandler(Of EventArgs(Of Boolean))

    Public Sub New()
        Text = "TALMEBEX Nutrition Education"
        Size = New Size(900, 600)
        Controls.Add(lstMessages)
    End Sub

    ''' <summary>
    ''' Each batch replaces the whole list, so only the latest messages show, and an empty batch
    ''' clears it.
    ''' </summary>
    <EventSubscription("ShowMessages", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnShowMessages(ByVal sender As Object, ByVal e As EventArgs(Of ClientList(Of cErrorMessage)))
        lstMessages.Items.Clear()
        For Each message As cErrorMessage In e.Data
            ' The "id: text" form is what the tests match on, for example "10054:".
            lstMessages.Items.Add(message.ErrorId & ": " & message.PublicErrorDc)
        Next
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Close fires before the base class raises FormClosing, so subscribers hear it even if a
        ' FormClosing handler then cancels the close.
        RaiseEvent CloseView(Me, New EventArgs(Of Boolean)(True))
        MyBase.OnFormClosing(e)
    End Sub

End Class
