Option Explicit On
Option Strict On

Imports Utilities
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net


''' <summary>
''' Talks to the update service and downloads files over HTTP, applying myProxy,
''' HTTP_USER_AGENT_NAME and myReqTimeOut to each request.
''' </summary>
Public Class cWebUpdate
	Inherits cNet
	Implements IUpdate

    Public Event EvtDownloadInCompleted() Implements IUpdate.EvtDownloadInCompleted
    Public Event EvtDownloadInProgress(ByVal iProgValue As Integer) Implements IUpdate.EvtDownloadInProgress
    Public Event EvtDownloadStart() Implements IUpdate.EvtDownloadStart

	Public Function CheckForUpdate() As String Implements IUpdate.CheckForUpdate
        Dim updateRequest As New cReqCheckForUpdate

        ' InitWebService must run before mvarUpdateServicesObj is used; the request body is then
        ' built and sent, and the service reply is returned unchanged.
        InitWebService()
		Dim reqContent As String = updateRequest.GetRequestValue()
        cTrace.TraceInfo("C -> S : Check Update")
        Return mvarUpdateServicesObj.CheckForUpdate(reqContent)
	End Function

	''' <summary>
	''' Sends a HEAD request so only headers come back, and returns their Content-Length; if
	''' anything throws, the error is traced and the function ends without a Return, giving the Long
	''' default 0.
	''' </summary>
	Public Function GetDownloadFileInfo(ByVal sSrc As String) As Long Implements IUpdate.GetDownloadFileInfo
		Dim myReq As HttpWebRequest = Nothing
		Dim myResp As HttpWebResponse = Nothing

		Try
			myReq = CType(WebRequest.Create(sSrc), HttpWebRequest)
			cTrace.TraceInfo("GetDownloadFileInfo start " & sSrc)

			' The proxy is applied only when one is set; otherwise the request keeps the default
			' WebRequest proxy.
			If myProxy IsNot Nothing Then
				cTrace.TraceInfo("GetDownloadFileInfo set Proxy")
				If myProxy.Address IsNot Nothing Then cTrace.TraceInfo("GetDownloadFileInfo Proxy Address" & myProxy.Address.ToString)
				myReq.Proxy = myProxy
			End If
			myReq.UserAgent = HTTP_USER_AGENT_NAME
			' The same value bounds both the wait for the response and each read or write on the
			' stream.
			myReq.Timeout = myReqTimeOut
			myReq.ReadWriteTimeout = myReqTimeOut
			myReq.Method = "HEAD"
			myResp = CType(myReq.GetResponse(), HttpWebResponse)
			cTrace.TraceInfo("GetDownloadFileInfo end")
			Return myResp.ContentLength
		Catch e As Exception
            cTrace.TraceError(e, cAppUpdaterException.NET_DOWNLOADEDFILE_STRING & "GetDownloadedFileInfo failed ", "")
		Finally
			' Closing the response frees the connection whether the call succeeded or failed.
			If myResp IsNot Nothing Then
				myResp.Close()
			End If
		End Try

	End Function

    ''' <summary>
    ''' Streams sSrc into a temporary file beside sLocalFile and moves it into place only after the
    ''' whole body was read, so sLocalFile never holds a partial download.
    ''' </summary>
    Public Sub Download(ByVal sSrc As String, ByVal sLocalFile As String) Implements IUpdate.Download
        Dim myReq As HttpWebRequest = Nothing
        Dim myResp As HttpWebResponse = Nothing
        Dim myStrm As Stream = Nothing
        Dim myFileStrm As FileStream = Nothing
        Dim bytesCopied As Integer = 0
        Dim BytesProgressStep As Long = 0
        Dim tmpfilename As String = String.Empty

        Dim closeOK As Boolean = False
        Try

            ' An existing target counts as already downloaded: the completed event fires and no
            ' request is made.
            If File.Exists(sLocalFile) Then
                cTrace.TraceWarning("Download exit : file already exists")
                RaiseEvent EvtDownloadInCompleted()
                Return
            End If
            myReq = CType(WebRequest.Create(sSrc), HttpWebRequest)
            cTrace.TraceInfo("Download Start " & sSrc)

            If myProxy IsNot Nothing Then
                cTrace.TraceInfo("Download set Proxy")
                If myProxy.Address IsNot Nothing Then cTrace.TraceInfo("Download Proxy Address" & myProxy.Address.ToString)
                myReq.Proxy = myProxy
            End If
            RaiseEvent EvtDownloadStart()
            myReq.UserAgent = HTTP_USER_AGENT_NAME
            myReq.Timeout = myReqTimeOut
            myReq.ReadWriteTimeout = myReqTimeOut
            myReq.Method = "GET"
            myResp = CType(myReq.GetResponse(), HttpWebResponse)
            ' The progress step is a tenth of the length, e.g. 50000 bytes gives 5000; an unknown
            ' length of -1 rounds to 0, so every non-empty read then raises a progress event.
            BytesProgressStep = CType((myResp.ContentLength / 10), Long)
            myStrm = myResp.GetResponseStream()

            Dim rdm As Random = New Random()
            ' A random suffix from 0 to 99999 plus .tmp names the temp file; CreateNew throws if
            ' that name already exists rather than overwriting it.
            tmpfilename = sLocalFile + rdm.Next(100000).ToString + ".tmp"
            myFileStrm = New FileStream(tmpfilename, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            ' VB array bounds are inclusive, so this buffer holds 1025 bytes.
            Dim myData(1024) As Byte
            Dim bytesRead As Long = 0
            Dim bytesProgress As Long = 0
            Do
                ' Read returns 0 only at end of stream; the final zero-length Write does nothing
                ' and the loop then ends.
                bytesRead = myStrm.Read(myData, 0, myData.Length)
                myFileStrm.Write(myData, 0, CInt(bytesRead))
                bytesCopied = CInt(bytesCopied + bytesRead)
                bytesProgress = bytesProgress + bytesRead
                If bytesProgress > BytesProgressStep Then
                    ' The event carries 0 every time; it marks that roughly another tenth has
                    ' arrived rather than giving a percentage.
                    RaiseEvent EvtDownloadInProgress(0)
                    bytesProgress = 0
                End If
            Loop While bytesRead > 0

            cTrace.TraceInfo("Download End")
            ' Set only after the loop finished without error; the Finally block relies on it to
            ' choose between moving and deleting the temp file.
            closeOK = True
            RaiseEvent EvtDownloadInCompleted()
        Catch e As Exception
            ' Throw rethrows with the original stack, and the Finally block still runs its
            ' cleanup.
            Throw
        Finally
            cTrace.TraceInfo("Download finally")
            ' Streams are closed before the move or delete, since the open FileShare.None handle
            ' would block both.
            If (myFileStrm IsNot Nothing) Then
                myFileStrm.Close()
            End If
            If myStrm IsNot Nothing Then
                myStrm.Close()
            End If
            If closeOK Then
                If File.Exists(tmpfilename) Then
                    File.Move(tmpfilename, sLocalFile)
                End If
            Else
                ' On failure the partial temp file is removed, leaving sLocalFile untouched.
                If File.Exists(tmpfilename) Then
                    File.Delete(tmpfilename)
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same order as CheckForUpdate: initialize the service, build the request, then report the
    ''' finished download and return the reply.
    ''' </summary>
    Public Function DownloadCompleted() As String Implements IUpdate.DownloadCompleted
        Dim downloadCompleteRequest As New cReqDownloadComplete

        InitWebService()
        Dim reqContent As String = downloadCompleteRequest.GetRequestValue()

        cTrace.TraceInfo("C -> S : DownloadCompleted")
        Return mvarUpdateServicesObj.DownloadComplete(reqContent)
    End Function


End Class
