Namespace Global.RBControl.Configs
    Public Class TelsaNixConfig
        ''' <summary>
        ''' Passed as rootNameSpace by the business classes' store lookups.
        ''' </summary>
        Public Const RootNameSpace As String = "RBControl.CustomerProgramming.TelsaNix"
    End Class
End Namespace
