' Stand-in for the maker's update server (the network request behind the designer's update
' check, DesignerUtil.RequestUpdate). The real server can't be reached or had here: this one
' always refuses, so no newer version and no licence key ever come back.

''' <summary>
''' 更新サーバ (代替): 常に拒否します。
''' </summary>
Public Class UpdateServer

    ''' <summary>
    ''' Would send the serial number, the running version and the survey flag, and answer with
    ''' "version", "message" and "license_key". The stand-in always refuses: Nothing.
    ''' </summary>
    Public Shared Function Request(ByVal serialNo As String, ByVal version As String, ByVal enquete As Boolean) As Hashtable
        Return Nothing
    End Function

End Class
