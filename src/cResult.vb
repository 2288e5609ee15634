' Parses the XML string returned by the update service and exposes named child values of its root
' element as string properties. Parsing happens once, in the constructor. Each property then runs
' its own query on the stored document, so a missing field reads as an empty string rather than an
' error.
#Region " Imports declaration "
Imports System.Xml
#End Region

Public Class cResult

    Private mvarXMLDoc As New XmlDocument
    Private mvarXMLRoot As XmlNode
    Public Shared CU_INVALID_XML_INPUT As Integer = 1
    Public Shared CU_INVALID_ACCESS As Integer = 2
    Public Shared CU_DATABASE_ACCESS As Integer = 3
    Public Shared CU_BRANCH_DEFINITION_AMBIGUITY As Integer = 4
    Public Shared CU_CURRENT_MORE_RECENT As Integer = 5
    Public Shared CU_NO_DEFINED_BRANCH As Integer = 6

    ''' <summary>
    ''' Status texts to compare with the Result property.
    ''' </summary>
    Public Shared DOWNLOAD_COMPLETE_OK As String = "ONLINE_DOWNLOADCOMPLETE_OK"
    Public Shared DOWNLOAD_COMPLETE_ERROR As String = "ONLINE_DOWNLOAD_COMPLETE_ERROR"
    Public Shared UPDATE_NEW_VERSION As String = "ONLINE_UPDATE_NEW_VERSION"
    Public Shared UPDATE_ISUPTODATE As String = "ONLINE_UPDATE_ISUPTODATE"
    Public Shared UPDATE_ERROR As String = "ONLINE_UPDATE_ERROR"
    Public Shared REGISTER_USER_OK As String = "ONLINE_REGISTRATION_OK"
    Public Shared REGISTER_USER_ERROR As String = "ONLINE_REGISTRATION_ERROR"

    Private Shared RES_RESULT As String = "Result"
    Private Shared RES_VERSION As String = "Version"
    Private Shared RES_UPDATEPATH As String = "UpdatePath"
    Private Shared RES_INFOPATH As String = "InfoPath"
    Private Shared RES_MD5KEY As String = "MD5Key"
    Private Shared RES_FILENAME As String = "FileName"
    Private Shared RES_ERROR As String = "Error"
    Private Shared RES_COMMENT As String = "Comment"

    ''' <summary>
    ''' Malformed or empty input makes LoadXml throw XmlException. It is rewrapped as
    ''' PROTOCOL_INVALID_RESULT_FORMAT carrying the raw response.
    ''' </summary>
    Public Sub New(ByVal sData As String)

        Try

            mvarXMLDoc.LoadXml(sData)
            mvarXMLRoot = mvarXMLDoc.DocumentElement
        Catch ex As Xml.XmlException
            Throw New cAppUpdaterException(cAppUpdaterException.PROTOCOL_INVALID_RESULT_FORMAT, _
                              sData)

        End Try


    End Sub

    'Parse the XML string result
    Private Function GetSResult(ByVal arg As String) As String

        ' The name is evaluated as an XPath relative to the root, so only direct children match.
        ' For example, with a root holding Version 2.0 and no MD5Key, AvailableVersion gives "2.0"
        ' and MD5Key gives an empty string.
        Try
            Dim list As XmlNode = mvarXMLRoot.SelectSingleNode(arg)
            If (list Is Nothing) Then
                Return ""
            End If
            ' InnerText joins the text of all descendants, so a child with nested elements returns
            ' their text run together.
            Return list.InnerText

        Catch ex As Exception
            ' An XPath evaluation failure ends here and is reported with the name that was
            ' queried.
            Throw New cAppUpdaterException(cAppUpdaterException.PROTOCOL_INVALID_SELECT_FORMAT, _
                                         arg)

        End Try


    End Function


    ' <summary>
    ' Return the avaleable version.
    ' throw exception if error in XML format or not existing data 
    ' </summary>

    Public ReadOnly Property Result() As String
        Get
            Return Me.GetSResult(RES_RESULT)

        End Get
    End Property

    Public ReadOnly Property AvailableVersion() As String
        Get
            Return Me.GetSResult(RES_VERSION)

        End Get
    End Property

    Public ReadOnly Property UpdatePath() As String
        Get
            Return Me.GetSResult(RES_UPDATEPATH)

        End Get
    End Property

    Public ReadOnly Property InfoPath() As String
        Get
            Return Me.GetSResult(RES_INFOPATH)

        End Get
    End Property

    Public ReadOnly Property MD5Key() As String
        Get
            Return Me.GetSResult(RES_MD5KEY)
        End Get

    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return Me.GetSResult(RES_FILENAME)
        End Get

    End Property

    ''' <summary>
    ''' Returns the text of the Error element as a string; no numeric conversion is done.
    ''' </summary>
    Public ReadOnly Property iError() As String
        Get
            Return Me.GetSResult(RES_ERROR)
        End Get
    End Property

    Public ReadOnly Property Comment() As String
        Get
            Return Me.GetSResult(RES_COMMENT)
        End Get
    End Property



End Class
