' Records incoming grain weighings into silos. Loading the visible tab fills the grain-type and
' association lists, and fills the silo grid with active silos sorted by ID. Clicking a silo
' toggle button loads that silo and presets grain type and association. Saving validates the
' inputs and builds a Weighing with quality values and seals. It adds the weighing's weight and
' grain type to the silo in a nested edit, then saves; a successful save or an exception resets
' the form. Ribbon buttons go to cancel, save or silo depletion, and selectedSilo is the state
' these steps share.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports RBControl
Imports RBControl.CustomerProgramming.TelsaNix


Public Class UCTabBDEIncoming
    Inherits L1OverViewTabContent
    'Variables
#Region "Var"
#End Region
#Region "Properties"
    ''' <summary>
    ''' Reports Silo as the object type shown in this tab's overview.
    ''' </summary>
    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(CustomerProgramming.TelsaNix.Silo)
        End Get
    End Property

    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return Configs.TelsaNixConfig.RootNameSpace
        End Get
    End Property
    ''' <summary>
    ''' Returns a new, empty list on each call, so no grid is offered for overview edit mode.
    ''' </summary>
    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            Return New List(Of Grid)
        End Get
    End Property
    ''' <summary>
    ''' Silo loaded for the checked toggle button, or Nothing when no button is checked; saving,
    ''' depletion and the association preset all read it.
    ''' </summary>
    Private selectedSilo As CustomerProgramming.TelsaNix.Silo = Nothing
    ''' <summary>
    ''' Set after the first visible load, so resetForm runs once while TabReloaded runs on every
    ''' Loaded event.
    ''' </summary>
    Private _isDataInitialized As Boolean = False
    ''' <summary>
    ''' Items bound to dgSilos; each reload replaces the whole collection rather than editing it in
    ''' place.
    ''' </summary>
    Public Property dgvOverView As New System.Collections.ObjectModel.ObservableCollection(Of RBControl.BaseClassData)
#End Region


    ''' <summary>
    ''' WPF can raise Loaded more than once for the same control, so the flag limits the form reset
    ''' to the first time; the silo list is reloaded on each load while visible.
    ''' </summary>
    Private Sub UCTabBDE_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If (Me.IsVisible) Then
            If Not _isDataInitialized Then
                resetForm()
                _isDataInitialized = True
            End If
            TabReloaded()
        End If
    End Sub

#Region "ReSetOverview"
    ''' <summary>
    ''' Callable from any thread: off the UI thread it re-invokes itself synchronously through the
    ''' Dispatcher with the same list, and an interrupted wait is swallowed. On the UI thread it
    ''' returns early if the grid does not exist yet; otherwise it binds a new collection copied
    ''' from the list and selects the first row.
    ''' </summary>
    Public Sub ReSetOverview(objectList As List(Of BaseClassData))
        If Not Dispatcher.CheckAccess() Then
            Try
                Dispatcher.Invoke(New reSetOverviewDelegate(AddressOf ReSetOverview), {objectList})
            Catch ex As ThreadInterruptedException

            End Try
        Else
            If IsNothing(dgSilos) Then
                Exit Sub
            End If
            dgvOverView = New System.Collections.ObjectModel.ObservableCollection(Of BaseClassData)(objectList.AsEnumerable())
            dgSilos.ItemsSource = dgvOverView
            dgSilos.SelectedIndex = 0
        End If
    End Sub

    Public Delegate Sub reSetOverviewDelegate(ByVal dgvOverView As List(Of RBControl.BaseClassData))
#End Region
#Region "Override"
    ''' <summary>
    ''' Runs the base refresh, then clears weight and weighing number and deselects any silo.
    ''' </summary>
    Protected Overrides Sub refreshContent() 'Refresh Data
        MyBase.refreshContent()
        toggleButtons()
    End Sub

    ''' <summary>
    ''' Left empty, so actualising the filter does nothing in this tab.
    ''' </summary>
    Public Overrides Sub ActualizeFilter() 'Starts Actualisation

    End Sub
    'ref Overview
    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
            ' Each get returns a fresh Button that is not placed in this control's layout; the
            ' cancel and save properties below do the same.
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewCancel As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewSave As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return txtWeight
        End Get
    End Property


#End Region
#Region "New"
    Public Sub New() 'UserControl New

        ' This call is required by the designer.
        InitializeComponent()
    End Sub
#End Region

