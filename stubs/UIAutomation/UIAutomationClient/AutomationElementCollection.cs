// Stands in for System.Windows.Automation.AutomationElementCollection of Windows' UIAutomationClient.dll.
using System.Collections;

namespace System.Windows.Automation
{
    public class AutomationElementCollection : ICollection, IEnumerable
    {
        private readonly AutomationElement[] _elements;

        internal AutomationElementCollection(AutomationElement[] elements) { _elements = elements; }

        public AutomationElement this[int index] { get { return _elements[index]; } }

        public int Count { get { return _elements.Length; } }

        public virtual object SyncRoot { get { return this; } }

        public virtual bool IsSynchronized { get { return false; } }

        public virtual void CopyTo(Array array, int index) { _elements.CopyTo(array, index); }

        public IEnumerator GetEnumerator() { return _elements.GetEnumerator(); }
    }
}
