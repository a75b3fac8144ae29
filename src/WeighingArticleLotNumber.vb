Namespace Global.RBControl.CustomerProgramming.TelsaNix
    ''' <summary>Links a weighing to the lot (tracking) number of the article made from its grain.</summary>
    Public Class WeighingArticleLotNumber
        Inherits BaseClassData

        Public Property weighing As Weighing
        Public Property articleLotNumber As ArticleTrackingNumber
    End Class
End Namespace
