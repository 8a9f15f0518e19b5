''' <summary>
''' Declares two callback signatures; each one passes an integer completion value.
''' </summary>
Public Delegate Sub ReportProgress(ByVal PercentComplete As Integer)

Public Delegate Sub DoUpdateDelegate(ByVal name As String, ByVal complete As Integer)
