Imports RBControl.Configs

Namespace Global.RBControl.CustomerProgramming.TelsaNix
    Public Class Weighing
        Inherits BaseClassData

        Public Property siloID As Integer?
        Public Property grainType As ObjectType
        Public Property association As ObjectType
        Public Property weight As Decimal
        Public Property weighingNo As String
        Public Property comment As String
        Public Property glutenContent As Decimal?
        Public Property proteinContent As Decimal?
        Public Property moistureContent As Decimal?
        Public Property fallingNumber As Integer?
        ''' <summary>The checked seals' tags, comma-separated.</summary>
        Public Property seals As String
        ''' <summary>The silo was emptied after this weighing, so it no longer counts as in it.</summary>
        Public Property siloDepleted As Boolean

        ''' <summary>The silo of siloID, the same instance the tab holds.</summary>
        Public ReadOnly Property silo As Silo
            Get
                Return ObjectCreationManager.getObjectByID(siloID, GetType(Silo), TelsaNixConfig.RootNameSpace, ObjectCreationManager.LoadSource.Default, IsolationLevel.ReadCommitted)
            End Get
        End Property
    End Class
End Namespace
