Imports System.Data
Imports RBControl
Imports RBControl.Configs
Imports RBControl.CustomerProgramming.TelsaNix
Imports Xunit

''' <summary>The rules of the BDE tabs, through the business classes as the tabs use them, each test
''' on a new database made from TelsaNix.sql.</summary>
Public Class BDETests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every Fact gets its own file seeded from the
    ''' script.
    ''' </summary>
    Private ReadOnly dataFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")

    Public Sub New()
        ' The file does not exist yet, so openDataFile builds it from the script. The relative
        ' path is resolved against the test's working directory.
        ObjectCreationManager.openDataFile(dataFile, "TelsaNix.sql")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections can keep the file open. Clearing the pools first lets Delete succeed.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        IO.File.Delete(dataFile)
    End Sub

    ''' <summary>Forgets every loaded instance, so what follows is read from the file.</summary>
    Private Sub reopen()
        ' The file already exists, so the empty script path is never read. Only the cache of
        ' loaded instances is dropped.
        ObjectCreationManager.openDataFile(dataFile, "")
    End Sub

    Private Function load(Of T As BaseClassData)(id As Integer) As T
        Return ObjectCreationManager.getObjectByID(id, GetType(T), TelsaNixConfig.RootNameSpace, ObjectCreationManager.LoadSource.Default, IsolationLevel.ReadCommitted)
    End Function

    Private Function weighingsNumbered(weighingNo As String) As List(Of Weighing)
        ' Single quotes are doubled so the number stays one SQL string literal.
        Return ObjectCreationManager.getListByFilter("WeighingNo = '" & Replace(weighingNo, "'", "''") & "'", GetType(Weighing), TelsaNixConfig.RootNameSpace).Cast(Of Weighing)().ToList()
    End Function

    ''' <summary>A weighing into the silo as UCTabBDEIncoming.btnSave_Click makes it, not yet saved.</summary>
    Private Function newWeighing(silo As Silo, grainType As String, weight As Decimal, weighingNo As String) As Weighing
        Dim weighing As New Weighing()
        ' The weighing edits itself. That makes it the parent of the silo's nested edit below, and
        ' its Save or CancelEdit also covers the silo.
        weighing.BeginEdit(weighing)
        weighing.siloID = silo.siloID
        weighing.grainType = BDETabManager.grainTypeList.Find(Function(x) x.value = grainType)
        weighing.association = BDETabManager.associationList.Find(Function(x) x.value = "Bioland")
        weighing.weight = weight
        weighing.weighingNo = weighingNo
        ' weighing.silo hands back the cached instance the caller holds, so this edit and the
        ' changes below land on that same object.
        weighing.silo.BeginNestedEdit(weighing, False, True, False)
        weighing.silo.grainType = weighing.grainType
        ' For example, silo 4 reads 500 after one weighing of 500, so it started at 0.
        weighing.silo.weight += weighing.weight
        Return weighing
    End Function

    <Fact>
    Public Sub WeighingIsSavedWithItsSilo()
        Dim silo = load(Of Silo)(4)
        Dim weighing = newWeighing(silo, "Roggen", 500, "W-2001")
        ' This is the instance sharing that lets the nested edit change the test's own silo.
        Assert.Same(silo, weighing.silo)

        Assert.NotNull(weighing.Save())
        ' A successful save ends the edit of every object it wrote, including the nested silo.
        Assert.False(silo.editMode)
        ' Any cached list is dropped, so the read below queries the store and sees the new
        ' weighing.
        silo.clearRelations()
        Assert.Equal({"Bioland"}, silo.associationList.Select(Function(x) x.value))

        ' From here on the asserts read rows from the file, not the objects the test changed.
        reopen()
        silo = load(Of Silo)(4)
        Assert.Equal(500D, silo.weight)
        Assert.Equal("Roggen", silo.grainType.value)
        Assert.Equal(silo.ID, weighingsNumbered("W-2001").Single().siloID)
    End Sub

    <Fact>
    Public Sub FailedOrCancelledWeighingLeavesTheSiloAsItWas()
        Dim silo = load(Of Silo)(1)
        ' The test expects the write of a weighing without a number to fail. The failure rolls
        ' back the transaction and cancels the weighing's edit together with the silo's.
        Dim failed = newWeighing(silo, "Roggen", 500, Nothing)
        Assert.Null(failed.Save())
        ' The ID goes back to Nothing because SaveObjects restores the IDs it recorded before
        ' writing.
        Assert.Null(failed.ID)
        Assert.False(silo.editMode)
        Assert.Equal(12000D, silo.weight)

        Dim cancelled = newWeighing(silo, "Roggen", 500, "W-2002")
        ' editedByObject is the weighing itself, as set by BeginEdit in newWeighing. The cancel
        ' cascades to the silo, putting back its weight and grain type.
        cancelled.CancelEdit(cancelled.editedByObject)
        Assert.False(silo.editMode)
        Assert.Equal(12000D, silo.weight)
        ' Weizen is silo 1's grain type from before newWeighing set Roggen.
        Assert.Equal("Weizen", silo.grainType.value)

        reopen()
        Assert.Equal(12000D, load(Of Silo)(1).weight)
        Assert.Empty(weighingsNumbered("W-2002"))
    End Sub

    <Fact>
    Public Sub SiloAssociationsComeFromItsWeighingsUntilDepleted()
        Dim silo = load(Of Silo)(1)
        ' Distinct compares references and merges repeats because the store gives one instance per
        ' row. The query has no ORDER BY, so the values are sorted before comparing.
        Assert.Equal({"Bioland", "Demeter"}, silo.associationList.Select(Function(x) x.value).OrderBy(Function(x) x))
        Assert.Equal({"Demeter"}, load(Of Silo)(2).associationList.Select(Function(x) x.value))

        ' This flags the silo's weighings as depleted and clears the cached list, so the next read
        ' finds no weighings.
        silo.depleteSilo()
        Assert.Empty(silo.associationList)

        reopen()
        silo = load(Of Silo)(1)
        Assert.Equal(0D, silo.weight)
        Assert.Null(silo.grainType)
        Assert.Empty(silo.associationList)
        ' Depleting only flags the weighing; its row stays.
        Assert.Single(weighingsNumbered("W-1001"))
    End Sub

    <Fact>
    Public Sub DepletedFlourArticleIsNoLongerAvailable()
        load(Of FlourArticle)(1).depleteArticle()
        reopen()
        Assert.Equal(0D, load(Of FlourArticle)(1).weight)
        ' Weight 0 fails the list's weight > 0 filter.
        Assert.DoesNotContain(BDETabManager.availableFlourArticleList, Function(x) x.ID = 1)
    End Sub

    ''' <summary>The steps of UCTabBDEOutgoing.btnSave_Click, with its Finally.</summary>
    Private Function produce(flour As FlourArticle, lot As Article, amount As Decimal) As Boolean
        ' Declared before Try so that Finally can reach every object gathered before a throw.
        Dim saveObjectList As New List(Of BaseClassData)
        Try
            flour.BeginEdit(flour)
            ' Flour drops by amount times the flour that one unit of the lot article takes.
            flour.weight -= amount * lot.weight
            ' The lot is edited but not nested under the flour, so it is saved through
            ' saveObjectList.
            lot.BeginEdit(flour)
            ' newArticleTrackingNumber returns one instance until saveCurrentTrackingNumber.
            ' Nesting it under the flour makes the flour's write save it. The lot lists it too,
            ' but write skips objects already written.
            lot.newArticleTrackingNumber.BeginNestedEdit(flour, False, True, False)
            lot.newArticleTrackingNumber.amount = amount
            ' This gives, for example, "<ddMMyyyy>_W-1001, W-1002", with the raw weighingNos text
            ' kept as it is.
            lot.newArticleTrackingNumber.trackingNumber = Date.Now.ToString("ddMMyyyy") & "_" & flour.weighingNos
            lot.newArticleTrackingNumber.expirationDate = Date.Today.AddMonths(12)
            lot.stock += amount
            ' With stock now changed, stockRotation returns a rotation carrying the difference,
            ' 100 on the first run (0 to 100). The lot's savedWith writes it.
            lot.stockRotation.rotationType = ObjectType.getStockRotationType(ObjectType.StockRotationTypes.IncomingIntoProduction)
            saveObjectList.Add(flour)
            saveObjectList.Add(lot)
            ' weighingNoList trims the entries and drops empty ones, so "W-1001, W-1002" gives two
            ' lookups.
            For Each weighingNo In flour.weighingNoList
                Dim weighings = weighingsNumbered(weighingNo)
                ' Exactly one match is required. None or several abort the run before anything is
                ' written.
                If weighings.Count <> 1 Then Throw New Exception("Kein Datensatz zu Wiege-Nr. " & weighingNo & " gefunden.")
                Dim cross As New WeighingArticleLotNumber()
                cross.BeginNestedEdit(flour, False, True, False)
                cross.weighing = weighings.First()
                cross.articleLotNumber = lot.newArticleTrackingNumber
                saveObjectList.Add(cross)
            Next
            ' The tracking number is queued with the lot and then forgotten, so the second run
            ' writes a second tracking number.
            lot.saveCurrentTrackingNumber()
            Return BaseClassData.SaveObjects(saveObjectList, False)
        Catch ex As Exception
            ' Any exception, including the check for an unknown weighing number, becomes False.
            Return False
        Finally
            ' After a successful save these objects have already left edit mode. Only an aborted
            ' run is cancelled here, which puts back the flour weight, the lot stock and the
            ' nested objects.
            For Each obj In saveObjectList
                If obj.editMode Then obj.CancelEdit(obj)
            Next
        End Try
    End Function

    Private Function rows(Of T As BaseClassData)() As List(Of T)
        ' Reads every row of T's table, unfiltered.
        Return ObjectCreationManager.getObjectList(GetType(T), TelsaNixConfig.RootNameSpace, False, False, False).Cast(Of T)().ToList()
    End Function

    <Fact>
    Public Sub OutgoingSaveBooksFlourIntoTheLotArticle()
        Dim flour = load(Of FlourArticle)(1)
        Dim lot = BDETabManager.lotNumberArticleList.Find(Function(x) x.description.StartsWith(flour.description))
        Assert.Equal("Weizenmehl 550 1 kg", lot.description)
        Assert.True(produce(flour, lot, 100))
        Assert.True(produce(flour, lot, 50))

        reopen()
        Assert.Equal(3850D, load(Of FlourArticle)(1).weight)
        ' 150 = 100 + 50 from the two runs, starting from stock 0.
        Assert.Equal(150D, load(Of Article)(1).stock)
        Dim trackingNumbers = rows(Of ArticleTrackingNumber)()
        Assert.Equal({100D, 50D}, trackingNumbers.Select(Function(x) x.amount))
        Assert.All(trackingNumbers, Sub(x) Assert.Equal(Date.Now.ToString("ddMMyyyy") & "_W-1001, W-1002", x.trackingNumber))
        ' The first row returned is expected to be the first run's rotation, 0 to 100.
        Dim rotation = rows(Of StockRotation)().First()
        Assert.Equal(100D, rotation.amount)
        Assert.Equal("IncomingIntoProduction", rotation.rotationType.value)
        Dim crosses = rows(Of WeighingArticleLotNumber)()
        ' Two runs times two weighing numbers give four cross rows.
        Assert.Equal({"W-1001", "W-1002", "W-1001", "W-1002"}, crosses.Select(Function(x) x.weighing.weighingNo))
        ' Each run links its rows to its own tracking number.
        Assert.Equal(2, crosses.Select(Function(x) x.articleLotNumber).Distinct().Count())
    End Sub

    <Fact>
    Public Sub OutgoingCancelAfterUnknownWeighingNumberWritesNothing()
        Dim flour = load(Of FlourArticle)(4)
        Dim lot = load(Of Article)(2)
        ' The test's name says this flour article names a weighing number with no row, so produce
        ' throws at the check.
        Assert.False(produce(flour, lot, 10))
        ' Finally's CancelEdit has already put back the in-memory weight and stock.
        Assert.Equal(0D, flour.weight)
        Assert.Equal(0D, lot.stock)
        Assert.False(lot.editMode)

        reopen()
        Assert.Equal(0D, load(Of FlourArticle)(4).weight)
        Assert.Equal(0D, load(Of Article)(2).stock)
        Assert.Empty(rows(Of ArticleTrackingNumber)())
        ' The save never ran, so no rotation row exists.
        Assert.Empty(rows(Of StockRotation)())
    End Sub
End Class
