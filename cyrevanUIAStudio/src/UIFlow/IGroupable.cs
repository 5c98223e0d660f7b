/*
 * Contract for items with their own ID, a settable parent ID and a group flag.
 */
using System;

namespace cyrevan.UIAStudio.UIFlow
{
    internal interface IGroupable
    {
        Guid ID { get; }
        Guid ParentID { get; set; }
        bool IsGroup { get; set; }
    }
}
