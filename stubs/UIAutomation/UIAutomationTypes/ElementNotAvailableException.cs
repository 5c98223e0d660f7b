// Stands in for System.Windows.Automation.ElementNotAvailableException of Windows' UIAutomationTypes.dll:
// thrown when an element's window is gone.
namespace System.Windows.Automation
{
    [Serializable]
    public class ElementNotAvailableException : SystemException
    {
        public ElementNotAvailableException() : base("The element is not available.") { }
    }
}
