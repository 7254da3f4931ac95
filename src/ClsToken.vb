''' <summary>
''' The content of spp.json: the token sent as "Authorization: Bearer" to the search API.
''' </summary>
Public Class ClsToken
    Public Property accessToken As String
End Class
