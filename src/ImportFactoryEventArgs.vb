''' <summary>
''' Carries import event data, built either from a status and a message (importers pass the file
''' name or an error text) or from a file name and a path; neither constructor sets Groupid.
''' </summary>
Public Class ImportFactoryEventArgs
    Inherits EventArgs
    Public Message As String = String.Empty
    Public Status As loadStatus = loadStatus.none
    Public Filename As String
    Public Path As String
    Public Groupid As String

    Public Sub New(ByVal status As loadStatus, ByVal message As String)
        Me.Message = message
        Me.Status = status
    End Sub

    Public Sub New(ByVal filename As String, ByVal path As String)
        Me.Filename = filename
        Me.Path = path
    End Sub
End Class
