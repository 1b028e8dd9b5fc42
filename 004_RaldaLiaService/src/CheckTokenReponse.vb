Public Class CheckTokenReponse
  Public isSuccess As Boolean = False
  Public Message As String = ""
End Class
