/*
 * Outcomes of a license check or request, from network, service or input failures through
 * Processing to Registered and Expired.
 */
namespace cyrevan.UIAStudio.License
{
    public enum LicenseRequestState
    {
        None = 0,
        NetworkUnavailable = 1,
        WebServiceUnavailable = 2,
        InvalidUserInfomation = 3,
        InvalidInstanceInfomation = 4,
        UnknownUser = 5,
        Processing = 6,
        Registered = 7,
        Expired = 8,
    }
}
