/*
 * Three license failure reasons with fixed values: invalid key 0, invalid date 1, expired 2.
 */
namespace ComponentPro.Licensing.Telnet
{
    public enum UltimateLicenseExceptionStatus
    {
        InvalidKey = 0,
        InvalidDate = 1,
        LicenseExpired = 2
    }
}
