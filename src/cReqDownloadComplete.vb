' Builds the XML body for the download-complete call. It is a shorter form of the update-check
' request, holding only identity, version and an empty product element.
#Region " Imports declaration "
Imports System
Imports System.Xml
Imports System.IO
#End Region

Public Class cReqDownloadComplete
    Inherits cReq
    Implements IRequest

    Private Const versionnumber As String = "1.0"

    Public Function GetRequestValue() As String Implements IRequest.GetRequestValue
        Dim Result As String = String.Empty

        Try

            Dim strwriter As New StringWriter
            Dim xmlwriter As XmlTextWriter = New XmlTextWriter(strwriter)
            xmlwriter.WriteStartElement(XMLELEMENT_DOWNLOADCOMPLETE_VERSION)
            xmlwriter.WriteAttributeString(VERSIONATTR, versionnumber)

            xmlwriter.WriteElementString(XMLELEMENT_GUID, mvarGUID)
            xmlwriter.WriteElementString(XMLELEMENT_HASHGUID, mvarHashGUID)

            xmlwriter.WriteElementString(XMLELEMENT_VERSION, mvarVersion.ToString)

            xmlwriter.WriteStartElement(XMLELEMENT_APP)
            xmlwriter.WriteAttributeString(PRODUCTATTR, APPNAME)
            ' The application element gets only its product attribute, so it is written with no
            ' content before the root is closed.
            xmlwriter.WriteEndElement()
            xmlwriter.WriteEndElement()


            xmlwriter.Flush()
            Result = strwriter.ToString
            xmlwriter.Close()
            Return Result

        Catch ex As Exception
            cTrace.TraceError(ex, Result, "")
            ' Returns Nothing after tracing, as the update-check builder does.
            Return Nothing
        End Try
    End Function


End Class
