''' <summary>
''' One account to fetch tweets for, with the id of the newest tweet already fetched.
''' </summary>
Public Class TwitterQuery
    Public Property Username As String
    Public Property GetSinceTweetId As Decimal
End Class
