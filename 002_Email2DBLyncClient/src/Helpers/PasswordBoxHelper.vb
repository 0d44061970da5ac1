Imports System.Windows
Imports System.Windows.Controls
Imports Email2DBLyncClient.Interfaces

Namespace Helpers

    ''' <summary>
    ''' Class to store the password box value as attached property.
    ''' To be used as wrapped parameter in the viewmodel -> cm.Action Password property. see xaml of loginview.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PasswordBoxHelper
        Implements IWrappedParameter(Of String)

        Private ReadOnly m_Source As PasswordBox

        ''' <summary>
        ''' old way to get the mvvm behavious back for the password box
        ''' modified from xaml interaction
        ''' didn't realize it came from .net4.5 so this helper was a workaround for anyone that doesnt upgrade to .net4.5
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly BoundPassword As DependencyProperty = DependencyProperty.RegisterAttached("BoundPassword", GetType(String), GetType(PasswordBoxHelper), New PropertyMetadata(String.Empty, AddressOf OnBoundPasswordChanged))
        ''' <summary>
        ''' Turns the PasswordChanged listener on or off. BoundPassword only flows into the box
        ''' while this is True.
        ''' </summary>
        Public Shared ReadOnly BindPassword As DependencyProperty = DependencyProperty.RegisterAttached("BindPassword", GetType(Boolean), GetType(PasswordBoxHelper), New PropertyMetadata(False, AddressOf OnBindPasswordChanged))
        ''' <summary>
        ''' A private per-box flag that is True only while a typed change is being pushed into
        ''' BoundPassword.
        ''' </summary>
        Private Shared ReadOnly UpdatingPassword As DependencyProperty = DependencyProperty.RegisterAttached("UpdatingPassword", GetType(Boolean), GetType(PasswordBoxHelper), New PropertyMetadata(False))

        ''' <summary>
        ''' Read live on each access, so it returns the box's current text. It returns an empty
        ''' string when no box was given.
        ''' </summary>
        Public ReadOnly Property Value As String Implements IWrappedParameter(Of String).Value
            Get
                Return If(Me.m_Source Is Nothing, String.Empty, Me.m_Source.Password)
            End Get
        End Property

        Public Sub New(ByVal Source As PasswordBox)
            Me.m_Source = Source
        End Sub

        Private Shared Sub OnBoundPasswordChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim PB As PasswordBox = TryCast(d, PasswordBox)
            If d Is Nothing Then Exit Sub
            ' Until BindPassword is True on the box, bound values are never copied into it.
            If PasswordBoxHelper.GetBindPassword(d) = False Then Exit Sub

            ' The handler is detached while PB.Password is written, so the write does not raise
            ' HandlePasswordChanged and push the same value back. It is always reattached, even
            ' when the write is skipped.
            RemoveHandler PB.PasswordChanged, AddressOf PasswordBoxHelper.HandlePasswordChanged

            Dim NewPwd As String = CStr(e.NewValue)

            ' Skipped when the change came from the box itself, because the box already holds this
            ' text.
            If Not PasswordBoxHelper.GetUpdatingPassword(PB) Then PB.Password = NewPwd

            AddHandler PB.PasswordChanged, AddressOf PasswordBoxHelper.HandlePasswordChanged
        End Sub

        Private Shared Sub OnBindPasswordChanged(ByVal dp As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            ' when the BindPassword attached property is set on a PasswordBox,
            ' start listening to its PasswordChanged event

            Dim PB As PasswordBox = TryCast(dp, PasswordBox)
            If PB Is Nothing Then Exit Sub

            Dim bWasBound As Boolean = CBool(e.OldValue)
            Dim bNeedToBind As Boolean = CBool(e.NewValue)

            ' The old subscription is removed before a new one is added, so a box has at most one
            ' PasswordChanged handler from this class.
            If bWasBound Then RemoveHandler PB.PasswordChanged, AddressOf PasswordBoxHelper.HandlePasswordChanged

            If bNeedToBind Then AddHandler PB.PasswordChanged, AddressOf PasswordBoxHelper.HandlePasswordChanged

        End Sub

        ''' <summary>
        ''' Runs on each keystroke. The flag is set around the write because OnBoundPasswordChanged
        ''' runs inside SetBoundPassword, and the flag makes it leave the box's text alone.
        ''' </summary>
        Private Shared Sub HandlePasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim PB As PasswordBox = TryCast(sender, PasswordBox)

            ' set a flag to indicate that we're updating the password
            PasswordBoxHelper.SetUpdatingPassword(PB, True)
            ' push the new password into the BoundPassword property
            PasswordBoxHelper.SetBoundPassword(PB, PB.Password)
            ' Cleared afterwards so that later writes from the view model reach the box again.
            PasswordBoxHelper.SetUpdatingPassword(PB, False)
        End Sub

        Public Shared Sub SetBindPassword(ByVal dp As DependencyObject, ByVal value As Boolean)
            dp.SetValue(PasswordBoxHelper.BindPassword, value)
        End Sub
        Public Shared Function GetBindPassword(ByVal dp As DependencyObject) As Boolean
            Return CBool(dp.GetValue(PasswordBoxHelper.BindPassword))
        End Function

        Public Shared Function GetBoundPassword(ByVal dp As DependencyObject) As String
            Return DirectCast(dp.GetValue(PasswordBoxHelper.BoundPassword), String)
        End Function
        Public Shared Sub SetBoundPassword(ByVal dp As DependencyObject, ByVal value As String)
            dp.SetValue(PasswordBoxHelper.BoundPassword, value)
        End Sub
        Private Shared Function GetUpdatingPassword(ByVal dp As DependencyObject) As Boolean
            Return CBool(dp.GetValue(PasswordBoxHelper.UpdatingPassword))
        End Function
        Private Shared Sub SetUpdatingPassword(ByVal dp As DependencyObject, ByVal value As Boolean)
            dp.SetValue(PasswordBoxHelper.UpdatingPassword, value)
        End Sub

    End Class
End Namespace
