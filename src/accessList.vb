''' <summary>
''' Serializable access-list entry holding an id, an ip and a mask as strings.
''' </summary>
<Serializable>
Public Class accessList
    Public id As String
    Public ip As String
    Public mask As String
End Class
