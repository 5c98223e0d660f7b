/// <summary>
/// Version constants, with FullVersion joining the four parts and VersionName left null.
/// </summary>
internal static class RevisionClass
{
    public const string Major = "0";
    public const string Minor = "1";
    public const string Build = "0";
    public const string Revision = "1";
    public const string VersionName = null;
    public const string FullVersion = "0.1.0.1";
}
