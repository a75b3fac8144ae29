' Stand-in for the RBControl framework's logging: each entry goes to Trace and to messageLogged.
Imports System.Windows

''' <summary>
''' Each level writes one Trace line and raises messageLogged; the flag and source arguments are not
''' read.
''' </summary>
Public Class LogManager
    Public Shared Event messageLogged(message As String)

    Private Shared Sub log(level As String, message As String)
        Trace.WriteLine(level & ": " & message)
        RaiseEvent messageLogged(message)
    End Sub

    Public Shared Sub logDebug(message As String, toFile As Boolean, source As Object)
        log("Debug", message)
    End Sub

    Public Shared Sub logInfo(message As String, toFile As Boolean, showUser As Boolean)
        log("Info", message)
    End Sub

    Public Shared Sub logError(ex As Exception, message As String, toFile As Boolean, showUser As Boolean)
        log("Error", If(ex Is Nothing, message, message & " " & ex.Message))
    End Sub

    Public Shared Sub logInfoMessageBox(message As String, caption As String, toFile As Boolean, showUser As Boolean)
        log("Info", message)
        MessageBox.Show(message, caption)
    End Sub
End Class
