Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports RBControl

Class MainWindow
    Public Sub New()
        InitializeComponent()
        ' Each message from any source overwrites the status text, so only the latest one shows.
        AddHandler LogManager.messageLogged, Sub(message) txtStatus.Text = message
    End Sub

    Private Sub incomingRibbon_Click(sender As Object, e As RoutedEventArgs)
        ' The clicked element is passed on as sender, not the ribbon itself, so the tab can tell
        ' which button was pressed.
        tabIncoming.HandleRibbonButtonEvent(e.OriginalSource, e)
    End Sub

    Private Sub outgoingRibbon_Click(sender As Object, e As RoutedEventArgs)
        tabOutgoing.HandleRibbonButtonEvent(e.OriginalSource, e)
    End Sub

    ''' <summary>F2 presses Save and Escape presses Cancel of the tab shown.</summary>
    Private Sub tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabs.SelectionChanged
        ' SelectionChanged bubbles up from selectors nested inside the tabs, such as grids and
        ' combo boxes. Only the tab control's own change may rebuild the key map.
        If e.OriginalSource IsNot tabs Then Return
        ' Index 0 is the incoming tab. Any other index maps to the outgoing buttons.
        Dim incoming = tabs.SelectedIndex = 0
        ' The dictionary is shared by every tab, so it is replaced whole on each switch.
        L0BasicTabContent.keysAndTooltips = New Dictionary(Of Key, Button) From {
            {Key.F2, If(incoming, rbIncomingSave, rbOutgoingSave)},
            {Key.Escape, If(incoming, rbIncomingCancel, rbOutgoingCancel)}}
    End Sub
End Class
