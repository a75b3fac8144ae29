Imports RBControl.Configs

Namespace Global.RBControl.CustomerProgramming.TelsaNix
    ''' <summary>The lists the BDE tabs offer, read fresh on each call.</summary>
    Public Class BDETabManager
        Private Shared Function objectTypes(category As String) As List(Of ObjectType)
            Return ObjectCreationManager.getListByFilter("category = @p0", GetType(ObjectType), TelsaNixConfig.RootNameSpace, category).Cast(Of ObjectType)().ToList()
        End Function

        ''' <summary>
        ''' These lookup values are the ones a weighing's association is chosen from. The tests pick
        ''' an entry by its value.
        ''' </summary>
        Public Shared ReadOnly Property associationList As List(Of ObjectType)
            Get
                Return objectTypes("Association")
            End Get
        End Property

        Public Shared ReadOnly Property grainTypeList As List(Of ObjectType)
            Get
                Return objectTypes("GrainType")
            End Get
        End Property

        Public Shared ReadOnly Property lotNumberArticleList As List(Of Article)
            Get
                ' Only articles whose isLotNumberArticle flag is True are listed. The outgoing
                ' tests pick the lot article from this list by using the flour's description as a
                ' prefix.
                Return ObjectCreationManager.getListByFilter("isLotNumberArticle = @p0", GetType(Article), TelsaNixConfig.RootNameSpace, True).Cast(Of Article)().ToList()
            End Get
        End Property

        ''' <summary>The flour articles with weight left.</summary>
        Public Shared ReadOnly Property availableFlourArticleList As List(Of FlourArticle)
            Get
                ' The test is strictly greater than 0. A flour article that depleteArticle has set
                ' to weight 0 drops out of this list.
                Return ObjectCreationManager.getListByFilter("weight > @p0", GetType(FlourArticle), TelsaNixConfig.RootNameSpace, 0).Cast(Of FlourArticle)().ToList()
            End Get
        End Property
    End Class
End Namespace
