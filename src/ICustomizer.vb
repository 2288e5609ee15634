''' <summary>
''' Application details used by the updater. GetInfo reads one item by infoIndex, and ReloadInfo
''' returns an Integer status.
''' </summary>
Public Interface ICustomizer
    ReadOnly Property AppVersion() As String

    'Key et valeur aocUpdate
    ReadOnly Property AppGUIDKey() As String
    ReadOnly Property AppGUIDValue() As String

    'Valeur a comparer dans le XML
    ReadOnly Property AppOperator() As String

    Function Initialize() As Boolean
    Function GetInfo(ByVal infoIndex As Integer) As String
    Function ReloadInfo() As Integer
End Interface
