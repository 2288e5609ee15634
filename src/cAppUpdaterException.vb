' Defines the updater's own exception type, which carries an integer error code and a free-text
' detail string alongside the usual message. The shared codes and the text prefixes pair up by
' name. TraceError uses the code to choose the prefix it writes to the trace log ahead of the
' detail.
#Region " Imports declaration "
Imports Microsoft.Win32
#End Region

Public Class cAppUpdaterException
    Inherits System.ApplicationException

#Region "Exception code declaration"


    ''' <summary>
    ''' The codes run from -1 to -9. TraceError's Select Case compares them by value, so each one
    ''' must stay distinct.
    ''' </summary>
    Public Shared ReadOnly NET_PROXY_INVALID_URL As Integer = -1
    Public Shared ReadOnly NET_NO_CONFIGURED_URL As Integer = -2
    Public Shared ReadOnly NET_INVALID_URL As Integer = -3
    Public Shared ReadOnly DATA_MANDATORY_INCOMPLETE As Integer = -4
    Public Shared ReadOnly DATA_MANDATORY_WRONG_FORMAT As Integer = -5
    Public Shared ReadOnly PROTOCOL_INVALID_RESULT_FORMAT As Integer = -6
    Public Shared ReadOnly PROTOCOL_INVALID_SELECT_FORMAT As Integer = -7

    Public Shared ReadOnly NET_DOWNLOADEDFILE As Integer = -8
    Public Shared ReadOnly APP_EXIT As Integer = -9

    Public Shared ReadOnly NET_PROXY_INVALID_URL_STRING As String = "LABEL_NET_PROXY_INVALID_URL: "
    Public Shared ReadOnly NET_NO_CONFIGURED_URL_STRING As String = "NET_NO_CONFIGURED_URL: "
    Public Shared ReadOnly NET_INVALID_URL_STRING As String = "NET_INVALID_URL_STRING: "
    Public Shared ReadOnly DATA_MANDATORY_INCOMPLETE_STRING As String = "DATA_MANDATORY_INCOMPLETE: "
    Public Shared ReadOnly DATA_MANDATORY_WRONG_FORMAT_STRING As String = "DATA_MANDATORY_WRONG_FORMAT: "

    Public Shared ReadOnly PROTOCOL_INVALID_RESULT_FORMAT_STRING As String = "PROTOCOL_INVALID_RESULT_FORMAT: "
    Public Shared ReadOnly PROTOCOL_INVALID_SELECT_FORMAT_STRING As String = "PROTOCOL_INVALID_SELECT_FORMAT: "

    Public Shared ReadOnly NET_DOWNLOADEDFILE_STRING As String = "NET_DOWNLOADEDFILE: "
    ''' <summary>
    ''' These two prefixes have no matching code, so TraceError never writes them.
    ''' APP_GENERAL_STRING is passed as a category argument by classes that trace caught exceptions.
    ''' </summary>
    Public Shared ReadOnly APP_CUSTOMIZE_STRING As String = "APP_CUSTOMIZE: "
    Public Shared ReadOnly APP_GENERAL_STRING As String = "APP_GENERAL: "

#End Region
#Region "protected members"
    ''' <summary>
    ''' Stays 0 when a constructor without a code is used, and 0 matches no defined code.
    ''' </summary>
    Private mvarerrcode As Integer
    Private mvarsErrData As String = ""
#End Region


#Region "Public properties"
    Public ReadOnly Property errData() As String
        Get
            Return mvarsErrData
        End Get

    End Property
    Public ReadOnly Property errCode() As Integer
        Get
            Return mvarerrcode
        End Get
    End Property
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal errorcode As Integer)
        MyBase.New()
        mvarerrcode = errorcode
    End Sub

    Public Sub New(ByVal errorcode As Integer, ByVal sData As String)
        MyBase.New()
        mvarerrcode = errorcode
        mvarsErrData = sData
    End Sub

    ''' <summary>
    ''' Writes prefix plus detail for codes -1 through -8. APP_EXIT, 0 and any other value fall
    ''' through the Select Case and trace nothing. For example, code -3 with detail "x" traces
    ''' "NET_INVALID_URL_STRING: x".
    ''' </summary>
    Public Sub TraceError()
        Select Case mvarerrcode
            Case NET_PROXY_INVALID_URL
                cTrace.TraceError(NET_PROXY_INVALID_URL_STRING & mvarsErrData)
            Case NET_NO_CONFIGURED_URL
                cTrace.TraceError(NET_NO_CONFIGURED_URL_STRING & mvarsErrData)
            Case NET_INVALID_URL
                cTrace.TraceError(NET_INVALID_URL_STRING & mvarsErrData)
            Case DATA_MANDATORY_INCOMPLETE
                cTrace.TraceError(DATA_MANDATORY_INCOMPLETE_STRING & mvarsErrData)
            Case DATA_MANDATORY_WRONG_FORMAT
                cTrace.TraceError(DATA_MANDATORY_WRONG_FORMAT_STRING & mvarsErrData)
            Case PROTOCOL_INVALID_RESULT_FORMAT
                cTrace.TraceError(PROTOCOL_INVALID_RESULT_FORMAT_STRING & mvarsErrData)
            Case PROTOCOL_INVALID_SELECT_FORMAT
                cTrace.TraceError(PROTOCOL_INVALID_SELECT_FORMAT_STRING & mvarsErrData)
            Case NET_DOWNLOADEDFILE
                cTrace.TraceError(NET_DOWNLOADEDFILE_STRING & mvarsErrData)

        End Select
    End Sub


    ' <summary>
    ' Create a new cAppUpdaterException.
    ' </summary>
    Public Sub New(ByVal message As String)
        ' Message-only construction leaves errCode at 0 and errData empty, so TraceError on such
        ' an instance writes nothing.
        MyBase.New(message)
    End Sub


    ' <summary>
    ' Create a new cAppUpdaterException.
    ' </summary>
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

End Class
