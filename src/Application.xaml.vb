Imports System.IO
Imports System.Windows
Imports RBControl

''' <summary>The start: does the part of the RBControl main window that hosts the BDE tabs.</summary>
Class Application
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ObjectCreationManager.openDataFile(Path.Combine(AppContext.BaseDirectory, FindResource("dataFile")), Path.Combine(AppContext.BaseDirectory, "TelsaNix.sql"))
    End Sub
End Class
