/*
 * Defines a marker attribute for methods and, inside it, a static helper that formats a seconds
 * count as hh:mm:ss text.
 */
using System;

namespace LuaEngine
{
    public class ExposeMethodAttribute : Attribute
    {
        [ExposeMethod]
        public static string ConvertSecondsToTimeStamp(float seconds, string format = "hh:mm:ss")
        {
            // Seconds are truncated first, so 3725.9 gives 01:02:05 with the default format.
            int hours = ((int)seconds) / 3600;
            int minutes = ((int)seconds) % 3600 / 60;
            int secs = ((int)seconds) % 60;
            return format.Replace("hh", hours.ToString("D2")).Replace("mm", minutes.ToString("D2")).Replace("ss", secs.ToString("D2"));
        }
    }
}
