''' <summary>
''' Exception type whose three constructors forward nothing, a message, or a message plus inner
''' exception to Exception.
''' </summary>
Public Class InvalidLyncCredentials
    Inherits Exception

    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal MessageEx As String)
        MyBase.New(MessageEx)
    End Sub

    Sub New(ByVal MessageEx As String, ByVal InnerEx As Exception)
        MyBase.New(MessageEx, InnerEx)
    End Sub

End Class
