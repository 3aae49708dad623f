' Stand-in for clsSecurityManager of the maker's security library NorvivexSecurityManager (the
' signed-in user of a sign-in service, not available here). Its user sees every channel and every
' folder: both clauses are empty, and the folder rights list is empty until a caller fills it.
Public Class clsSecurityManager
    Public m_UserInfo As New clsUserInfo

    ''' <summary>The channel clause that continues a WHERE; "" for every channel.</summary>
    Public Function GetChannels() As String
        Return ""
    End Function

    ''' <summary>The folder WHERE clause; "" for every folder.</summary>
    Public Function GetCartablAccessID() As String
        Return ""
    End Function

    Public Class clsUserInfo
        Public arCartabls As New List(Of clsCartablRight)
    End Class

    Public Class clsCartablRight
        Public m_sId As String
        Public m_bRead As Boolean
    End Class
End Class
