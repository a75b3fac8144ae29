' Records outgoing production on a tab: the user picks a flour article, which preselects the
' matching lot-number article and expiration date, then enters a produced amount and an extracted
' weight and saves. Reloading pulls both lists from BDETabManager, sorts the overview grid by
' article number and clears the form through resetForm, which also runs after every successful
' save. Saving edits the flour article, the lot-number article with a new tracking number, and one
' cross record per weighing number, then saves them all in one SaveObjects call. Any object still
' in edit mode afterwards has its edit cancelled.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports RBControl
Imports RBControl.Configs
Imports RBControl.CustomerProgramming.TelsaNix

Public Class UCTabBDEOutgoing
    Inherits L1OverViewTabContent

    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(FlourArticle)
        End Get
    End Property 

    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return TelsaNixConfig.RootNameSpace
        End Get
    End Property
    
    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            Return New List(Of Grid)
        End Get
    End Property

    ''' <summary>
    ''' Guards the first-load reset so it runs once per control instance, while later Loaded events
    ''' only reload data.
    ''' </summary>
    Private _isDataInitialized As Boolean = False

    ''' <summary>
    ''' Backing collection for dgOverview; it is replaced, not mutated, on each reload, so the
    ''' grid's ItemsSource must be reassigned whenever it changes.
    ''' </summary>
    Public Property dgvOverView As ObservableCollection(Of BaseClassData) = New ObservableCollection(Of BaseClassData)

    Private Sub UCTabBDE_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire for a tab that is not shown, so work is deferred until the control is
        ' visible; on the first visible load resetForm runs, and then again inside TabReloaded.
        If Me.IsVisible Then
            If Not _isDataInitialized Then
                ' Load Data 
                resetForm()

                _isDataInitialized = True
            End If

            ' Daten werden nachgeladen
            TabReloaded()
        End If
    End Sub


    Delegate Sub reSetOverviewDelegate(ByVal dgvOverView As List(Of BaseClassData))

    Public Sub ReSetOverview(objectList As List(Of BaseClassData))

        ' Callers may be on a worker thread; Dispatcher.Invoke re-enters this method synchronously
        ' on the UI thread, where the grid may be touched.
        If Not Me.Dispatcher.CheckAccess() Then

            ' This is a background thread; Access in UI thread
            Try
                Me.Dispatcher.Invoke(New reSetOverviewDelegate(AddressOf ReSetOverview), objectList)
            Catch e As ThreadInterruptedException
                'Catch any cancellations
            End Try

        Else

            ' The grid may not exist yet; in that case the list is dropped and dgvOverView keeps
            ' its previous contents.
            If Not IsNothing(Me.dgOverview) Then
                Me.dgvOverView = New ObservableCollection(Of BaseClassData)(objectList.AsEnumerable)
                Me.dgOverview.ItemsSource = Me.dgvOverView
                ' Clearing the selection stops a row from the old list staying selected against
                ' the new items.
                Me.dgOverview.SelectedItem = Nothing
            End If

        End If

    End Sub

    Protected Overrides Sub refreshContent()
        MyBase.refreshContent()

        resetForm()
    End Sub

    Public Overrides Sub ActualizeFilter()
        ' Hier sind keine Überschreibungen erforderlich

    End Sub 

    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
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
            ' Edit mode starts with keyboard focus on the lot-number article combo box.
            Return cboxLotNumberArticle
        End Get
    End Property

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Reloads the overview and both pickers from BDETabManager, then clears the form; any
    ''' exception, including a non-Article item failing the cast in the sort, is logged instead of
    ''' propagating.
    ''' </summary>
    Public Overrides Sub TabReloaded()
        Try
            Me.ReSetOverview(BDETabManager.lotNumberArticleList.Cast(Of BaseClassData)().ToList())

            '' sortierte Liste
            Dim tmpdgvOverView As List(Of BaseClassData) = dgvOverView.Cast(Of Article)().ToList().OrderBy(Function(x) x.articleNo).Cast(Of BaseClassData)().ToList()
            dgvOverView = New ObservableCollection(Of BaseClassData)(tmpdgvOverView)
            dgOverview.ItemsSource = dgvOverView

            dgFlourArticles.ItemsSource = BDETabManager.availableFlourArticleList
            cboxLotNumberArticle.ItemsSource = BDETabManager.lotNumberArticleList

            resetForm()
            LogManager.logDebug("BDEOutgoing tab reloaded", True, Nothing)
        Catch ex As Exception
            LogManager.logError(ex, "Failed to sort BDEOutgoing List", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Derives extracted weight from produced amount times the lot article's unit weight; for
    ''' example 10 units at weight 2.5 give 25 formatted with two decimals. If either value is zero
    ''' or negative, the produced amount text is copied unchanged.
    ''' </summary>
    Private Sub handleProducedAmountChanged()
        Try
            ' Non-numeric text or no selected lot article leaves the extracted weight as it is.
            If IsNumeric(txtProducedAmount.Text) AndAlso Not IsNothing(selectedLotNumberArticle) Then
                Dim producedAmount As Decimal = Decimal.Parse(txtProducedAmount.Text)

                If producedAmount > 0 AndAlso selectedLotNumberArticle.weight > 0 Then
                    txtExtractedWeight.Text = (producedAmount * selectedLotNumberArticle.weight).ToString("N2")
                Else
                    txtExtractedWeight.Text = txtProducedAmount.Text
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Fehler beim Berechnen der entnommenen Menge.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Ribbon buttons of type Cancel or Save are forwarded to the form's own buttons; any other
    ''' type falls through to a check by control name.
    ''' </summary>
    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonWiWaMed Then
                Dim buttonSender As RibbonButtonWiWaMed = CType(sender, RibbonButtonWiWaMed)
                e.Handled = True

                Select Case buttonSender.RibbonButtonType

                    Case ButtonTypeWiwamed.Cancel
                        pressButton(btnCancel)

                    Case ButtonTypeWiwamed.Save
                        pressButton(btnSave)

                    Case Else
                        ' Un-handling here lets the name-based branch below see the event.
                        e.Handled = False

                End Select
            End If

            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) AndAlso Not e.Handled Then

                ' Names are compared upper-cased, so the match ignores case.
                Select Case sender.Name.ToString.ToUpper
                    ' individuelle Behandlung
                    Case "rbbtnBDEOutgoingFlourArticleDepleted".ToUpper
                        If IsNothing(dgFlourArticles.SelectedItem) Then
                            LogManager.logInfo("Kein Mehl-Artikel ausgewählt.", True, False)
                        Else
                            DirectCast(dgFlourArticles.SelectedItem, FlourArticle).depleteArticle()
                        End If

                End Select
            End If

            ' The event is marked handled whatever path ran, so it does not bubble further.
            e.Handled = True

        Catch ex As Exception
            LogManager.logError(ex, "Failed to process Ribbonbutton event.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the key to a button type through findKeyType; without a loaded shortcut list nothing is
    ''' processed.
    ''' </summary>
    Public Overrides Sub GlobalKeyPress(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Wenn die ShortcutListe noch nicht geladen wurde, dann leave Sub
        If IsNothing(L0BasicTabContent.keysAndTooltips) OrElse L0BasicTabContent.keysAndTooltips.Count = 0 Then
            Return
        End If

        Dim keyFunction = findKeyType(e)

        Select Case keyFunction
            Case ButtonTypeWiwamed.None
                ' With no mapped function, only Escape is passed to the base handler.
                Select Case e.Key
                    Case Key.Escape
                        MyBase.GlobalKeyPress(sender, e)
                End Select

            ' Edit, Delete, Next and Prior shortcuts are swallowed on this tab; every other mapped
            ' function goes to the base handler.
            Case ButtonTypeWiwamed.Edit

            Case ButtonTypeWiwamed.Delete, ButtonTypeWiwamed.Next, ButtonTypeWiwamed.Prior

            Case Else
                MyBase.GlobalKeyPress(sender, e)
        End Select
    End Sub

    Private ReadOnly Property selectedFlourArticle As FlourArticle
        Get
            ' The selected grid item is converted implicitly to FlourArticle; null passes through
            ' as Nothing.
            Return dgFlourArticles.SelectedItem
        End Get
    End Property

    Private ReadOnly Property selectedLotNumberArticle As Article
        Get
            Return cboxLotNumberArticle.SelectedItem
        End Get
    End Property


    ''' <summary>
    ''' Validates in order: flour article, its weighing numbers, lot article, lot-number flag,
    ''' produced amount, extracted weight, expiration date; the first failure logs a message and
    ''' returns before any edit begins.
    ''' </summary>
    Private Sub btnSave_Click()
        Dim saveObjectList As New List(Of BaseClassData)

        Try
            If IsNothing(selectedFlourArticle) Then
                LogManager.logInfo("Kein Mehlartikel ausgewählt.", True, False)
                Return
            End If

            If String.IsNullOrEmpty(selectedFlourArticle.weighingNos) Then
                LogManager.logInfo("Bei diesem Mehlartikel sind keine Wiegenummern vorhanden.", True, False)
                Return
            End If

            If IsNothing(selectedLotNumberArticle) Then
                LogManager.logInfo("Keinen Chargen-Artikel ausgewählt.", True, False)
                Return
            End If

            If Not selectedLotNumberArticle.isLotNumberArticle Then
                LogManager.logInfo(selectedLotNumberArticle.translatedDocumentName & " ist kein Chargen-Artikel.", True, False)
                Return
            End If

            If String.IsNullOrEmpty(txtProducedAmount.Text) OrElse Not IsNumeric(txtProducedAmount.Text) Then
                LogManager.logInfo("Produzierte Menge nicht angegeben oder nicht numerisch.", True, False)
                Return
            End If

            If String.IsNullOrEmpty(txtExtractedWeight.Text) OrElse Not IsNumeric(txtExtractedWeight.Text) Then
                LogManager.logInfo("Entnommene Menge nicht angegeben oder nicht numerisch.", True, False)
                Return
            End If

            If IsNothing(dpExpirationDate.SelectedDate) Then
                LogManager.logInfo("Kein Mindesthaltbarkeitsdatum angegeben.", True, False)
                Return
            End If

            Dim tmpFlourArticle As FlourArticle = selectedFlourArticle
            Dim tmpLotNumberArticle As Article = selectedLotNumberArticle

            ' Prüfsumme
            Dim flourWeight As Decimal = Decimal.Parse(txtExtractedWeight.Text)
            Dim produceAmount As Decimal = Decimal.Parse(txtProducedAmount.Text)

            tmpFlourArticle.BeginEdit(tmpFlourArticle)

            ' Gewicht des Mehlartikels reduzieren
            tmpFlourArticle.weight -= flourWeight

            tmpLotNumberArticle.BeginEdit(selectedFlourArticle)

            ' Tracking-Nummer für den Chargenartikel erzeugen
            tmpLotNumberArticle.newArticleTrackingNumber.BeginNestedEdit(selectedFlourArticle, False, True, False)
            tmpLotNumberArticle.newArticleTrackingNumber.amount = produceAmount
            ' The tracking number is today's date as day, month and four-digit year, an
            ' underscore, then the flour article's weighingNos text.
            tmpLotNumberArticle.newArticleTrackingNumber.trackingNumber = Date.Now.ToString("ddMMyyyy") & "_" & tmpFlourArticle.weighingNos

            If Not IsNothing(dpExpirationDate.SelectedDate) Then tmpLotNumberArticle.newArticleTrackingNumber.expirationDate = dpExpirationDate.SelectedDate

            ' Bestand um die produzierte Menge erhöhen
            tmpLotNumberArticle.stock += produceAmount

            ' Bestandsveränderungstyp beim Artikel vermerken
            If Not IsNothing(tmpLotNumberArticle.stockRotation) Then tmpLotNumberArticle.stockRotation.rotationType = ObjectType.getStockRotationType(ObjectType.StockRotationTypes.IncomingIntoProduction)

            ' Speichern
            saveObjectList.Add(tmpFlourArticle)
            saveObjectList.Add(tmpLotNumberArticle)

            ' Wiegungs-Artikel für alle Wiege-Nr. des Mehlartikels erzeugen
            For Each tmpWeighingNo In tmpFlourArticle.weighingNoList
                ' Single quotes are doubled so a weighing number containing one stays inside the
                ' filter's string literal.
                Dim weighingList As List(Of Weighing) = ObjectCreationManager.getListByFilter("WeighingNo = '" & Replace(tmpWeighingNo, "'", "''") & "'", GetType(Weighing), RootNameSpace).Cast(Of Weighing)().ToList()

                ' Each weighing number must match exactly one Weighing record; zero or several
                ' throw, which skips saveCurrentTrackingNumber and SaveObjects and goes to the
                ' error handler.
                If weighingList.Count = 1 Then
                    ' Kreuztabelle anlegen
                    Dim weighingArticleLotNumberCross As New WeighingArticleLotNumber()
                    weighingArticleLotNumberCross.BeginNestedEdit(tmpFlourArticle, False, True, False)

                    weighingArticleLotNumberCross.weighing = weighingList.First()
                    weighingArticleLotNumberCross.articleLotNumber = tmpLotNumberArticle.newArticleTrackingNumber

                    ' Kreuztabelle speichern
                    saveObjectList.Add(weighingArticleLotNumberCross)
                ElseIf weighingList.Count = 0 Then
                    Throw New Exception("Kein Datensatz zu Wiege-Nr. " & tmpWeighingNo & " gefunden.")
                Else
                    Throw New Exception("Mehr als ein Datensatz zu Wiege-Nr. " & tmpWeighingNo & " gefunden.")
                End If
            Next

            ' Runs only after every weighing number has resolved, before the combined save.
            tmpLotNumberArticle.saveCurrentTrackingNumber()

            If BaseClassData.SaveObjects(saveObjectList, False) Then
                LogManager.logInfo("Daten wurden gespeichert.", True, False)
                ' On success the form is cleared and both lists are reloaded so the grids show the
                ' new weight and stock.
                resetForm()
                TabReloaded()
            Else
                LogManager.logInfoMessageBox("Speichern fehlgeschlagen.", "Info", True, True)
            End If

        Catch exEdit As Exception
            LogManager.logError(exEdit, "Fehler beim Speichern aufgetreten.", True, False)
            LogManager.logInfoMessageBox("Fehler beim Speichern aufgetreten.", "Info", True, True)
        Finally
            ' Any object still in edit mode has its edit cancelled, so the weight, stock and
            ' tracking number changes made above are not left pending after a failed or aborted
            ' save.
            For Each tmpObj In saveObjectList
                If tmpObj.editMode Then tmpObj.CancelEdit(tmpObj)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Clears both selections and text fields and sets the default expiration of twelve months from
    ''' today; baseObject is set to Nothing as well.
    ''' </summary>
    Private Sub resetForm()
        baseObject = Nothing
        dgFlourArticles.SelectedItem = Nothing

        cboxLotNumberArticle.SelectedItem = Nothing
        dpExpirationDate.SelectedDate = Date.Today.AddMonths(12)

        txtExtractedWeight.Text = ""
        txtProducedAmount.Text = ""

    End Sub

    Private Sub dgFlourArticles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgFlourArticles.SelectionChanged
        If Not IsNothing(dgFlourArticles.SelectedItem) AndAlso Not IsNothing(cboxLotNumberArticle) Then
            ' Picks the first lot article whose description starts with the flour article's
            ' description; when none matches, Find returns Nothing and the combo box is cleared.
            Dim lotArticle As Article = BDETabManager.lotNumberArticleList.Find(Function(x) x.description.StartsWith(CType(dgFlourArticles.SelectedItem, FlourArticle).description))
            cboxLotNumberArticle.SelectedItem = lotArticle
            ' Focus moves to the produced amount so entry can continue straight away.
            txtProducedAmount.Focus()
        End If
    End Sub

    Private Sub cboxLotNumberArticle_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxLotNumberArticle.SelectionChanged
        If Not IsNothing(cboxLotNumberArticle.SelectedItem) AndAlso Not IsNothing(selectedLotNumberArticle) Then

            ' The expiration default depends on case-sensitive description text: "Vollkorn" or
            ' "Schrot" give six months, "Flocken" four, anything else twelve. A description
            ' holding both "Schrot" and "Flocken" gets six, because the first test wins.
            If selectedLotNumberArticle.description.Contains("Vollkorn") OrElse selectedLotNumberArticle.description.Contains("Schrot") Then
                dpExpirationDate.SelectedDate = Date.Today.AddMonths(6)
            ElseIf selectedLotNumberArticle.description.Contains("Flocken") Then
                dpExpirationDate.SelectedDate = Date.Today.AddMonths(4)
            Else
                dpExpirationDate.SelectedDate = Date.Today.AddMonths(12)
            End If

        End If
    End Sub

    Private Sub txtArticleID_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtArticleID.TextChanged
        ' Empty text is ignored, so clearing the field neither logs nor changes the selection.
        If Not String.IsNullOrEmpty(txtArticleID.Text) Then
            ' Text that is no Integer, e.g. "abc" or "99999999999", finds no article.
            Dim articleID As Integer
            ' The article is read straight from the database with ReadCommitted isolation rather
            ' than taken from the cached list.
            Dim lotArticle As Article = If(Integer.TryParse(txtArticleID.Text, articleID), ObjectCreationManager.getObjectByID(articleID, GetType(Article), TelsaNixConfig.RootNameSpace, ObjectCreationManager.LoadSource.Database, IsolationLevel.ReadCommitted), Nothing)
            If IsNothing(lotArticle) Then
                LogManager.logError(Nothing, "Artikel mit ID " & txtArticleID.Text & " nicht gefunden.", True, False)
                Return
            End If

            ' Articles without the lot-number flag are rejected with a logged message, and the
            ' current selection is kept.
            If lotArticle.isLotNumberArticle = False Then
                LogManager.logError(Nothing, lotArticle.translatedDocumentName & " - " & lotArticle.description & " ist kein Chargenartikel.", True, False)
                Return
            End If

            cboxLotNumberArticle.SelectedItem = lotArticle
        End If
    End Sub

End Class
