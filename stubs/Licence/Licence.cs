// Stand-in for the product's licence (licence.dll and the licence service), which tells the REST
// service whether SFB, RSSP and 1000-compatibility are licensed. No licence can be had here: the
// stand-in always refuses, so every feature reads as not licensed.
namespace Licence.StandIn
{
    public static class LicenceService
    {
        public static bool IsLicensed(string feature)
        {
            return false;
        }
    }
}
