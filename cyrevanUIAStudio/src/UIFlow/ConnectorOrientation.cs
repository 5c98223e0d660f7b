/*
 * Four sides, Left, Top, Right and Bottom, plus None at zero.
 */
namespace cyrevan.UIAStudio.UIFlow
{
    public enum ConnectorOrientation
    {
        None = 0,
        Left = 1,
        Top = 2,
        Right = 3,
        Bottom = 4,
    }
}
