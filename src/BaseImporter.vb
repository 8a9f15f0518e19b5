' Base for the file importers. Subclasses call Import first so that Loading fires with the
' collection's text, file name and group id. They then report states through OnProgressStatus and
' read progress through DoReportProgress.
Imports System.Threading

Public MustInherit Class BaseImporter
#Region "Events"

    Public Event Loading As EventHandler(Of ImportFactoryEventArgs)
    Public Event ProgressStatus As EventHandler(Of ImportFactoryEventArgs)

#End Region

    ''' <summary>
    ''' Provides access to UI thread
    ''' </summary>
    Public OnReportProgress As ReportProgress
    Public SynchronizingObject As ComponentModel.ISynchronizeInvoke
    Private _latestPercetage As Integer = 0
    Protected Sub New()

    End Sub
    Public Overridable Function Import(ByVal pois As POICollection) As Boolean
        RaiseEvent Loading(Me, New ImportFactoryEventArgs(pois.Text, pois.FileName) With {.Groupid = pois.GroupID})
    End Function

    Protected Overridable Sub OnProgressStatus(ByVal e As ImportFactoryEventArgs)
        RaiseEvent ProgressStatus(Me, e)
    End Sub

    Protected Sub DoReportProgress(ByVal readed As Long, ByVal Size As Long)
        If OnReportProgress IsNot Nothing Then
            Dim newProgress As Integer = CInt((readed * 100) / Size)

            ' Only rising percentages are sent, e.g. 40 of 300 bytes gives 13. They go through
            ' SynchronizingObject, which must therefore be set, and Size must be non-zero.
            If newProgress > _latestPercetage Then
                Me.SynchronizingObject.Invoke(OnReportProgress, New Object() {newProgress})
                _latestPercetage = newProgress
            End If
        End If
    End Sub
End Class
