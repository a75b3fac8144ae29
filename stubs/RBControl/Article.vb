' Stand-in for the RBControl framework's articles, with their stock rotations and tracking (lot) numbers.
Public Class Article
    Inherits BaseClassData

    Public Property articleNo As String
    Public Property description As String
    ''' <summary>The flour one produced unit takes.</summary>
    Public Property weight As Decimal
    Public Property stock As Decimal
    Public Property isLotNumberArticle As Boolean

    Private _stockRotation As StockRotation
    Private _trackingNumber As ArticleTrackingNumber

    ''' <summary>While an edit changes stock, the stock rotation saved with the article; Nothing otherwise.</summary>
    Public ReadOnly Property stockRotation As StockRotation
        Get
            If Not editMode OrElse stock = CDec(editValues("stock")) Then Return Nothing
            If _stockRotation Is Nothing OrElse _stockRotation.ID.HasValue Then _stockRotation = New StockRotation With {.article = Me}
            _stockRotation.amount = stock - CDec(editValues("stock"))
            Return _stockRotation
        End Get
    End Property

    ''' <summary>The article's next tracking number, made on first use.</summary>
    Public ReadOnly Property newArticleTrackingNumber As ArticleTrackingNumber
        Get
            If _trackingNumber Is Nothing Then _trackingNumber = New ArticleTrackingNumber With {.article = Me}
            Return _trackingNumber
        End Get
    End Property

    ''' <summary>The current tracking number is written by the save that follows; the next one is new.</summary>
    Public Sub saveCurrentTrackingNumber()
        nestedObjects.Add(newArticleTrackingNumber)
        _trackingNumber = Nothing
    End Sub

    Protected Overrides Function savedWith() As List(Of BaseClassData)
        Dim objects = MyBase.savedWith().ToList()
        Dim rotation = stockRotation
        If rotation IsNot Nothing Then objects.Add(rotation)
        Return objects
    End Function
End Class

Public Class StockRotation
    Inherits BaseClassData

    Public Property article As Article
    ''' <summary>The amount the stock changed by.</summary>
    Public Property amount As Decimal
    Public Property rotationType As ObjectType
End Class

Public Class ArticleTrackingNumber
    Inherits BaseClassData

    Public Property article As Article
    Public Property amount As Decimal
    Public Property trackingNumber As String
    Public Property expirationDate As Date?
End Class
