// Plain stand-in for MahApps.Metro's MetroWindow (MahApps.Metro is not served here): a plain WPF Window
// without the Metro chrome; 002 uses only Window members.
namespace MahApps.Metro.Controls
{
    public class MetroWindow : System.Windows.Window
    {
    }
}
