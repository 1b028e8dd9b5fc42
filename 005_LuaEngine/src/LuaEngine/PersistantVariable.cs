using System;

namespace LuaEngine
{
    /// <summary>
    /// A script's variable kept in LiteDB; DeletedAt is set by a soft delete and null while current.
    /// </summary>
    public class PersistantVariable
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public object Value { get; set; }
        public string DataType { get; set; }
        public DateTime CreatedAt { get; set; }
        public DateTime UpdatedAt { get; set; }
        public DateTime? DeletedAt { get; set; }
    }
}
