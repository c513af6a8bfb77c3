// Stand-in of the access-control host program's plug-in API (not the real one): its licence checks.
// There is no licence server here, so every check refuses, by throwing, as a licence server does when
// it grants nothing. Nothing passes them.
using System.ComponentModel;
using IXLAVO.Integriti.Integration.Interface;

namespace IXLAVO.Integration.Util
{
    public static class LicenseHelper
    {
        public static void ValidateLicense(IHostInterface host, int requiredVersion, bool showMessage)
        {
            throw new LicenseException(typeof(LicenseHelper), host, $"No licence for version {requiredVersion}: refused.");
        }
    }

    public static class ApplicationHideHelper
    {
        public static void SetAppHiddenState(IHostInterface host, int requiredVersion, bool hidden)
        {
            throw new LicenseException(typeof(ApplicationHideHelper), host, $"No licence for version {requiredVersion}: refused.");
        }
    }
}

namespace IXLAVO.Integration.BuiltAdaptor
{
    public class ApplicationConfigTool
    {
        public void EnsureIntegrationCodeAreIntegritiClientCode(int requiredVersion, bool showMessage)
        {
            throw new LicenseException(typeof(ApplicationConfigTool), this, $"No licence for version {requiredVersion}: refused.");
        }
    }
}
