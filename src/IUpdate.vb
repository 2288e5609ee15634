''' <summary>
''' Update source contract. Handlers bind to the three events by name, so their names and signatures
''' must stay as declared. GetDownloadFileInfo returns a Long.
''' </summary>
Public Interface IUpdate
    'Declaration of the event raised when download is completed
    Event EvtDownloadInCompleted()

    'Declaration of the event raised when download starts
    Event EvtDownloadStart()

    'Declaration of the event raised when progess dowload is in progress
    Event EvtDownloadInProgress(ByVal percent As Integer)

    'Method for found update
    Function CheckForUpdate() As String

    'Method for update download
    Function DownloadCompleted() As String

    'Take a file
    Sub Download(ByVal sSrc As String, ByVal sLocalFile As String)

    'Download file Info
    Function GetDownloadFileInfo(ByVal sSrc As String) As Long
End Interface
