''' <summary>
''' Callback signature carrying the six string fields of a clicked result item.
''' </summary>
Public Delegate Sub ResultItemClickedDelegate(ByVal strDate As String, ByVal strUser As String, ByVal strPCName As String, ByVal strLogonTime As String, ByVal strEntryTime As String, ByVal strCaption As String)
