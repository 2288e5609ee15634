''' <summary>
''' Holds the attribute and element names used to build the XML request messages the client sends.
''' These cover the root elements for update checks, download completion and user registration, the
''' client and application description fields, and the user and company registration fields. XML
''' names are case-sensitive, so each value, including its case, such as lowercase "version" against
''' "Product", must match what the receiving side expects.
''' </summary>
Module xmlTag
    
    'Request (send by client)
    Public Const VERSIONATTR As String = "version"
    Public Const PRODUCTATTR As String = "Product"
    Public Const HASH_KEY As String = "YOUR_HASH_KEY"
    Public Const APPNAME As String = "PIMphony"

    ''' <summary>
    ''' Despite the _VERSION suffix, these hold root element names of request messages. Const values
    ''' are fixed when referencing code is built, so renaming one needs that code rebuilt.
    ''' </summary>
    Public Const XMLELEMENT_CHECKFORUPDATE_VERSION As String = "CheckForUpdate_In"
    Public Const XMLELEMENT_DOWNLOADCOMPLETE_VERSION As String = "DownloadComplete_In"
    Public Const XMLELEMENT_GUID As String = "GUID"
    Public Const XMLELEMENT_HASHGUID As String = "HashGUID"
    Public Const XMLELEMENT_VERSION As String = "Version"
    Public Const XMLELEMENT_OPERATOR As String = "Operator"
    Public Const XMLELEMENT_LANGUAGE As String = "Language"
    Public Const XMLELEMENT_PLATFORM As String = "PlatformType"
    Public Const XMLELEMENT_OSVERSION As String = "OSVersion"
    Public Const XMLELEMENT_CPUID As String = "CPUID"
    ''' <summary>
    ''' The App-prefixed names describe the application being reported, as distinct from the machine
    ''' fields above.
    ''' </summary>
    Public Const XMLELEMENT_APP As String = "Application"
    Public Const XMLELEMENT_APPLIC As String = "AppLicense"
    Public Const XMLELEMENT_APPTYPE As String = "AppType"
    Public Const XMLELEMENT_APPProfile As String = "AppProfile"
    Public Const XMLELEMENT_APPPIM As String = "AppPIM"
    Public Const XMLELEMENT_APPPBXRELEASE As String = "AppPBXRelease"
    Public Const XMLELEMENT_APPEDN As String = "AppEDN"
    'registeruser_in
    ' <REGISTERUSER_IN version="1.0"> 
    Public Const XMLELEMENT_REGISTERUSER_VERSION As String = "RegisterUser_In"
    ''' <summary>
    ''' Fields of the RegisterUser_In request: the user's own details here, and the company's
    ''' details from CompanyName on.
    ''' </summary>
    Public Const XMLELEMENT_USERSALUTATION As String = "UserSalutation"
    Public Const XMLELEMENT_USERLASTNAME As String = "UserLastName"
    Public Const XMLELEMENT_USERFIRSTNAME As String = "UserFirstName"
    Public Const XMLELEMENT_USERJOBTITLE As String = "UserJobTitle"
    Public Const XMLELEMENT_USEREMAIL As String = "UserEmail"
    Public Const XMLELEMENT_USEREMAILSUBS As String = "UserEmailSubscription"
    Public Const XMLELEMENT_USERPHONE As String = "UserPhone"
    Public Const XMLELEMENT_USERFAX As String = "UserFax"
    Public Const XMLELEMENT_COMPANYNAME As String = "CompanyName"
    Public Const XMLELEMENT_COMPANYADDRESS As String = "CompanyAddress"
    Public Const XMLELEMENT_COMPANYZIPCODE As String = "CompanyZipCode"
    Public Const XMLELEMENT_COMPANYCITY As String = "CompanyCity"
    Public Const XMLELEMENT_COMPANYSTATE As String = "CompanyState"
    Public Const XMLELEMENT_COMPANYCOUNTRY As String = "CompanyCountry"
    Public Const XMLELEMENT_COMPANYACTIVITYSECTOR As String = "CompanyActivitySector"
    Public Const XMLELEMENT_COMPANYSIZE As String = "CompanySize"
    Public Const XMLELEMENT_COMPANYPHONE As String = "CompanyPhone"
    Public Const XMLELEMENT_COMPANYFAX As String = "CompanyFax"

End Module
