' Builds the XML body for the update-check call. It uses the shared identity and version data set
' up by CheckMandatoryData, plus descriptive values supplied by the customizer.
#Region " Imports declaration "
Imports System
Imports System.Xml
Imports System.IO

#End Region

Public Class cReqCheckForUpdate
    Inherits cReq
    Implements IRequest

    Private Const versionnumber As String = "1.0"

    ''' <summary>
    ''' Writes a root element with a format-version attribute, then the identity, version and
    ''' environment fields, then a nested application element with product details. No XML
    ''' declaration is written.
    ''' </summary>
    Public Function GetRequestValue() As String Implements IRequest.GetRequestValue
        Dim Result As String = String.Empty

        Try

            Dim strwriter As New StringWriter
            Dim xmlwriter As XmlTextWriter = New XmlTextWriter(strwriter)
            xmlwriter.WriteStartElement(XMLELEMENT_CHECKFORUPDATE_VERSION)
            xmlwriter.WriteAttributeString(VERSIONATTR, versionnumber)

            xmlwriter.WriteElementString(XMLELEMENT_GUID, mvarGUID)
            xmlwriter.WriteElementString(XMLELEMENT_HASHGUID, mvarHashGUID)

            ' mvarVersion is Nothing until CheckMandatoryData has run, and in that case the call
            ' fails into the catch below.
            xmlwriter.WriteElementString(XMLELEMENT_VERSION, mvarVersion.ToString)

            xmlwriter.WriteElementString(XMLELEMENT_OPERATOR, mvarCustom.AppOperator)
            xmlwriter.WriteElementString(XMLELEMENT_LANGUAGE, mvarCustom.GetInfo(cCustomPIMphony.Info_AppLanguage))
            xmlwriter.WriteElementString(XMLELEMENT_PLATFORM, mvarCustom.GetInfo(cCustomPIMphony.Info_Platform))
            xmlwriter.WriteElementString(XMLELEMENT_OSVERSION, mvarCustom.GetInfo(cCustomPIMphony.Info_OSVersion))
            xmlwriter.WriteElementString(XMLELEMENT_CPUID, mvarCustom.GetInfo(cCustomPIMphony.Info_CPUID))

            ' The two WriteEndElement calls below close this element first and then the root.
            xmlwriter.WriteStartElement(XMLELEMENT_APP)
            xmlwriter.WriteAttributeString(PRODUCTATTR, APPNAME)


            xmlwriter.WriteElementString(XMLELEMENT_APPLIC, mvarCustom.GetInfo(cCustomPIMphony.Info_SoftRel)) 'License
            xmlwriter.WriteElementString(XMLELEMENT_APPTYPE, mvarCustom.GetInfo(cCustomPIMphony.Info_AppType)) ' Type
            xmlwriter.WriteElementString(XMLELEMENT_APPProfile, mvarCustom.GetInfo(cCustomPIMphony.Info_AppProfile)) 'Profile
            xmlwriter.WriteElementString(XMLELEMENT_APPPIM, mvarCustom.GetInfo(cCustomPIMphony.Info_AppPIM)) 'PIM
            xmlwriter.WriteElementString(XMLELEMENT_APPPBXRELEASE, mvarCustom.GetInfo(cCustomPIMphony.Info_PBXRelease)) 'PBXRel
            xmlwriter.WriteElementString(XMLELEMENT_APPEDN, mvarCustom.GetInfo(cCustomPIMphony.Info_AppEDN)) 'EDN

            xmlwriter.WriteEndElement()

            xmlwriter.WriteEndElement()


            ' Flush pushes buffered output into the StringWriter; reading the StringWriter earlier
            ' could give truncated XML.
            xmlwriter.Flush()
            Result = strwriter.ToString
            xmlwriter.Close()
            Return Result

        Catch ex As Exception
            ' Failures are traced and Nothing is returned instead of an exception, so callers must
            ' test the result for Nothing.
            cTrace.TraceError(ex, cAppUpdaterException.DATA_MANDATORY_WRONG_FORMAT & Result, "")
            Return Nothing
        End Try
    End Function
End Class
