// Stands in for System.Windows.Automation.Condition of Windows' UIAutomationClient.dll. Only TrueCondition
// exists here, so every element a search reaches matches.
namespace System.Windows.Automation
{
    public abstract class Condition
    {
        public static readonly Condition TrueCondition = new Always();

        internal Condition() { }

        private sealed class Always : Condition { }
    }
}
