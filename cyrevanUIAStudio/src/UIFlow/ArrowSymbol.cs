/*
 * End-symbol choices: None at zero, then Arrow and Diamond.
 */
namespace cyrevan.UIAStudio.UIFlow
{
    public enum ArrowSymbol
    {
        None = 0,
        Arrow = 1,
        Diamond = 2,
    }
}
