''' <summary>
''' Carries a save status and a message, such as a file name or error text, to export listeners.
''' </summary>
Public Class ExportFactoryEventArgs
    Inherits EventArgs
#Region "Data"
    Public Message As String = String.Empty
    Public Status As saveStatus = saveStatus.none
#End Region

    Public Sub New(ByVal status As saveStatus, ByVal message As String)
        Me.Message = message
        Me.Status = status
    End Sub
End Class
