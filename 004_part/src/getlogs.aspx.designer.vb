Partial Public Class getlogs

End Class
