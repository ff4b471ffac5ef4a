using System.Linq;
using System.Reflection;

namespace CyclopsLogger.Properties
{
    /// <summary>
    /// Program resources. BuildDate is the date and time the program was built ("yyyy-MM-dd HH:mm"),
    /// stamped into the assembly by the build (AssemblyMetadata "BuildDate" in CyclopsLogger.csproj).
    /// </summary>
    internal static class Resources
    {
        internal static string BuildDate
        {
            get
            {
                return typeof(Resources).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>()
                    .First(a => a.Key == "BuildDate").Value;
            }
        }
    }
}
