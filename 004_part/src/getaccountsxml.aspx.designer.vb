Partial Public Class getaccountsxml

End Class
