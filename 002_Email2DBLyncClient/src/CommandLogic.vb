' Three ICommand implementations for WPF bindings. DelegateCommand runs a parameterless delegate
' with an optional parameterless condition. RelayCommand passes the command parameter to an action
' and reports a fixed enabled state. RelayCommand(Of T) casts the parameter to T for both the
' action and an optional predicate. Every CanExecuteChanged subscription is forwarded to
' CommandManager.RequerySuggested, so WPF re-queries CanExecute when CommandManager raises that
' event.
Imports System.Windows.Input

Public Class DelegateCommand
    Implements ICommand

    Public Delegate Sub CommandDelegate()
    Public Delegate Function CommandCanExecuteDelegate() As Boolean
    ''' <summary>
    ''' Execute invokes this without a null check, so a delegate must be supplied.
    ''' </summary>
    Private _command As CommandDelegate
    Private _canExecute As CommandCanExecuteDelegate

    ' Constructor 1:
    ' For commands that can always execute
    Public Sub New(commandDelegate As CommandDelegate)
        _command = commandDelegate
        _canExecute = Nothing
    End Sub

    ' Constructor 2: For commands that need a condition
    Public Sub New(commandDelegate As CommandDelegate,
        canExecuteDelegate As CommandCanExecuteDelegate)
        _command = commandDelegate
        _canExecute = canExecuteDelegate
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' With no condition the command is always enabled; the command parameter is ignored in
        ' either case.
        If _canExecute Is Nothing Then
            Return True
        End If
        Return _canExecute.Invoke()
    End Function

    ' Automatically use CommandManager's RequerySuggested event
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(sender As Object, e As EventArgs)
            CanExecute(sender)
        End RaiseEvent
    End Event

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _command.Invoke()
    End Sub

End Class


Public Class RelayCommand
    Implements ICommand
    Private ReadOnly _execute As Action(Of Object) = Nothing
    ''' <summary>
    ''' ReadOnly and set only by the constructor, so CanExecute returns the constructor's value for
    ''' the life of the command.
    ''' </summary>
    Private ReadOnly _canExecute As Boolean = Nothing
    Public Sub New(ByVal execute As Action(Of Object))
        ' Commands built this way can always execute.
        Me.New(execute, True)
    End Sub

    Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Boolean)
        ' A null action is rejected here so that Execute can call it directly.
        If execute Is Nothing Then
            Throw New ArgumentNullException(NameOf(execute))
        End If

        _execute = [execute]
        _canExecute = canExecute
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return _canExecute
    End Function

    Public Custom Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(sender As Object, e As EventArgs)

        End RaiseEvent
    End Event

    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
        _execute(parameter)
    End Sub

    Public Sub RaiseCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

End Class

Public Class RelayCommand(Of T)

    Implements ICommand

    Private ReadOnly _execute As Action(Of T)

    ''' <summary>
    ''' Optional; when it is Nothing, CanExecute returns the stored IsEnabled value instead of
    ''' evaluating anything.
    ''' </summary>
    Private ReadOnly _canExecute As Func(Of T, Boolean)

    ''' <summary>
    ''' Holds the last predicate result. With no predicate it starts True and changes only when IsEnabled is set.
    ''' </summary>
    Private m_IsEnabled As Boolean

    Public Property IsEnabled As Boolean
        Get
            Return m_IsEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Assigns only on a change and raises no notification; the UI sees the new value the
            ' next time WPF calls CanExecute.
            If Not value = m_IsEnabled Then
                m_IsEnabled = value
            End If
        End Set
    End Property

    Public Sub New(execute As Action(Of T))

        Me.New(execute, Nothing)
        ' Set after the chained constructor, because that constructor leaves m_IsEnabled at its
        ' default False. Calling the two-argument constructor with a Nothing predicate therefore
        ' starts the command disabled.
        m_IsEnabled = True
    End Sub

    Public Sub New(execute As Action(Of T), canExecute As Func(Of T, Boolean))

        If execute Is Nothing Then
            Throw New ArgumentNullException(NameOf(execute))
        End If

        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' DirectCast needs the parameter to already be a T; a parameter of another type raises
        ' InvalidCastException.
        _execute.Invoke(DirectCast(parameter, T))
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        If _canExecute IsNot Nothing Then
            ' Each query stores the predicate's result in IsEnabled, so reading IsEnabled
            ' afterwards gives the answer for the last parameter checked.
            Me.IsEnabled = _canExecute.Invoke(DirectCast(parameter, T))
        End If
        Return Me.IsEnabled
    End Function

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            ' Handlers are attached to RequerySuggested, so IsEnabled changes reach the UI
            ' on the next requery.
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(sender As Object, e As EventArgs)
            ' Asks CommandManager to raise RequerySuggested, so every command subscribed to it
            ' re-evaluates CanExecute, not just this one.
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Sub RaiseCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub
End Class
