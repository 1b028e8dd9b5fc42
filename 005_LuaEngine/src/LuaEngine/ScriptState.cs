using System;

namespace LuaEngine
{
    [Serializable]
    public class ScriptState
    {
        /// <summary>
        /// Id for Litedb
        /// </summary>
        public int Id { get; set; } = -1;
        /// <summary>
        /// Name of the Lua function the script defines, used together with Callback to decide how
        /// incoming data is passed to it.
        /// </summary>
        public string FunctionName { get; set; }
        public string Script { get; set; }
        /// <summary>
        /// Selects which data-received handler shape the script expects; None leaves it without a
        /// data callback.
        /// </summary>
        public AvailableCallbacks Callback { get; set; }
        
        /// <summary>
        /// Determines if the script should be prebuilt and added to the engine at startup
        /// </summary>
        public bool Enabled { get; set; } = true;

        /// <summary>
        /// Id of the script receiver in the Lua Data Provider in case the Script is created by the Lua Data Provider
        /// </summary>
        public int DataReceiverId { get; set; } = -1;
    }
}
