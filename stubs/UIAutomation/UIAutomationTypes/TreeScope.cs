// Stands in for System.Windows.Automation.TreeScope of Windows' UIAutomationTypes.dll.
namespace System.Windows.Automation
{
    [Flags]
    public enum TreeScope
    {
        Children = 0x2,
    }
}
