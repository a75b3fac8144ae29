' Stand-in for the RBControl framework's lookup values: grain types, associations, stock rotation types.
Public Class ObjectType
    Inherits BaseClassData

    Public Enum StockRotationTypes
        IncomingIntoProduction
    End Enum

    Public Property category As String
    Public Property value As String

    ''' <summary>The stock rotation type whose value is the member's name.</summary>
    Public Shared Function getStockRotationType(rotationType As StockRotationTypes) As ObjectType
        Return ObjectCreationManager.getListByFilter("category = @p0 AND value = @p1", GetType(ObjectType), "", "StockRotationType", rotationType.ToString()).FirstOrDefault()
    End Function
End Class
