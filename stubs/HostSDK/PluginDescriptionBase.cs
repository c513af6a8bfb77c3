// Stand-in of the access-control host program's plug-in API (not the real one): helpers for plug-in
// descriptions.
using System;
using IXLAVO.Integration.Util;

namespace IXLAVO.Integriti.Integration.PluginDescriptionBase
{
    public static class EnumExtensions
    {
        /// <summary>"Name (display label)".</summary>
        public static string GetNameAndDescription(this Enum value)
        {
            return $"{value} ({EnumAttributes.Label(value)})";
        }
    }
}
