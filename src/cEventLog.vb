' Writes entries to the Windows event log under a source name given at construction. Failures are
' traced instead of thrown.
#Region " Imports declaration "
Imports System.Diagnostics
#End Region

Public Class cEventLog
    Private Const CNAME As String = "cEventLog"
    Private mvarEventLog As EventLog
    Private mvarSourceName As String
    Private mvarEventId As Integer

#Region "Private method"
    ''' <summary>
    ''' A random event ID from 0 to 39999 is picked once per instance, so every entry written
    ''' through that instance shares one ID.
    ''' </summary>
    Private Sub Init()
        If (mvarEventLog Is Nothing) Then
            Dim rndm As New Random
            mvarEventLog = New EventLog
            mvarEventId = rndm.Next(40000)

        End If
    End Sub

#End Region

    Public Sub New(ByVal SourceName As String)
        mvarEventLog = Nothing
        Try
            mvarSourceName = SourceName
            Init()
        Catch ex As Exception
            cTrace.TraceError(ex, "cEventLog New", cAppUpdaterException.APP_GENERAL_STRING)
        End Try
    End Sub

    Public Sub Write(ByVal msg As String, ByVal evttype As EventLogEntryType)

        Try
            ' The shared WriteEntry writes by source name. The instance field is used only by
            ' close.
            EventLog.WriteEntry(mvarSourceName, msg, evttype, mvarEventId)
        Catch ex As Exception
            cTrace.TraceError(ex, msg, cAppUpdaterException.APP_GENERAL_STRING)
        End Try

    End Sub


    Public Sub close()
        Try
            If (Not (mvarEventLog Is Nothing)) Then
                mvarEventLog.Close()
            End If
        Catch ex As Exception
            cTrace.TraceError(ex, "cEventLog close", cAppUpdaterException.APP_GENERAL_STRING)

        End Try
    End Sub

End Class
