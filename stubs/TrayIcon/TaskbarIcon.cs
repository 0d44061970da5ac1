// Plain stand-in for Hardcodet's WPF NotifyIcon (not served here): a TaskbarIcon element under the
// same XAML namespace with the members 002 sets; it shows no icon in the notification area.
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

[assembly: System.Windows.Markup.XmlnsDefinition("http://www.hardcodet.net/taskbar", "Hardcodet.Wpf.TaskbarNotification")]

namespace Hardcodet.Wpf.TaskbarNotification
{
    public class TaskbarIcon : FrameworkElement, IDisposable
    {
        public ImageSource IconSource { get; set; }
        public string ToolTipText { get; set; }
        public static readonly DependencyProperty DoubleClickCommandProperty =
            DependencyProperty.Register(nameof(DoubleClickCommand), typeof(ICommand), typeof(TaskbarIcon));
        public ICommand DoubleClickCommand
        {
            get => (ICommand)GetValue(DoubleClickCommandProperty);
            set => SetValue(DoubleClickCommandProperty, value);
        }
        public void Dispose() { Visibility = Visibility.Collapsed; }
    }
}
