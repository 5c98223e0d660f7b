// Stands in for System.Windows.Automation.AutomationElementCollection of Windows' UIAutomationClient.dll.
using System.Collections;

namespace System.Windows.Automation
{
    /// <summary>
    /// Only enumeration is offered here; the real class also has Count and an indexer.
    /// </summary>
    public class AutomationElementCollection : IEnumerable
    {
        private readonly AutomationElement[] _elements;

        internal AutomationElementCollection(AutomationElement[] elements) { _elements = elements; }

        public IEnumerator GetEnumerator() { return _elements.GetEnumerator(); }
    }
}
