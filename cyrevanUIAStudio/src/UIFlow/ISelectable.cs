/*
 * Contract for items whose selected state can be read and set.
 */
namespace cyrevan.UIAStudio.UIFlow
{
    internal interface ISelectable
    {
        bool IsSelected { get; set; }
    }
}
