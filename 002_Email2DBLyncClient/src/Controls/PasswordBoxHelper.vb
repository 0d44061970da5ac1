Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
    ''' <summary>
    ''' Attached properties that bind a PasswordBox's text: with Attach True, typing updates Password and a
    ''' bound Password fills the box.
    ''' </summary>
    Public Class PasswordBoxHelper
        ''' <summary>
        ''' Attach defaults to False, and OnAttachChanged runs whenever its value changes. Only a
        ''' PasswordBox target is acted on; any other element ignores it.
        ''' </summary>
        Public Shared ReadOnly AttachProperty As DependencyProperty = DependencyProperty.RegisterAttached("Attach", GetType(Boolean), GetType(PasswordBoxHelper), New PropertyMetadata(False, AddressOf OnAttachChanged))
        ''' <summary>
        ''' Password binds two-way by default, so a binding on it writes back to its source whenever
        ''' BoxPasswordChanged calls SetPassword. Its default is the empty string rather than
        ''' Nothing.
        ''' </summary>
        Public Shared ReadOnly PasswordProperty As DependencyProperty = DependencyProperty.RegisterAttached("Password", GetType(String), GetType(PasswordBoxHelper), New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnPasswordChanged))

        Public Shared Function GetAttach(dp As DependencyObject) As Boolean
            Return CBool(dp.GetValue(AttachProperty))
        End Function
        Public Shared Sub SetAttach(dp As DependencyObject, value As Boolean)
            dp.SetValue(AttachProperty, value)
        End Sub
        Public Shared Function GetPassword(dp As DependencyObject) As String
            Return CStr(dp.GetValue(PasswordProperty))
        End Function
        Public Shared Sub SetPassword(dp As DependencyObject, value As String)
            dp.SetValue(PasswordProperty, value)
        End Sub

        Private Shared Sub OnAttachChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim pb As PasswordBox = TryCast(d, PasswordBox)
            If pb Is Nothing Then Exit Sub
            ' The handler is removed first, so setting Attach to False unsubscribes it and the box
            ' never holds more than one subscription of this handler.
            RemoveHandler pb.PasswordChanged, AddressOf BoxPasswordChanged
            If CBool(e.NewValue) Then AddHandler pb.PasswordChanged, AddressOf BoxPasswordChanged
        End Sub

        Private Shared Sub OnPasswordChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim pb As PasswordBox = TryCast(d, PasswordBox)
            ' When BoxPasswordChanged copies the box text into Password, this callback sees the
            ' same text and exits. Without that check it would set pb.Password again and raise
            ' PasswordChanged once more.
            If pb Is Nothing OrElse pb.Password = CStr(e.NewValue) Then Exit Sub
            pb.Password = CStr(e.NewValue)
        End Sub

        Private Shared Sub BoxPasswordChanged(sender As Object, e As RoutedEventArgs)
            Dim pb As PasswordBox = DirectCast(sender, PasswordBox)
            ' The handler is only ever attached to a PasswordBox, so the DirectCast holds. The box
            ' text goes into the attached Password and from there through the binding to the view
            ' model.
            SetPassword(pb, pb.Password)
        End Sub
    End Class
End Namespace
