/*
 * Lists three server choices; LIVE is 0, so it is the default.
 */
namespace Core.Cloud
{
    public enum ServerType
    {
        LIVE,
        BETA,
        LOCAL
    }
}
