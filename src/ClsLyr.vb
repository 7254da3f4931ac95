''' <summary>
''' The lyrics API's answer: {"error":false,"syncType":"LINE_SYNCED","lines":[...]}.
''' </summary>
Public Class ClsLyr
    <Newtonsoft.Json.JsonProperty("error")>
    Public Property _error As Boolean
    Public Property syncType As String
    Public Property lines As List(Of ClsLyrRow)
End Class
''' <summary>
''' One lyric row. The API sends startTimeMs as a string of digits, read here as milliseconds.
''' </summary>
Public Class ClsLyrRow
    Public Property words As String
    Public Property startTimeMs As Long
End Class
