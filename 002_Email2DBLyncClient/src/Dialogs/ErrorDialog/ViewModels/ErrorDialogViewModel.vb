' View model for the error dialog. It is built from an ErrorLogEvent and fills in a fixed title,
' the event's message as the header, a warning icon and the exception text. All of these are plain
' properties with no change notification, so the view reads whatever they hold when it binds.
Imports System.Windows

Namespace Dialogs.ErrorDialog.ViewModels
Public Class ErrorDialogViewModel

    Private m_ErrorDialogTitle As String
    Public Property ErrorDialogTitle() As String
        Get
            Return m_ErrorDialogTitle
        End Get
        Set(value As String)
            m_ErrorDialogTitle = value
        End Set
    End Property

    Private m_ImagePath As String
    Public Property ImagePath() As String
        Get
            Return m_ImagePath
        End Get
        Set(value As String)
            m_ImagePath = value
        End Set
    End Property

    Private m_ImageVisible As Visibility
    Public Property ImageVisible() As Visibility
        Get
            Return m_ImageVisible
        End Get
        Set(value As Visibility)
            m_ImageVisible = value
        End Set
    End Property

    Private m_ErrorMessageHeader As String
    Public Property ErrorMessageHeader() As String
        Get
            Return m_ErrorMessageHeader
        End Get
        Set(value As String)
            m_ErrorMessageHeader = value
        End Set
    End Property

    Private m_ErrorExceptionText As String
    Public Property ErrorExceptionText() As String
        Get
            Return m_ErrorExceptionText
        End Get
        Set(value As String)
            m_ErrorExceptionText = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the icon in DisplayErrorMessageImage. None, or any value without a case, clears
    ''' ImagePath and hides the image.
    ''' </summary>
    Enum ErrorDialogImage
        None
        Critical
        Warning
        Information
        Question
    End Enum

    Public Sub New(ByVal ErrLogEvent As ErrorLogEvent)
        ErrorDialogTitle = "Error - Email2DB Lync Client"
        ErrorMessageHeader = ErrLogEvent.ErrorMessage
        ' The warning icon is used regardless of what the event contains.
        DisplayErrorMessageImage(ErrorDialogImage.Warning)
        ' ExceptionDetail is read as Object, so it may hold either a string or an exception.
        ErrorExceptionText = GetExceptionDetailsFromObject(ErrLogEvent.ExceptionDetail)

    End Sub

    Private Sub DisplayErrorMessageImage(ByVal ImageIncluded As ErrorDialogImage)
        Select Case ImageIncluded
            Case ErrorDialogImage.Critical
                ImagePath = "pack://application:,,,/Images/critical.ico"
                ImageVisible = Visibility.Visible
            Case ErrorDialogImage.Information
                ImagePath = "pack://application:,,,/Images/info.ico"
                ImageVisible = Visibility.Visible
            Case ErrorDialogImage.Warning
                ImagePath = "pack://application:,,,/Images/warning.ico"
                ImageVisible = Visibility.Visible
            Case ErrorDialogImage.Question
                ImagePath = "pack://application:,,,/Images/help.ico"
                ImageVisible = Visibility.Hidden
            Case Else
                ImagePath = String.Empty
                ImageVisible = Visibility.Hidden

        End Select
    End Sub

    ''' <summary>
    ''' A String is returned unchanged. Nothing gives "Unknown error", because it is not a String
    ''' and CType(Nothing, Exception) yields Nothing. Any other type fails the cast, and the text of
    ''' the caught InvalidCastException is returned instead.
    ''' </summary>
    Private Function GetExceptionDetailsFromObject(ByVal ExceptionObj As Object) As String
        Try
            If TypeOf (ExceptionObj) Is String Then
                Return CType(ExceptionObj, String)
            Else
                Dim ex As Exception = CType(ExceptionObj, Exception)

                If ex IsNot Nothing Then
                    Return ex.ToString()
                Else
                    Return "Unknown error"
                End If
            End If
        Catch e As Exception
            Return e.ToString()
        End Try
    End Function

End Class
End Namespace
