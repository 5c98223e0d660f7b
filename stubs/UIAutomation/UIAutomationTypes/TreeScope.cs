// Stands in for System.Windows.Automation.TreeScope of Windows' UIAutomationTypes.dll.
namespace System.Windows.Automation
{
    [Flags]
    public enum TreeScope
    {
        Element = 0x1,
        Children = 0x2,
        Descendants = 0x4,
        Parent = 0x8,
        Ancestors = 0x10,
        Subtree = Element | Children | Descendants,
    }
}
