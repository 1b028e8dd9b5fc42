using System;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace LuaEngine
{
    /// <summary>
    /// Leaves Guid members out of the JSON, so a received object flattens to the values a script
    /// wants.
    /// </summary>
    public class IgnoreGuidsResolver : DefaultContractResolver
    {
        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            var property = base.CreateProperty(member, memberSerialization);
            if (property.PropertyType == typeof(Guid) || property.PropertyType == typeof(Guid?))
                property.Ignored = true;
            return property;
        }
    }
}
