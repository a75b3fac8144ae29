Imports RBControl.Configs

Namespace Global.RBControl.CustomerProgramming.TelsaNix
    Public Class Silo
        Inherits BaseClassData

        Public Property weight As Decimal
        Public Property grainType As ObjectType
        Public Property isInactive As Boolean

        Private _associationList As List(Of ObjectType)

        ''' <summary>The silo's ID, which links a weighing to it.</summary>
        Public ReadOnly Property siloID As Integer?
            Get
                Return ID
            End Get
        End Property

        Private Function weighingsInSilo() As List(Of Weighing)
            Return ObjectCreationManager.getListByFilter("siloID = @p0 AND siloDepleted = @p1", GetType(Weighing), TelsaNixConfig.RootNameSpace, ID, False).Cast(Of Weighing)().ToList()
        End Function

        ''' <summary>The distinct associations of the weighings in the silo now, loaded on first use
        ''' and kept until clearRelations.</summary>
        Public ReadOnly Property associationList As List(Of ObjectType)
            Get
                If _associationList Is Nothing Then _associationList = weighingsInSilo().Select(Function(w) w.association).Where(Function(a) a IsNot Nothing).Distinct().ToList()
                Return _associationList
            End Get
        End Property

        Public Sub clearRelations()
            _associationList = Nothing
        End Sub

        ''' <summary>Empties the silo: weight 0, no grain type, its weighings no longer in it. Saved at once.</summary>
        Public Sub depleteSilo()
            BeginEdit(Me)
            weight = 0
            grainType = Nothing
            For Each weighing In weighingsInSilo()
                weighing.BeginNestedEdit(Me, False, True, False)
                weighing.siloDepleted = True
            Next
            Save()
            clearRelations()
        End Sub
    End Class
End Namespace
