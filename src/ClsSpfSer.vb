''' <summary>
''' The search API's answer: {"tracks":{"items":[...]}}.
''' </summary>
Public Class ClsSpfSer
    Public Property tracks As ClsSpfTracks
End Class
Public Class ClsSpfTracks
    Public Property items As List(Of ClsSpfAlb)
End Class
''' <summary>
''' One item of the search answer.
''' </summary>
Public Class ClsSpfAlb
    Public Property id As String
    Public Property name As String
    Public Property type As String
    Public Property popularity As Integer
    Public Property duration_ms As Long
End Class