#Region "Control functions"

    ''' <summary>
    ''' Keeps the silo toggle buttons mutually exclusive and loads the chosen silo. Passing Nothing
    ''' as sender unchecks every button and clears selectedSilo, which is how toggleButtons
    ''' deselects.
    ''' </summary>
    Private Sub siloButtonSelected(sender As Object, e As EventArgs)

        'Uncheck other toggleButtons except for the user-clicked one
        For Each siloElement In wpSilos.Children
            If TypeOf siloElement Is System.Windows.Controls.Primitives.ToggleButton Then
                If IsNothing(sender) OrElse Not Equals(siloElement, sender) Then
                    DirectCast(siloElement, ToggleButton).IsChecked = False
                End If
            End If
        Next

        ' IsChecked is nullable; a Nothing value counts as not checked in the test below, as does
        ' a sender that is not a ToggleButton.
        Dim isChecked As Boolean? = If(Not IsNothing(sender) AndAlso TypeOf sender Is ToggleButton, DirectCast(sender, ToggleButton).IsChecked, False)

        'Select selectedSilo
        If isChecked AndAlso Not IsNothing(sender.Tag) Then
            ' The button's Tag holds the silo ID, and the silo is fetched through
            ' ObjectCreationManager by that ID with read-committed isolation.
            selectedSilo = ObjectCreationManager.getObjectByID(CInt(sender.Tag.ToString()), GetType(CustomerProgramming.TelsaNix.Silo), Configs.TelsaNixConfig.RootNameSpace, ObjectCreationManager.LoadSource.Default, IsolationLevel.ReadCommitted)
        Else
            selectedSilo = Nothing
        End If

        'Fill data with selectedSilo when available
        If Not IsNothing(selectedSilo) Then
            ' A silo that already has a grain type locks the combo box to it; a silo without one
            ' leaves the box enabled and focused, so the user must choose.
            cboxGrainType.SelectedItem = selectedSilo.grainType
            If IsNothing(cboxGrainType.SelectedItem) Then
                cboxGrainType.Focus()
            End If
            cboxGrainType.IsEnabled = IsNothing(cboxGrainType.SelectedItem)
            'Only select Bioland by default of multiple associations
            If (selectedSilo.associationList.Count = 1) Then
                cboxAssociation.SelectedItem = selectedSilo.associationList.First
            Else
                ' With zero or several associations the silo's own list is not used; Bioland is
                ' looked up in the shared list, and the box stays empty if Bioland is not there.
                cboxAssociation.SelectedItem = BDETabManager.associationList.Find(Function(x) x.value = "Bioland")
            End If
        End If

        ' Mirrors the selection in the grid; Nothing clears the grid selection.
        dgSilos.SelectedItem = selectedSilo 'Set Siloselection

    End Sub

    ''' <summary>
    ''' Radio buttons are matched by comparing their Content with the selected association's value;
    ''' with no selection, all of them are unchecked.
    ''' </summary>
    Private Sub cboxAssociation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxAssociation.SelectionChanged
        ' Checks the radio button of the chosen association, the one btnSave_Click saves.
        For Each associationButton As RadioButton In wpAssociations.Children
            associationButton.IsChecked = Not IsNothing(cboxAssociation.SelectedItem) AndAlso associationButton.Content = cboxAssociation.SelectedItem.value
        Next
    End Sub

#End Region

#Region "Ribbonbutton"

    ''' <summary>
    ''' Rebinds the combo boxes to the shared lists, loads all silos, drops inactive ones and shows
    ''' the rest sorted by ID, so IDs 3, 1, 2 appear as 1, 2, 3. A failure in any of these steps is
    ''' logged with the sort message.
    ''' </summary>
    Public Overrides Sub TabReloaded()
        Try
            cboxGrainType.ItemsSource = BDETabManager.grainTypeList
            cboxAssociation.ItemsSource = BDETabManager.associationList
            Dim siloListFiltered = ObjectCreationManager.getObjectList(GetType(CustomerProgramming.TelsaNix.Silo), RootNameSpace, False, False, False).Cast(Of CustomerProgramming.TelsaNix.Silo).ToList().FindAll(Function(x) Not x.isInactive)
            ReSetOverview(siloListFiltered.Cast(Of BaseClassData).ToList())
            ' ReSetOverview has bound the unsorted list; it is read back here and replaced by a
            ' sorted copy.
            Dim sortedList = dgvOverView.Cast(Of CustomerProgramming.TelsaNix.Silo).ToList().OrderBy(Function(x) x.ID).Cast(Of BaseClassData).ToList()
            dgvOverView = New System.Collections.ObjectModel.ObservableCollection(Of BaseClassData)(sortedList)
            dgSilos.ItemsSource = dgvOverView
            dgSilos.SelectedIndex = 0
            ' Clears the inputs and calls siloButtonSelected with Nothing, which sets the grid's
            ' SelectedItem back to Nothing after row 0 was selected.
            toggleButtons()
            LogManager.logDebug("BDEIncoming tab reloaded", True, Nothing)
        Catch ex As Exception
            LogManager.logError(ex, "Failed to sort siloList", True, False)
        End Try
    End Sub

    Private Sub toggleButtons()

        'Clear input fields
        txtWeight.Text = ""
        txtWeighingNo.Text = ""

        'Uncheck toggleButtons
        siloButtonSelected(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Cancel and save ribbon buttons are forwarded to the form's own buttons, and other ribbon
    ''' types fall through. A sender with a non-empty Tag is then matched by Name, ignoring case,
    ''' against the silo-depleted button. The event is marked handled at the end whichever branch
    ''' ran.
    ''' </summary>
    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonDranoLor Then
                Dim currentButton = DirectCast(sender, RibbonButtonDranoLor)
                e.Handled = True
                Select Case currentButton.RibbonButtonType
                    Case ButtonTypeDranolor.btnCancel
                        pressButton(btnCancel)
                    Case ButtonTypeDranolor.btnSave
                        pressButton(btnSave)
                    Case Else
                        e.Handled = False
                End Select
            End If

            'unique buttons (no BaseTabcontent functionality)
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) AndAlso Not e.Handled Then
                Dim buttonName As String = sender.Name.ToString.ToUpper

                ' Depletion needs a selected silo; without one, only an info message is logged.
                If buttonName = "rbbtnBDEIncomingSiloDepleted".ToUpper Then
                    If IsNothing(selectedSilo) Then
                        LogManager.logInfo("Kein Silo ausgewählt.", True, False)
                    Else
                        selectedSilo.depleteSilo()
                    End If
                End If
            End If
            e.Handled = True
        Catch ex As Exception
            LogManager.logError(ex, "Failed to process Ribbonbutton event.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Keys with no mapped button type are ignored except Escape. The delete, previous, next and
    ''' new-object types are swallowed, and every other mapped type goes to the base handler.
    ''' </summary>
    Public Overrides Sub GlobalKeyPress(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        'Do nothing if keyList is empty
        If IsNothing(keysAndTooltips) OrElse keysAndTooltips.Count = 0 Then
            Exit Sub
        End If

        Dim keyPressed = findKeyType(e)
        Select Case keyPressed
            Case ButtonTypeDranolor.None
                'Use whitelist approach to rule out most of the keyboard input
                Select Case e.Key
                    Case Key.Escape
                        MyBase.GlobalKeyPress(sender, e)
                End Select
            Case ButtonTypeDranolor.btnDelete, ButtonTypeDranolor.btnOverviewLastObject, ButtonTypeDranolor.btnOverviewNextObject, ButtonTypeDranolor.btnOverviewNewObject
                Exit Sub
            Case Else
                MyBase.GlobalKeyPress(sender, e)
        End Select
    End Sub

#End Region

#Region "Form functions"

    ''' <summary>
    ''' Validation checks silo, grain type, numeric weight and weighing number in that order. The
    ''' first failure logs one message, and nothing is saved.
    ''' </summary>
    Private Sub btnSave_Click()

        Dim weighing As CustomerProgramming.TelsaNix.Weighing = Nothing
        Try
            'Input validation
            Dim invalid As Boolean = False
            If IsNothing(selectedSilo) Then
                LogManager.logInfo("Keine Silo ausgewählt.", True, False)
                invalid = True
            ElseIf IsNothing(cboxGrainType.SelectedItem) Then
                LogManager.logInfo("Keine Getreideart ausgewählt.", True, False)
                invalid = True
            ElseIf String.IsNullOrEmpty(txtWeight.Text) OrElse Not IsNumeric(txtWeight.Text) Then
                LogManager.logInfo("Kein Gewicht eingegeben.", True, False)
                invalid = True
            ElseIf String.IsNullOrEmpty(txtWeighingNo.Text) Then
                LogManager.logInfo("Kein Wiege-Nr. eingegeben.", True, False)
                invalid = True
            End If

            If invalid Then
                Exit Sub
            End If

            weighing = New CustomerProgramming.TelsaNix.Weighing()
            ' From here the weighing is in edit mode, which the exception handler checks before
            ' cancelling the edit.
            weighing.BeginEdit(weighing)

            'Internal fields
            weighing.siloID = selectedSilo.siloID
            weighing.grainType = cboxGrainType.SelectedItem
            ' The association comes from the checked radio button, matched by its Content;
            ' cboxAssociation checks the button of its association. If no button is checked,
            ' association stays unset.
            For Each associationButton As RadioButton In wpAssociations.Children
                If associationButton.IsChecked Then
                    weighing.association = BDETabManager.associationList.Find(Function(x) x.value = associationButton.Content)
                    Exit For
                End If
            Next
            'User-entered fields
            weighing.weight = Decimal.Parse(txtWeight.Text)
            weighing.weighingNo = txtWeighingNo.Text
            weighing.comment = txtComment.Text
            ' Optional quality values. Empty or non-numeric input, and a falling number that is
            ' not a whole number, leave the field unset, and no message is shown.
            Dim fallingNumber As Integer
            If Not String.IsNullOrEmpty(txtGlutenContent.Text) AndAlso IsNumeric(txtGlutenContent.Text) Then weighing.glutenContent = Decimal.Parse(txtGlutenContent.Text)
            If Not String.IsNullOrEmpty(txtProteinContent.Text) AndAlso IsNumeric(txtProteinContent.Text) Then weighing.proteinContent = Decimal.Parse(txtProteinContent.Text)
            If Not String.IsNullOrEmpty(txtMoistureContent.Text) AndAlso IsNumeric(txtMoistureContent.Text) Then weighing.moistureContent = Decimal.Parse(txtMoistureContent.Text)
            If Not String.IsNullOrEmpty(txtFallingNumber.Text) AndAlso Integer.TryParse(txtFallingNumber.Text, fallingNumber) Then weighing.fallingNumber = fallingNumber
            ' Tags of the checked seal boxes are joined with commas in panel order: boxes tagged A
            ' and C give "A,C". With none checked, seals is left unchanged.
            For Each sealElement In wpSeals.Children
                If TypeOf sealElement Is CheckBox AndAlso DirectCast(sealElement, CheckBox).IsChecked Then
                    If weighing.seals = "" Then
                        weighing.seals &= DirectCast(sealElement, CheckBox).Tag
                    Else
                        weighing.seals &= ("," & DirectCast(sealElement, CheckBox).Tag)
                    End If
                End If
            Next
            'Edit and save silo
            If Not weighing.silo.editMode Then
                weighing.silo.BeginNestedEdit(weighing, False, True, False)
                weighing.silo.grainType = weighing.grainType
                'Add the weight to the silo
                weighing.silo.weight += weighing.weight
            End If
            ' Save returns the new ID or Nothing. On success the selected silo's relations are
            ' cleared and the form is reset; on Nothing a message box is shown and the inputs are
            ' kept.
            Dim savedObjectId As Integer? = weighing.Save()
            If savedObjectId IsNot Nothing Then
                selectedSilo.clearRelations()
                LogManager.logInfo("Wiegung wurde mit ID " & weighing.ID & " gespeichert.", True, False)
                resetForm()
            Else
                LogManager.logInfoMessageBox("Speichern fehlgeschlagen.", "Info", True, True)
            End If
        Catch ex As Exception
            ' On an exception the weighing's edit is cancelled with the object that started it,
            ' and the form is reset.
            If Not IsNothing(weighing) AndAlso weighing.editMode Then
                weighing.CancelEdit(weighing.editedByObject)
            End If
            resetForm()
            LogManager.logError(ex, "Fehler beim Speichern, Daten wurden zurückgesetzt.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the association also unchecks every association radio button through its
    ''' SelectionChanged handler. toggleButtons deselects the silo, so selectedSilo is Nothing
    ''' afterwards.
    ''' </summary>
    Private Sub resetForm() 'Reset form to an empty "new weighing" form
        Me.baseObject = Nothing ' Reset baseObject
        txtComment.Text = ""
        txtWeighingNo.Text = ""
        txtWeight.Text = ""
        cboxGrainType.SelectedItem = Nothing
        cboxGrainType.IsEnabled = True
        cboxAssociation.SelectedItem = Nothing
        toggleButtons()
        txtGlutenContent.Text = ""
        txtProteinContent.Text = ""
        txtMoistureContent.Text = ""
        txtFallingNumber.Text = ""
    End Sub

#End Region

End Class
