Option Strict On
Option Explicit On 

Imports System.Net
Imports System.Text
Imports Utilities
Imports System.Security.Cryptography

''' <summary>
''' Shared helpers only; nothing here holds state, so every call stands on its own.
''' </summary>
Public Class cAppErr

    ''' <summary>
    ''' Shows msg in a modal OK dialog with the exclamation icon and the application title as
    ''' caption; the call blocks until the user closes it.
    ''' </summary>
    Public Shared Sub showErr(ByVal msg As String)
        MessageBox.Show(msg, cCustomPIMphony.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

	''' <summary>
	''' Fallback overload: VB picks an overload by the argument's declared type, so an exception
	''' held in a variable typed Exception lands here even when it is really a WebException or
	''' cAppUpdaterException.
	''' </summary>
	Public Shared Function GetErrMsg(ByRef myExcep As Exception) As String
		' The full exception goes to the trace so its details are kept, while the user sees only a
		' generic text.
		cTrace.TraceError(myExcep, myExcep.Message, cAppUpdaterException.APP_GENERAL_STRING)
		' Each localizer call takes a key string written as number=text, followed by arguments for
		' its placeholders; here {0} becomes the exception's type name, e.g.
		' System.IO.IOException.
		Return cCustomPIMphony.localizer.GetString("1028=An unknown error has occurred: {0}", myExcep.GetType().ToString())

	End Function

	''' <summary>
	''' Maps the updater's own error codes to messages; a code without a case falls to the generic
	''' 1028 text, which shows the numeric code.
	''' </summary>
	Public Shared Function GetErrMsg(ByRef myExcep As cAppUpdaterException) As String
		Dim myErr As String
		Select Case myExcep.errCode

			Case cAppUpdaterException.NET_NO_CONFIGURED_URL
				myErr = cCustomPIMphony.localizer.GetString("1013=Internal error <NET_NO_CONFIGURED_URL>")
			Case cAppUpdaterException.NET_PROXY_INVALID_URL
				myErr = cCustomPIMphony.localizer.GetString("1014=This IP address (or name) of the proxy Server is invalid: {0}. Please, check your internet settings.", myExcep.errData)
			Case cAppUpdaterException.NET_INVALID_URL
				myErr = cCustomPIMphony.localizer.GetString("1026=Internal error <NET_INVALID_URL>: {0}", myExcep.errData)
			' Both protocol format errors share one message, with errData placed in {0}.
			Case cAppUpdaterException.PROTOCOL_INVALID_RESULT_FORMAT, cAppUpdaterException.PROTOCOL_INVALID_SELECT_FORMAT
				myErr = cCustomPIMphony.localizer.GetString("1012=Can not interpret the response from Server: {0}", myExcep.errData)
			Case cAppUpdaterException.DATA_MANDATORY_INCOMPLETE
                myErr = cCustomPIMphony.localizer.GetString("1015=Internal error <DATA_MANDATORY_INCOMPLETE>: {0}", myExcep.errData)
			Case cAppUpdaterException.DATA_MANDATORY_WRONG_FORMAT
                myErr = cCustomPIMphony.localizer.GetString("1016=Internal error <DATA_MANDATORY_WRONG_FORMAT>: {0}", myExcep.errData)


			Case Else
				myErr = cCustomPIMphony.localizer.GetString("1028=An unknown error has occurred: {0}", myExcep.errCode)
				' Unknown codes are traced here as a plain Exception as well as by the TraceError
				' call below, so they appear twice in the trace.
				cTrace.TraceError(DirectCast(myExcep, Exception), "Unkown error", cAppUpdaterException.APP_GENERAL_STRING)

		End Select
		' Runs after every branch, so each handled code leaves its own trace entry before the text
		' is returned.
		myExcep.TraceError()
		Return myErr
	End Function


	''' <summary>
	''' Chooses text from the WebException status; the server named for connect, timeout and
	''' name-resolution failures is cConfig.URL, not the address of the failed request.
	''' </summary>
	Public Shared Function GetErrMsg(ByRef myExcep As WebException) As String
		Dim myErr As String
		Dim resp As HttpWebResponse
		' Every branch, including Case Else, assigns myErr, so this empty start value is never
		' what gets returned.
		myErr = String.Empty

		Select Case myExcep.Status
			' ConnectFailure and Timeout only build text; unlike most other branches they write no
			' trace line.
			Case WebExceptionStatus.ConnectFailure
				myErr = cCustomPIMphony.localizer.GetString("1017=A connection with the server {0} could not be established. Please check your network or internet settings.", cConfig.URL)
			Case WebExceptionStatus.Timeout
				myErr = cCustomPIMphony.localizer.GetString("1018=Timeout during Connection to Server {0}.", cConfig.URL)
			Case WebExceptionStatus.TrustFailure
				myErr = cCustomPIMphony.localizer.GetString("1027=The server certificate could not be validated")
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.TrustFailure")
			Case WebExceptionStatus.ConnectionClosed
				' Several statuses share message 1021 and differ only in the status placed in {0}
				' and in their trace line.
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.ConnectionClosed")
			Case WebExceptionStatus.KeepAliveFailure
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.KeepAliveFailure")
			Case WebExceptionStatus.MessageLengthLimitExceeded
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.MessageLengthLimitExceeded")
			Case WebExceptionStatus.NameResolutionFailure
				myErr = cCustomPIMphony.localizer.GetString("1023=The name resolver service could not resolve the host name {0}. Please check the name.", cConfig.URL)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.NameResolutionFailure : " & cConfig.URL)
			Case WebExceptionStatus.Pending
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.Pending")
			Case WebExceptionStatus.PipelineFailure
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.PipelineFailure")
			Case WebExceptionStatus.ProtocolError
				' ProtocolError means the server did answer, so Response holds the HTTP response
				' whose status code decides the text.
				resp = CType(myExcep.Response, HttpWebResponse)

				' A 503 gets a retry-later message; any other code is named in 1024 through
				' ToString, e.g. 404 shows as NotFound.
				If resp.StatusCode = HttpStatusCode.ServiceUnavailable Then
					myErr = cCustomPIMphony.localizer.GetString("1052=The Server is currently unable to handle the request due to a temporary overloading. Please, retry later.")
				Else
					myErr = cCustomPIMphony.localizer.GetString("1024=Error during Communication with Server. The response received from the server was complete but indicated a protocol-level error: {0} ", resp.StatusCode.ToString())
				End If
				' CStr on the enum writes the numeric code, so a 503 is traced as "NET_PROTOCOL :
				' status WebExceptionStatus.ProtocolError 503  URI: " followed by the response
				' URI.
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.ProtocolError " & CStr(resp.StatusCode) & "  URI: " & resp.ResponseUri.AbsoluteUri)

			Case WebExceptionStatus.ProxyNameResolutionFailure
				' Names the configured proxy's address rather than the server URL.
				myErr = cCustomPIMphony.localizer.GetString("1023=The name resolver service could not resolve the proxy host name {0}.", cConfig.Proxy.Address.ToString())
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.ProxyNameResolutionFailure " & cConfig.Proxy.Address.ToString())
			Case WebExceptionStatus.ReceiveFailure
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.ReceiveFailure")
			Case WebExceptionStatus.RequestCanceled
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.RequestCanceled")
			Case WebExceptionStatus.SecureChannelFailure
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.SecureChannelFailure")
			Case WebExceptionStatus.SendFailure
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.SendFailure")
			Case WebExceptionStatus.ServerProtocolViolation
				myErr = cCustomPIMphony.localizer.GetString("1025=Error during Communication with Server: {0}. The server response was not a valid HTTP response.", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus.ServerProtocolViolation")
			' Any status not listed above still gets 1021, and its enum name goes into the trace.
			Case Else
				myErr = cCustomPIMphony.localizer.GetString("1021=Error during Communication with Server: {0}", myExcep.Status)
				cTrace.TraceError("NET_PROTOCOL : status WebExceptionStatus." & myExcep.Status.ToString())

		End Select
		Return myErr
	End Function
	 
End Class
