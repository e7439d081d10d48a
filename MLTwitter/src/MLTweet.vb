''' <summary>
''' A fetched tweet as written to the JSON file that the recorder reads back.
''' </summary>
Public Class MLTweet
    Public Property Id As ULong
    Public Property Username As String
    Public Property DateTweeted As Date
    Public Property Text As String
End Class
