' Stand-in for clsUsers of the maker's security library NorvivexSecurityManager, which is not
' available here. The library only creates it.
Public Class clsUsers
End Class
