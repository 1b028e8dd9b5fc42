using NLua;
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace LuaEngine
{
    /// <summary>
    /// Conversions between Lua values, received payloads and objects a script can read.
    /// </summary>
    public static class Helpers
    {
        /// <summary>
        /// Copies a Lua table into a dictionary keyed by the keys' text. Nested tables are copied
        /// when recursive (a table already on the current path, such as _G._G, is given as its
        /// text instead); functions and other userdata are given as their text. A null table
        /// gives an empty dictionary.
        /// </summary>
        public static Dictionary<string, object> TableToDictionary(LuaTable table, bool recursive)
        {
            return TableToDictionary(table, recursive, new List<LuaTable>());
        }

        private static Dictionary<string, object> TableToDictionary(LuaTable table, bool recursive, List<LuaTable> path)
        {
            var dict = new Dictionary<string, object>();
            if (table == null)
                return dict;

            path.Add(table);
            var entry = table.GetEnumerator();
            while (entry.MoveNext())
            {
                var value = entry.Value;
                if (value is LuaTable child && recursive && !path.Any(p => p.Equals(child)))
                    value = TableToDictionary(child, true, path);
                else if (!(value == null || value is string || value is bool || value.GetType().IsPrimitive))
                    value = value.ToString();
                dict[entry.Key?.ToString() ?? ""] = value;
            }
            path.RemoveAt(path.Count - 1);
            return dict;
        }

        /// <summary>
        /// Parses JSON into an ExpandoObject (nested objects are ExpandoObjects, arrays lists), whose
        /// fields a Lua script reads as data.name or data["name"].
        /// </summary>
        public static ExpandoObject ConvertJsonToDynamic(string json)
        {
            return JsonConvert.DeserializeObject<ExpandoObject>(json, new ExpandoObjectConverter());
        }

        /// <summary>
        /// Parses an XML document into the same kind of object as ConvertJsonToDynamic, for example
        /// "&lt;a&gt;&lt;b&gt;1&lt;/b&gt;&lt;/a&gt;" gives a.b = "1"; attributes are named "@name".
        /// </summary>
        public static ExpandoObject ConvertXmlToDynamic(string xml)
        {
            return ConvertJsonToDynamic(JsonConvert.SerializeXNode(XDocument.Parse(xml)));
        }

        /// <summary>
        /// Removes the characters XML 1.0 does not allow.
        /// </summary>
        public static string CleanInvalidXmlChars(string text)
        {
            return Regex.Replace(text, @"[^\x09\x0A\x0D\x20-\uD7FF\uE000-\uFFFD]|[\uD800-\uDBFF](?![\uDC00-\uDFFF])|(?<![\uD800-\uDBFF])[\uDC00-\uDFFF]", string.Empty);
        }

        /// <summary>
        /// Numbers the fields from 1, as a Lua array is, so a script reads fields[1], fields[2], ...
        /// and fields.Count.
        /// </summary>
        public static Dictionary<int, string> ConvertWhiteDeLimitToObject(string[] fields)
        {
            var result = new Dictionary<int, string>();
            for (int i = 0; i < fields.Length; i++)
                result[i + 1] = fields[i];
            return result;
        }

        public static bool PortIsValid(int port)
        {
            return port > IPEndPoint.MinPort && port <= IPEndPoint.MaxPort;
        }

        public static bool AddressIsValid(IPAddress address)
        {
            return address != null && !address.Equals(IPAddress.None) && !address.Equals(IPAddress.IPv6None);
        }
    }
}
