#Region " Imports declaration "
Imports System
Imports System.Xml
Imports System.IO

#End Region

''' <summary>
''' Builds the CheckForUpdate_In XML from the shared identity and version set by
''' CheckMandatoryData.
''' </summary>
Public Class cReqCheckForUpdate
    Inherits cReq
    Implements IRequest

    ''' <summary>
    ''' Request format version sent as an attribute, distinct from the application version.
    ''' </summary>
    Private Const versionnumber As String = "1.0"

    Public Function GetRequestValue() As String Implements IRequest.GetRequestValue
        Dim Result As String = String.Empty

        Try

            Dim strwriter As New StringWriter
            Dim xmlwriter As XmlTextWriter = New XmlTextWriter(strwriter)
            xmlwriter.WriteStartElement("CheckForUpdate_In")
            xmlwriter.WriteAttributeString("version", versionnumber)

            xmlwriter.WriteElementString("GUID", mvarGUID)
            xmlwriter.WriteElementString("HashGUID", mvarHashGUID)

            ' Throws when CheckMandatoryData has not run; the Catch below then returns
            ' Nothing.
            xmlwriter.WriteElementString("Version", mvarVersion.ToString)

            xmlwriter.WriteElementString("Operator", mvarCustom.AppOperator)
            xmlwriter.WriteElementString("Language", mvarCustom.GetInfo(cCustomPIMphony.Info_AppLanguage))
            xmlwriter.WriteElementString("PlatformType", mvarCustom.GetInfo(cCustomPIMphony.Info_Platform))
            xmlwriter.WriteElementString("OSVersion", mvarCustom.GetInfo(cCustomPIMphony.Info_OSVersion))
            xmlwriter.WriteElementString("CPUID", mvarCustom.GetInfo(cCustomPIMphony.Info_CPUID))

            ' Nested in the root element. The first WriteEndElement below closes Application
            ' and the second closes the root.
            xmlwriter.WriteStartElement("Application")
            xmlwriter.WriteAttributeString("Product", "PIMphony")


            xmlwriter.WriteElementString("AppLicense", mvarCustom.GetInfo(cCustomPIMphony.Info_SoftRel)) 'License
            xmlwriter.WriteElementString("AppType", mvarCustom.GetInfo(cCustomPIMphony.Info_AppType)) ' Type
            xmlwriter.WriteElementString("AppProfile", mvarCustom.GetInfo(cCustomPIMphony.Info_AppProfile)) 'Profile
            xmlwriter.WriteElementString("AppPIM", mvarCustom.GetInfo(cCustomPIMphony.Info_AppPIM)) 'PIM
            xmlwriter.WriteElementString("AppPBXRelease", mvarCustom.GetInfo(cCustomPIMphony.Info_PBXRelease)) 'PBXRel
            xmlwriter.WriteElementString("AppEDN", mvarCustom.GetInfo(cCustomPIMphony.Info_AppEDN)) 'EDN

            xmlwriter.WriteEndElement()

            xmlwriter.WriteEndElement()


            ' Flush before reading the StringWriter, or buffered output is lost. No XML
            ' declaration is written because WriteStartDocument is never called.
            xmlwriter.Flush()
            Result = strwriter.ToString
            xmlwriter.Close()
            Return Result

        Catch ex As Exception
            ' Every failure is logged and returns Nothing, so callers must handle Nothing.
            cTrace.TraceError(ex, cAppUpdaterException.DATA_MANDATORY_WRONG_FORMAT & Result, "")
            Return Nothing
        End Try
    End Function
End Class
