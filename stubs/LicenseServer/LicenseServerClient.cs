// Stand-in for the licence server that issues licence keys, which can't be had.
// It always refuses: it is never available and gives no key.
namespace LicenseServer
{
    public class LicenseServerClient
    {
        public bool IsAvailable()
        {
            return false;
        }

        public string GetLicenseKey(string activationKey, int machineCode, string firstName, string lastName,
                                    string organisation, string jobTitle, string email)
        {
            return null;
        }
    }
}
