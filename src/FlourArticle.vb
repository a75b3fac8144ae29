Namespace Global.RBControl.CustomerProgramming.TelsaNix
    Public Class FlourArticle
        Inherits BaseClassData

        Public Property description As String
        Public Property weight As Decimal
        ''' <summary>The weighing numbers of the grain the flour was milled from, comma-separated.</summary>
        Public Property weighingNos As String

        Public ReadOnly Property weighingNoList As List(Of String)
            Get
                Return If(weighingNos, "").Split(","c).Select(Function(no) no.Trim()).Where(Function(no) no <> "").ToList()
            End Get
        End Property

        ''' <summary>The flour is used up: weight 0, saved at once.</summary>
        Public Sub depleteArticle()
            BeginEdit(Me)
            weight = 0
            Save()
        End Sub
    End Class
End Namespace
