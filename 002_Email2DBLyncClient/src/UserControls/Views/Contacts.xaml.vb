Imports System.Windows.Controls

Namespace UserControls.Views
    ''' <summary>
    ''' Interaction logic for Contacts.xaml
    ''' </summary>
    Partial Public Class Contacts
        Inherits UserControl
        ''' <summary>
        ''' The view has no code-behind logic; everything it shows comes from its XAML.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
