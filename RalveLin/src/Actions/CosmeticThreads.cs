using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// The cosmetic thread lines that holes with a thread carry. A thread line is marked by the user
    /// data entry <see cref="UserDataKey"/>; its value "Hidden" marks a line drawn with the hidden line style.
    /// </summary>
    public static class CosmeticThreads
    {
        public const string UserDataKey = "RalveLin.CosmeticThread";

        /// <summary>True if the object is a thread line shown in drawings.</summary>
        public static bool IsDrawing(IGeoObject geoObject)
        {
            return geoObject?.UserData != null && geoObject.UserData.ContainsData(UserDataKey);
        }

        /// <summary>True if the thread line is hidden (drawn with the hidden line style).</summary>
        public static bool IsHidden(IGeoObject geoObject)
        {
            return IsDrawing(geoObject) && string.Equals(geoObject.UserData.GetData(UserDataKey) as string, "Hidden", StringComparison.Ordinal);
        }
    }
}
