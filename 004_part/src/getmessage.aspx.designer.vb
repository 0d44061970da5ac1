Partial Public Class getmessage

End Class
