/*
 * Hosts one NLua interpreter that user scripts are loaded into, and hands data arriving on
 * registered receive channels to the Lua functions of enabled scripts, chosen by each script's
 * callback kind and receiver id. The constructor imports CLR namespaces, then replaces import with
 * a no-op, and then exposes engine methods as Lua globals so scripts can call back in to set
 * packager metadata, send on a channel, query GPIO state, log, raise email events and keep
 * persistent variables. Rx_DataReceived, ProcessRuleLuaFunction and the timer-driven
 * SetMetadataTable take a lock on the Lua state, which is also the lock object, so those Lua calls
 * run one at a time. Delayed metadata writes are tracked by identifier in a timer dictionary: a
 * newer schedule under the same identifier disposes the older timer, and a timer's write is
 * applied only while its identifier is still registered. Persistent variables live in a LiteDB
 * file that is opened and closed on each call, and deletion only stamps DeletedAt.
 */
using NLua;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.Text;
using System.IO;
using Newtonsoft.Json;
using System.Reflection;
using System.Text.RegularExpressions;
using RaldaLiaPrototypes;
using Newtonsoft.Json.Serialization;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;
using System.Threading;
using Sys = System;
using System.Dynamic;
using log4net;
using LiteDB;




namespace LuaEngine
{
    public class Engine : IDisposable
    {
        /// <summary>
        /// Receive channels keyed by Id. It is filled by AddReceiver, where an Id of -1 is replaced
        /// by the next free one. Send and the GPI/GPO lookups search it, and Dispose disconnects
        /// every entry.
        /// </summary>
        private Dictionary<int, IDataChannelReceive> dataChannelReceives = new Dictionary<int, IDataChannelReceive>();
        /// <summary>
        /// Metadata targets keyed by Id for SetMetadata and SetMetadataTable. AddPackager
        /// overwrites any packager already stored under the same Id.
        /// </summary>
        private Dictionary<int, IPackager> packagers = new Dictionary<int, IPackager>();
        /// <summary>
        /// Loaded scripts keyed by Id. AddScript keeps each FunctionName unique among entries, and
        /// Rx_DataReceived picks scripts from here by Enabled, DataReceiverId and Callback.
        /// </summary>
        private Dictionary<int, ScriptState> scripts = new Dictionary<int, ScriptState>();
        /// <summary>
        /// Public, so it can be changed before the persistent-variable methods run. Each of those
        /// methods opens this file anew and closes it again.
        /// </summary>
        public string databaseFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "raldalia.db");
        /// <summary>
        /// Pending delayed metadata writes keyed by identifier, guarded by locking the dictionary
        /// itself. An entry's presence is what lets the matching SetMetadata or SetMetadataTable
        /// call apply its write; removing the entry suppresses that write.
        /// </summary>
        private Dictionary<string, Timer> activeTimers = new Dictionary<string, Timer>();

        /// <summary>
        /// Static, so one logger is shared by every Engine instance.
        /// </summary>
        public static ILog Logger { get; set; }

        /// <summary>
        /// The single interpreter holding every loaded script's globals. It doubles as the lock
        /// that serializes Lua calls coming from receive events, rule evaluation and delayed
        /// metadata timers.
        /// </summary>
        private readonly NLua.Lua state;
        /// <summary>
        /// Gates Rx_DataReceived and ProcessRuleLuaFunction only. It is false until set, so
        /// incoming data is dropped and rule functions are skipped until then. RunScript, the
        /// startup and shutdown hooks and the registered functions ignore it.
        /// </summary>
        public bool EngineEnabled;

        //event used to update main window with latest logs from all datachannels
        public event EventHandler<LiveLogEventArgs> DataReceivedLogEvent;
        //event used to send emails 
        public event EventHandler<EmailEventArgs> EmailEvent;
        //event used to log new info from lua engine
        public event EventHandler<object> LuaDebugMessage;

        /// <summary>
        /// The order of steps matters here. LoadCLRPackage supplies import, each requested
        /// namespace is imported while import still works, and only then is import overwritten so
        /// script chunks loaded later cannot pull in further namespaces.
        /// </summary>
        public Engine(params string[] Libraries)
        {
            state = new NLua.Lua(true);
            // Strings crossing between .NET and Lua are encoded as UTF-8, which matches the UTF-8
            // decoding used on received data.
            state.State.Encoding = System.Text.Encoding.UTF8;
            state.LoadCLRPackage();
            state.DoString("import ('LuaEngine')", "chunk");

            // A params array is empty rather than null when no names are passed, so this check
            // only matters when a caller passes null explicitly.
            if (Libraries != null)
            {
                // Each name is spliced into its own chunk. For example, "System.IO" runs import
                // ('System.IO').
                foreach (var l in Libraries)
                    state.DoString($"import ('{l}')", "chunk");
            }

            //remove import from scripts, only way to load was done on startup
            state.DoString("import = function () end", "chunk");

            // Each Lua global is bound to the Engine method of the same name, looked up by
            // reflection. Type.GetMethod(string) throws AmbiguousMatchException when a name is
            // overloaded, so these registered methods must each stay a single overload.
            state.RegisterFunction("SetMetadata", this, typeof(Engine).GetMethod("SetMetadata"));
            state.RegisterFunction("SetMetadataTable", this, typeof(Engine).GetMethod("SetMetadataTable"));
            state.RegisterFunction("SetMetadataTableWithDelay", this, typeof(Engine).GetMethod("SetMetadataTableWithDelay"));
            state.RegisterFunction("SetMetadataWithDelay", this, typeof(Engine).GetMethod("SetMetadataWithDelay"));
            state.RegisterFunction("Send", this, typeof(Engine).GetMethod("Send"));
            state.RegisterFunction("CancelSetMetadataWithDelay", this, typeof(Engine).GetMethod("CancelSetMetadataWithDelay"));
            state.RegisterFunction("GetGPI", this, typeof(Engine).GetMethod("GetGPI"));
            state.RegisterFunction("GetGPO", this, typeof(Engine).GetMethod("GetGPO"));
            state.RegisterFunction("GetCFGGPO", this, typeof(Engine).GetMethod("GetCFGGPO"));
            state.RegisterFunction("Log", this, typeof(Engine).GetMethod("Log"));

            state.RegisterFunction("Email", this, typeof(Engine).GetMethod("Email"));

            state.RegisterFunction("LoadOrCreatePersistantVariable", this, typeof(Engine).GetMethod("LoadOrCreatePersistantVariable"));
            state.RegisterFunction("UpdatePersistantVariable", this, typeof(Engine).GetMethod("UpdatePersistantVariable"));
            state.RegisterFunction("DeletePersistantVariable", this, typeof(Engine).GetMethod("DeletePersistantVariable"));

        }


        /// <summary>
        /// Runs the enabled script whose FunctionName matches "onstart" in any casing, under the
        /// state lock. Exceptions thrown inside the Lua function are not caught here and reach the
        /// caller.
        /// </summary>
        public void RunStartUpScript()
        {
            lock (state)
            {
                if (scripts.Values.Where(s => s.Enabled && s.FunctionName.Equals("onstart", StringComparison.OrdinalIgnoreCase)).Any())
                {
                    // The lookup uses the stored FunctionName, not the literal "onstart". A script
                    // saved as "OnStart" is matched case-insensitively above and then fetched from
                    // Lua as "OnStart".
                    using (LuaFunction onstart = state.GetFunction(scripts.Values.First(s => s.Enabled && s.FunctionName.Equals("onstart", StringComparison.OrdinalIgnoreCase)).FunctionName))
                    {
                        if (onstart != null)
                        {
                            // Three empty strings fill the first three positional parameters, so
                            // an onstart function written with data-callback parameters sees empty
                            // strings instead of nil.
                            onstart.Call("", "", "");
                        }
                        else
                        {
                            Logger.Info("Startup function not found.");
                        }
                    }
                }
                else
                {
                    Logger.Info("No startup scripts enabled or found.");
                }
            }
        }

        /// <summary>
        /// Mirrors RunStartUpScript for "onstop", but takes no lock on the state and writes its
        /// messages to the console rather than the logger.
        /// </summary>
        public void RunShutdown()
        {
            if (scripts.Values.Where(s => s.Enabled && s.FunctionName.Equals("onstop", StringComparison.OrdinalIgnoreCase)).Any())
            {
                using (LuaFunction onstop = state.GetFunction(scripts.Values.First(s => s.Enabled && s.FunctionName.Equals("onstop", StringComparison.OrdinalIgnoreCase)).FunctionName))
                {
                    if (onstop != null)
                    {
                        onstop.Call("","","");
                    }
                    else
                    {
                        Sys.Console.WriteLine("Shutdown function not found.");
                    }
                }
            }
            else
            {
                Sys.Console.WriteLine("No onstop scripts enabled or found.");
            }
        }

        #region from engine API  

        /// <summary>
        /// Disconnects every receiver first so no new data arrives, then disposes pending timers
        /// under the timer lock. The Lua state is disposed last, under its own lock, so a Lua call
        /// already running finishes before the interpreter goes away.
        /// </summary>
        public void Dispose()
        {
            foreach (var rx in dataChannelReceives.Values)
                rx?.Disconnect();

            lock (activeTimers)
            foreach (var timer in activeTimers.Values)
                timer?.Dispose();

            lock (state) state?.Dispose();
        }

        /// <summary>
        /// Returns only records whose DeletedAt is null, so soft-deleted variables are left out.
        /// The database is opened and closed for this one query.
        /// </summary>
        public List<PersistantVariable> GetAllCurrentVariables()
        {
            using (var liteDB = new LiteDatabase(databaseFilePath))
            {
                var persistantVariablesCollection = liteDB.GetCollection<PersistantVariable>("persistantVariables");
                return persistantVariablesCollection.Find(v => v.DeletedAt == null).ToList();
            }
            
        }
        /// <summary>
        /// Assigns an Id when it is -1 and rejects a duplicate Id or FunctionName. It then runs the
        /// script text so its functions become Lua globals, and stores the script only if that
        /// chunk ran without throwing.
        /// </summary>
        public void AddScript(ScriptState script)
        {
            if (script.Id == -1)
            {
                script.Id = GetNextScriptId();
            }

            if (scripts.ContainsKey(script.Id))
                throw new ArgumentException("Script with that Id already added");

            // This comparison is ordinal and case-sensitive, while RunScript and the startup and
            // shutdown hooks match names ignoring case. "OnStart" and "onstart" can therefore both
            // be added, and those lookups take whichever the dictionary enumerates first.
            if (scripts.Values.Any(s => s.FunctionName==script.FunctionName))
                throw new ArgumentException("Non-unique function name submitted for script");

            // Any top-level statements in the script run now, once, in the shared global
            // environment, so a function defined here replaces an existing global of the same
            // name.
            state.DoString(script.Script, "chunk");

            scripts[script.Id] = script;
        }

        /// <summary>
        /// Walks a dot-separated path from _G and converts the table it ends on. For
        /// "utils.string1" it reads _G["utils"] and then that table's "string1". Empty segments, as
        /// in "utils..string1" or an empty path, are skipped, so "" yields _G itself. A missing or
        /// non-table segment stops the walk with a null table, which is then passed to
        /// Helpers.TableToDictionary.
        /// </summary>
        public Dictionary<string, object> GetLuaTableContents(string path)
        {
            lock (state)
            {
                // Split the path by '.' and traverse through the tables
                string[] keys = path.Split('.');  // Split by period for dot notation
                LuaTable currentTable = state.GetTable("_G"); // Start from global table

                // Traverse the path (e.g., "utils" then "string1")
                foreach (var key in keys)
                {
                    if (string.IsNullOrWhiteSpace(key)) continue;

                    currentTable = currentTable[key] as LuaTable;
                    if (currentTable == null)
                    {
                        break;
                    }
                }

                var tabledict = Helpers.TableToDictionary(currentTable, true);

                return tabledict;
            }
        }

        /// <summary>
        /// Converts the whole global table to indented JSON. Unlike GetLuaTableContents, it takes
        /// no lock on the state.
        /// </summary>
        public string GetLuaGlobals()
        {
            var globals = state.GetTable("_G");
            var tabledict = Helpers.TableToDictionary(globals, true);

            return JsonConvert.SerializeObject(tabledict, Formatting.Indented);
        }

        /// <summary>
        /// An unknown id is ignored. The Lua global is replaced with an empty function rather than
        /// set to nil, so code that still calls it by name gets a harmless no-op. Removing the
        /// dictionary entry stops any further dispatch to it.
        /// </summary>
        public void RemoveScript(int id)
        {
            if (!scripts.ContainsKey(id))
                return;

            var s = scripts[id];

            // The stored name is spliced into the chunk. For example, "onData" becomes onData =
            // function () end.
            state.DoString($"{s.FunctionName} = function () end", "chunk");

            scripts.Remove(id);
        }

        /// <summary>
        /// Assigns an Id when it is -1, rejects a duplicate Id, and allows at most one channel
        /// whose exact runtime type is AxiaRxDataChannel, because a subclass does not match
        /// GetType(). The channel is stored before its DataReceived event is wired to the
        /// dispatcher.
        /// </summary>
        public void AddReceiver(IDataChannelReceive rx)
        {
            if (rx.Id == -1)
            {
                rx.Id = GetNextDatachannelId();
            }

            if (dataChannelReceives.ContainsKey(rx.Id))
                throw new ArgumentException("DataChannelReceive with that Id already added");
            // if adding an axia rx then check to make sure we don't have another!
            if (rx.GetType() == typeof(AxiaRxDataChannel)) {
                if (dataChannelReceives.Values.Any(arx => arx.GetType() == typeof(AxiaRxDataChannel)))
                {
                    throw new ArgumentException("Lua Engine currently only supports 1 Axia device");
                }
            }

            dataChannelReceives[rx.Id] = rx;

            rx.DataReceived += Rx_DataReceived;
        }

        /// <summary>
        /// Passes straight through to the interpreter without taking the state lock. The returned
        /// LuaFunction is the caller's to dispose.
        /// </summary>
        public LuaFunction GetFunction(string name)
        {
            return state.GetFunction(name);
        }


        /// <summary>
        /// Next Id is the largest existing key plus one, or 1 when there are none. Keys {1, 4} give
        /// 5, so gaps left by removals are not refilled.
        /// </summary>
        public int GetNextDatachannelId()
        {
            if (dataChannelReceives.Count <= 0)
                return 1;

            return dataChannelReceives.Keys.Max() + 1;
        }

        /// <summary>
        /// Same rule as GetNextDatachannelId, applied to script Ids: keys {2, 7} give 8.
        /// </summary>
        private int GetNextScriptId()
        {
            if (scripts.Count <= 0)
                return 1;

            return scripts.Keys.Max() + 1;
        }


        /// <summary>
        /// Returns a new list, so a caller adding to or removing from it does not change the
        /// registered channels.
        /// </summary>
        public List<IDataChannelReceive> GetDataChannels()
        {
            return dataChannelReceives.Values.ToList();
        }


        /// <summary>
        /// A new list of the stored ScriptState objects. The objects themselves are shared, so
        /// changing Enabled on one affects dispatch.
        /// </summary>
        public List<ScriptState> GetScripts()
        {
            return scripts.Values.ToList();
        }

        /// <summary>
        /// Returns the same contents as GetDataChannels.
        /// </summary>
        public List<IDataChannelReceive> GetReceivers()
        {
            return dataChannelReceives.Values.ToList();
        }


        /// <summary>
        /// Looks up by rx.Id and unsubscribes the stored instance, not necessarily the one passed
        /// in. The channel is not disconnected, unlike in Dispose.
        /// </summary>
        public void RemoveReceiver(IDataChannelReceive rx)
        {
            if (dataChannelReceives.ContainsKey(rx.Id))
            {
                dataChannelReceives[rx.Id].DataReceived -= Rx_DataReceived;
                dataChannelReceives.Remove(rx.Id);
            }
        }

        /// <summary>
        /// No Id assignment or duplicate check is done: a packager with an existing Id replaces the
        /// earlier one.
        /// </summary>
        public void AddPackager(IPackager packager)
        {
            packagers[packager.Id] = packager;
        }

        #endregion

        /// <summary>
        /// Lets event sources that were never added with AddReceiver feed the same dispatcher. The
        /// sender must still implement IDataChannelReceive, because Rx_DataReceived casts it, and
        /// EngineEnabled still applies.
        /// </summary>
        public void External_DataReceived(object sender, DataReceivedEventArgs e)
        {
            Rx_DataReceived(sender, e);
        }

        /// <summary>
        /// Calls the enabled script whose FunctionName matches the given name in any casing, and
        /// returns true only when the Lua function was found and called. Errors raised by the Lua
        /// code are not caught and reach the caller.
        /// </summary>
        public bool RunScript(string script, params object[] arguments)
        {
            lock (state)
            {
                if (scripts.Values.Where(s => s.Enabled && s.FunctionName.Equals(script, StringComparison.OrdinalIgnoreCase)).Any())
                {
                    using (LuaFunction eventTimerCall = state.GetFunction(scripts.Values.First(s => s.Enabled && s.FunctionName.Equals(script, StringComparison.OrdinalIgnoreCase)).FunctionName))
                    {
                        if (eventTimerCall != null)
                        {
                            // The array is passed as the params argument, so each element becomes
                            // its own Lua argument. For example, RunScript("tick", "a", 5) calls
                            // tick("a", 5).
                            eventTimerCall.Call(arguments);
                            return true;
                        }
                        Logger.Info("Startup function not found.");
                        return false;
                    }
                }
                Logger.Info("No startup scripts enabled or found.");
                return false;
            }
        }

        /// <summary>
        /// Calls the named Lua function with data, id, returndata and 1, and only when the engine
        /// is enabled. An integer or string first result replaces the "{luaResult}" placeholder in
        /// callbackvalue and is appended to displayvalue. A table result, no result, nil or a
        /// missing function changes neither.
        /// </summary>
        public void ProcessRuleLuaFunction(string script, byte[] data, int id, object returndata, ref List<string> displayvalue, ref string callbackvalue)
        {
            if (EngineEnabled)
            { 
                lock (state)
                {
                    // null when no function has that name (GetFunction would wrap the nil)
                    using (LuaFunction ruleCustomFunction = state[script] as LuaFunction)
                    {
                        // The function receives the raw bytes, the id, returndata and a literal 1,
                        // in that order. Only the first Lua return value is examined.
                        var luaResult = ruleCustomFunction?.Call(data, id, returndata, 1);
                        if (luaResult?.FirstOrDefault() == null)
                            return;
                        if (luaResult[0].GetType() == typeof(LuaTable))
                        {
                            foreach (var match in Regex.Matches(callbackvalue, @"\{luaResult.*?\}"))
                            {
                                foreach (Capture cap in (match as Match).Captures)
                                {
                                    if (cap.Value.Contains("{luaResult[") && cap.Value.Contains("]}"))
                                    {
                                        string KeyToEval = cap.Value.Replace("{luaResult[", "").Replace("]}", "");
                                    }
                                }
                            }
                        }
                        else if (luaResult[0].GetType() == typeof(int) || luaResult[0].GetType() == typeof(short) || luaResult[0].GetType() == typeof(Int32) || luaResult[0].GetType() == typeof(Int64))
                        {
                            // Replace substitutes every occurrence of the placeholder. For
                            // example, callbackvalue "set {luaResult} of {luaResult}" with result
                            // 42 becomes "set 42 of 42", and displayvalue gains "42".
                            callbackvalue = callbackvalue.Replace("{luaResult}", luaResult[0].ToString());
                            displayvalue.Add(luaResult[0].ToString());
                        }
                        else if(luaResult[0].GetType() == typeof(string))
                        {
                            callbackvalue = callbackvalue.Replace("{luaResult}", luaResult[0].ToString());
                            displayvalue.Add(luaResult[0].ToString());
                        }
                    }                    
                }
            }
        }

        /// <summary>
        /// Runs at most one received event at a time because it holds the state lock throughout. It
        /// raises the live-log event first, even when no script matches. It then calls matching
        /// scripts grouped by callback kind in a fixed order: bytes, JSON, XML, UTF-8, none,
        /// space-delimited, and finally AxiaDataReceived for AxiaRxDataChannel senders only. A
        /// DataReceiverId of -1 subscribes a script to every channel. Each call has its own
        /// try/catch, so one failing script is logged and the rest still run.
        /// </summary>
        private void Rx_DataReceived(object sender, DataReceivedEventArgs e)
        {

            if (EngineEnabled) { 
            lock (state)
            {
                // The payload is decoded as UTF-8 over the first e.Length bytes only, because
                // e.Data may be longer than the valid data.
                DataReceivedLogEvent?.Invoke(sender, new LiveLogEventArgs()
                    { DataReceivedString = Encoding.UTF8.GetString(e.Data, 0, e.Length), 
                        DataChannelId= ((IDataChannelReceive)sender).Id,
                        DataChannelName = ((IDataChannelReceive)sender).Name,
                        Source= e.Source });
                var source = (IDataChannelReceive)sender;

                // A script is selected only when it is enabled, listens to all channels (-1) or to
                // this sender's Id, and wants raw bytes.
                foreach (var s in scripts.Values.Where(s =>
                    s.Enabled &&
                    (s.DataReceiverId.Equals(-1) || s.DataReceiverId.Equals(source.Id)) &&
                    s.Callback == AvailableCallbacks.DataReceivedBytes))
                {

                    lock (s)
                    {
                        try
                        {

                            var o = new Dictionary<string, string>();

                            // e.Object is round-tripped through JSON into a flat string dictionary
                            // for Lua. The Error handler marks serialization errors as handled so
                            // failing members are skipped instead of aborting. Numbers and
                            // booleans come back as strings. A nested object or array value makes
                            // the deserialization throw, which the catch below logs, and the
                            // script is not called.
                            string jsonString = JsonConvert.SerializeObject(e.Object, Formatting.Indented, new JsonSerializerSettings
                            {
                                ContractResolver = new IgnoreGuidsResolver(),
                                Error = (serializer, err) =>
                                {
                                    // Ignore it!
                                    err.ErrorContext.Handled = true;
                                }
                            });

                            // Deserialize the ignored GUIDs back to Dictionary<string, string>
                            o = JsonConvert.DeserializeObject<Dictionary<string, string>>(jsonString);

                            using (LuaFunction dataReceiverCall = state.GetFunction(s.FunctionName))
                            {
                                // Lua receives the metadata dictionary, the channel Id as a
                                // string, the byte array and the valid length. The length matters
                                // because the array can hold more bytes than were received.
                                dataReceiverCall.Call(o, $"{source.Id}",e.Data, e.Length);

                            }

                            o = null;


                        }
                        catch (Exception callback_ex)
                        {

                            // The payload is logged as Base64 of the valid bytes, then the
                            // exception and each inner exception are logged from the outermost
                            // inward. Log also raises LuaDebugMessage.
                            Log("Exception occured while executing script "+s.FunctionName+" for DataReceievdBytes callback with data b64'" + Convert.ToBase64String(e.Data,0,e.Length)+"'");
                            Log(callback_ex.ToString());
                            while (callback_ex.InnerException != null)
                            {
                                callback_ex = callback_ex.InnerException;
                                Log(callback_ex.ToString());
                            }

                        }
                    }

                }

                // handle all json receives, convert utf8 data to a dynamic object
                var utf8 = scripts.Values.Where(s =>
                        s.Enabled &&
                        (s.DataReceiverId.Equals(-1) || s.DataReceiverId.Equals(source.Id)) &&
                        s.Callback == AvailableCallbacks.DataReceivedJson);

                // An empty payload skips JSON scripts entirely, since there is no text to parse.
                if (e.Length > 0)
                {
                    // handle any utf8 receives, convert to string and pass as data
                        var utf8String = Encoding.UTF8.GetString(e.Data, 0, e.Length);
                        foreach (var s in utf8)
                        {
                            lock (s)
                            {
                                try
                                {

                                    string jsonString = JsonConvert.SerializeObject(e.Object, Formatting.Indented, new JsonSerializerSettings
                                    {
                                        ContractResolver = new IgnoreGuidsResolver(),
                                        Error = (serializer, err) =>
                                        {
                                            // Ignore it!
                                            err.ErrorContext.Handled = true;
                                        }
                                    });


                                    // The empty first argument and the trailing 1 keep the parsed
                                    // payload in the third parameter, the same position other
                                    // callbacks use for data.
                                    string datapassed = "";
                                    using (LuaFunction dataReceiverCall = state.GetFunction(s.FunctionName))
                                    {
                                        // Parsing happens inside the try, so malformed JSON is
                                        // logged per script and does not stop later scripts.
                                        dynamic dynamicObject = Helpers.ConvertJsonToDynamic(utf8String);
                                        dataReceiverCall.Call(datapassed, $"{source.Id}", dynamicObject, 1);
                                    }



                                }
                                catch (Exception callback_ex)
                                {

                                    // The raw bytes are logged as Base64 even though the script
                                    // received parsed JSON, so the exact input can be reproduced.
                                    Log("Exception occured while executing script " + s.FunctionName + " for DataReceivedJson callback with data '" + Convert.ToBase64String(e.Data, 0, e.Length) + "'");
                                    Log(callback_ex.ToString());
                                    while (callback_ex.InnerException != null)
                                    {
                                        callback_ex = callback_ex.InnerException;
                                        Log(callback_ex.ToString());
                                    }

                                }
                            }
                        }
                }

                // handle all xml receives, convert to xml, pass null data
                var xml = scripts.Values.Where(s =>
                    s.Enabled &&
                    (s.DataReceiverId.Equals(-1) || s.DataReceiverId.Equals(source.Id)) &&
                    s.Callback == AvailableCallbacks.DataReceivedXml);

                // Empty payloads skip XML handling, matching the JSON case.
                if (e.Length > 0)
                {
                    var utf8inputstring = Encoding.UTF8.GetString(e.Data, 0, e.Length);
                    // remove nonprintable chars and split string into multiple xml parts based on '<?'
                    var xmlparts = Regex.Replace(utf8inputstring, @"\p{C}+", string.Empty)
                    .Split(new string[] { "<?"}, StringSplitOptions.RemoveEmptyEntries);
                    foreach (var xmlpart in xmlparts)
                    {
                        var newxmlpart = xmlpart;
                        // Splitting removed the "<?" from each piece, so it is restored here.
                        // "<?xml version='1.0'?><a/>" splits to "xml version='1.0'?><a/>", which
                        // becomes "<?xml version='1.0'?><a/>" again. A payload with no declaration
                        // such as "<a/>" stays one piece that already starts with "<".
                        if (!newxmlpart.StartsWith("<")) {
                            newxmlpart = "<?"+newxmlpart;
                        }
                        newxmlpart = newxmlpart.Trim();
                        // Every XML script is called once per document piece, so a buffer holding
                        // two documents produces two calls to each script.
                        foreach (var s in xml)
                        {
                            lock (s)
                            {
                                try
                                {

                                    string jsonString = JsonConvert.SerializeObject(e.Object, Formatting.Indented, new JsonSerializerSettings
                                    {
                                        ContractResolver = new IgnoreGuidsResolver(),
                                        Error = (serializer, err) =>
                                        {
                                            // Ignore it!
                                            err.ErrorContext.Handled = true;
                                        }
                                    });

                                    string datapassed = "";
                                    using (LuaFunction dataReceiverCall = state.GetFunction(s.FunctionName))
                                    {
                                        // Characters invalid in XML are cleaned before parsing. A
                                        // parse failure is caught below and logged together with
                                        // the piece that failed.
                                        var xmlpartparsed = Helpers.CleanInvalidXmlChars(newxmlpart);


                                        dynamic dynamicObject = Helpers.ConvertXmlToDynamic(xmlpartparsed);
                                        dataReceiverCall.Call(datapassed, $"{source.Id}", dynamicObject, 1);
                                    }

                                }
                                catch (Exception callback_ex)
                                {
                                    Log("Exception occured while executing script " + s.FunctionName + " for DataReceivedXml callback with data " + newxmlpart + "'");
                                    Log(callback_ex.ToString());
                                    while (callback_ex.InnerException != null)
                                    {
                                        callback_ex = callback_ex.InnerException;
                                        Log(callback_ex.ToString());
                                    }

                                }
                            }
                        }
                    }
                }


                // handle all utf8 receives, convert to utf8, pass null data
                var utf8c = scripts.Values.Where(s =>
                    s.Enabled &&
                    (s.DataReceiverId.Equals(-1) || s.DataReceiverId.Equals(source.Id)) &&
                    s.Callback == AvailableCallbacks.DataReceivedUtf8);


                // The payload is only decoded when at least one UTF-8 script matches. Unlike JSON
                // and XML there is no length check, so an empty payload still reaches these
                // scripts as an empty string.
                if (utf8c.Count() > 0)
                {
                    // handle any utf8 receives, convert to string and pass as data
                    var utf8String = Encoding.UTF8.GetString(e.Data, 0, e.Length);
                    foreach (var s in utf8c)
                    {
                        lock (s)
                        {
                            try
                            {
                                var o = JsonConvert.DeserializeObject<Dictionary<string, string>>(JsonConvert.SerializeObject(e.Object, Formatting.Indented, new JsonSerializerSettings
                                {
                                    ContractResolver = new IgnoreGuidsResolver(),
                                    Error = (serializer, err) =>
                                    {
                                        // Ignore it!
                                        err.ErrorContext.Handled = true;
                                    }
                                }));

                                
                                using (LuaFunction dataReceiverCall = state.GetFunction(s.FunctionName))
                                {
                                    // Lua receives the metadata dictionary, the channel Id as a
                                    // string and the decoded text.
                                    dataReceiverCall.Call(o, $"{source.Id}",utf8String);

                                }

                                o = null;

                            }
                            catch (Exception callback_ex)
                            {

                                Log("Exception occured while executing script " + s.FunctionName + " for DataReceievdUtf8 callback with data '" + utf8String + "'");
                                Log(callback_ex.ToString());
                                while (callback_ex.InnerException != null)
                                {
                                    callback_ex = callback_ex.InnerException;
                                    Log(callback_ex.ToString());
                                }

                            }
                        }
                    }
                }

                // handle no callback values
                var nocall = scripts.Values.Where(s =>
                    s.Enabled &&
                    (s.DataReceiverId.Equals(-1) || s.DataReceiverId.Equals(source.Id)) &&
                    s.Callback == AvailableCallbacks.None);


                // Scripts with no callback kind get timer-style arguments when the sender's Type
                // is exactly "eventTimer". Otherwise they get the same arguments as byte scripts.
                foreach (var s in nocall)
                {
                    lock (s)
                    {
                        if (source.Type == "eventTimer")
                        {
                            try
                            {
                                using (LuaFunction dataReceiverCall = state.GetFunction(s.FunctionName))
                                {
                                    // The as cast yields null when e.Object is not a
                                    // List<ResponseObject>, in which case Lua receives nil as the
                                    // second argument.
                                    dataReceiverCall.Call($"{source.Id}", e.Object as List<ResponseObject>);

                                }
                            }
                            catch (Exception callback_ex)
                            {

                                // The event object is serialized for the log, since a timer
                                // event's content is in e.Object rather than in the bytes.
                                Log("Exception occurred while executing script " + s.FunctionName + " for EventTimer callback with data " + JsonConvert.SerializeObject(e.Object));
                                Log(callback_ex.ToString());
                                while (callback_ex.InnerException != null)
                                {
                                    callback_ex = callback_ex.InnerException;
                                    Log(callback_ex.ToString());
                                }

                            }
                        }
                        else
                        {
                            try
                            {
                                // Same flat-dictionary conversion as the byte callback: a nested
                                // value in e.Object throws and is logged instead of calling the
                                // script.
                                var o = JsonConvert.DeserializeObject<Dictionary<string, string>>(JsonConvert.SerializeObject(e.Object, Formatting.Indented, new JsonSerializerSettings
                                {
                                    ContractResolver = new IgnoreGuidsResolver(),
                                    Error = (serializer, err) =>
                                    {
                                        // Ignore it!
                                        err.ErrorContext.Handled = true;
                                    }
                                }));

                                using (LuaFunction dataReceiverCall = state.GetFunction(s.FunctionName))
                                {
                                    dataReceiverCall.Call(o, $"{source.Id}", e.Data, e.Length);

                                }

                                o = null;
                            }
                            catch (Exception callback_ex)
                            {

                                Log("Exception occured while executing script " + s.FunctionName + " for DataReceievdBytes callback with data b64'" + Convert.ToBase64String(e.Data, 0, e.Length) + "'");
                                Log(callback_ex.ToString());
                                while (callback_ex.InnerException != null)
                                {
                                    callback_ex = callback_ex.InnerException;
                                    Log(callback_ex.ToString());
                                }

                            }
                        }
                    }

                }

                var sdelim = scripts.Values.Where(s =>
                    s.Enabled &&
                    (s.DataReceiverId.Equals(-1) || s.DataReceiverId.Equals(source.Id)) &&
                    s.Callback == AvailableCallbacks.DataReceivedSpaceDelimit);

                if (sdelim.Count() > 0)
                {

                    // The payload is decoded and split once, and the result is shared by all
                    // matching scripts. The split is on single spaces, so "A  B" gives "A", "" and
                    // "B", and an empty payload gives one empty entry.
                    var whiteDelTable = Helpers.ConvertWhiteDeLimitToObject(Encoding.UTF8.GetString(e.Data, 0, e.Length).Split(' '));

                    foreach (var s in sdelim)
                    {
                        lock (s)
                        {
                            try
                            {
                                var o = JsonConvert.DeserializeObject<Dictionary<string, string>>(JsonConvert.SerializeObject(e.Object, Formatting.Indented, new JsonSerializerSettings
                                {
                                    ContractResolver = new IgnoreGuidsResolver(),
                                    Error = (serializer, err) =>
                                    {
                                        // Ignore it!
                                        err.ErrorContext.Handled = true;
                                    }
                                }));


                                using (LuaFunction dataReceiverCall = state.GetFunction(s.FunctionName))
                                {
                                    // Lua receives the metadata dictionary, the channel Id as a
                                    // string and the converted space-separated values.
                                    dataReceiverCall.Call(o, $"{source.Id}", whiteDelTable);

                                }

                                o = null;

                            }
                            catch (Exception callback_ex)
                            {

                                Log($"Exception occured while executing script {s.FunctionName} for DataReceievdSpaceDelimit callback with data '{whiteDelTable}'");
                                Log(callback_ex.ToString());
                                while (callback_ex.InnerException != null)
                                {
                                    callback_ex = callback_ex.InnerException;
                                    Log(callback_ex.ToString());
                                }

                            }
                        }
                    }
                }

                // Exact type comparison, so a subclass of AxiaRxDataChannel does not trigger these
                // scripts.
                if (sender.GetType() == typeof(AxiaRxDataChannel)) { 
                    // these scripts SHOULD contain AxiaDataReceived callbacks
                    var axiaScripts = scripts.Values.Where(s =>
                        s.Enabled &&
                        (s.DataReceiverId.Equals(-1) || s.DataReceiverId.Equals(source.Id)) &&
                        s.Callback == AvailableCallbacks.AxiaDataReceived);

                    foreach (var s in axiaScripts)
                    {
                        lock (s)
                        {
                            try
                                {
                                    using (LuaFunction dataReceiverCall = state.GetFunction(s.FunctionName))
                                    {
                                        // As with event timers, e.Object that is not a
                                        // List<ResponseObject> arrives in Lua as nil.
                                        dataReceiverCall.Call($"{source.Id}", e.Object as List<ResponseObject>);

                                    }
                                }
                            catch (Exception callback_ex)
                            {

                                Log("Exception occured while executing script " + s.FunctionName + " for AxiaDataReceived callback with data " + JsonConvert.SerializeObject(e.Object));
                                Log(callback_ex.ToString());
                                while (callback_ex.InnerException != null)
                                {
                                    callback_ex = callback_ex.InnerException;
                                    Log(callback_ex.ToString());
                                }

                            }
                        }

                    }
                }
            }
            }
        }

        /// <summary>
        /// Callable from Lua directly or by a delayed timer, and the table is disposed on every
        /// exit. The keys and values are converted with ToString, so {artist="X", n=3} becomes
        /// "artist"→"X" and "n"→"3". A nil value becomes null. Two keys with the same text, such as
        /// the number 1 and the string "1", make ToDictionary throw.
        /// </summary>
        public void SetMetadataTable(int Id, LuaTable table, string identifier = null)
        {
            // cancel previous call if ID specified; a timer's call waits for the Lua state like a script
            lock (state)
            using (table)     {
                if (identifier != null)
                {
                    lock (activeTimers)
                    if (activeTimers.TryGetValue(identifier, out var timer))
                    {
                        activeTimers.Remove(identifier);
                        timer.Dispose();
                    }
                    else
                    {
                        // An identifier with no registered timer means the write was cancelled or
                        // superseded, so nothing is applied. A direct call from Lua that passes an
                        // identifier with no pending timer therefore does nothing.
                        return;
                    }
                }
                if (packagers.TryGetValue(Id, out var packager))
                {
                    // GetTableDict reads through the Lua state, which is why this method holds the
                    // state lock.
                    var dict = state.GetTableDict(table);
                    packager.SetMetadata(dict.ToDictionary(k => k.Key?.ToString(), v => v.Value?.ToString()));
                    return;
                }

                Logger?.Warn(String.Format("SetMetdataTable called couldn't find Packager with ID {0}", Id));
            }
        }

        /// <summary>
        /// Schedules a one-shot SetMetadataTable call under an identifier, which is a new GUID when
        /// none is given. Scheduling again with the same identifier within the delay disposes the
        /// earlier timer, so only the latest table is applied. For example, two calls with "song"
        /// give a single write of the second table.
        /// </summary>
        public void SetMetadataTableWithDelay(int Id, LuaTable table, int delay, string identifier = null)
        {
            Logger?.Info(String.Format("Setting MetaTable with delay {0}ms {1} with id {2}", delay, JsonConvert.SerializeObject(table), identifier));

            // create random identifier is none passed
            identifier = identifier ?? Guid.NewGuid().ToString();

            // Schedule the next invocation of this function (started once stored, however short the delay)
            Timer timer = new Timer(_ => { SetMetadataTable(Id, table, identifier); }, null, Timeout.Infinite, Timeout.Infinite);

            // If an entry for the ID already exists, cancel the existing timer
            lock (activeTimers)
            if (activeTimers.TryGetValue(identifier, out Timer existingTimer))
            {
                // The old timer is not removed here because the assignment below overwrites its
                // entry.
                existingTimer.Dispose();
                Logger?.Info("Disposing of previously delayed setmetadata with Identifier " + identifier);
            }

            // Store the new timer with its ID in the dictionary, then start it
            lock (activeTimers)
            {
                activeTimers[identifier] = timer;
                // A period of Timeout.Infinite makes the timer fire once. A delay of 0 fires at
                // once on a thread-pool thread, a delay of -1 never fires and leaves the entry
                // until cancelled, and a delay below -1 makes Change throw
                // ArgumentOutOfRangeException.
                timer.Change(delay, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Finds the channel by Id and calls a public Send(string) found on its runtime type by
        /// reflection. A channel type without that exact overload is only warned about. An
        /// exception thrown inside Send arrives wrapped in a TargetInvocationException.
        /// </summary>
        public void Send(int Id,string Value)
        {
            if (dataChannelReceives.TryGetValue(Id,out var receiver))
            {
                // Get the type of the object.
                var objectType = receiver.GetType();

                // Specify the types of the parameters of the method you want to call.
                var parameterTypes = new Type[] { typeof(string) };

                // Use GetMethod with explicit parameter types to handle overloading.
                var methodInfo = objectType.GetMethod("Send", parameterTypes);

                if (methodInfo != null)
                {
                    
                    // Invoke the method with its parameters.
                    methodInfo.Invoke(receiver, new object[] { Value });
                }
                else
                {
                    Logger?.Warn("The object does not contain a 'Send' method with the specified parameters.");
                }
                return;
            }

            Logger?.Warn(String.Format("SetMetadata called couldn't find DataReceiver with ID {0}", Id));
        }

        /// <summary>
        /// The same identifier rule as SetMetadataTable applies: with an identifier, the write goes
        /// through only if that timer entry still exists, and the entry is consumed by the write.
        /// Without an identifier, the write is immediate.
        /// </summary>
        public void SetMetadata(int Id, string Key, string Value, string identifier = null)
        {
            // cancel previous call if ID specified

            if (identifier != null)
            {
                lock (activeTimers)
                if (activeTimers.TryGetValue(identifier, out var timer))
                {
                    activeTimers.Remove(identifier);
                    timer.Dispose();
                }
                else
                {
                    return;
                }
            }


            if (packagers.TryGetValue(Id, out var packager))
            {
                packager.SetMetadata(Key, Value);
                return;
            }

            Logger?.Warn(String.Format("SetMetdata called couldn't find Packager with ID {0}", Id));
        }

        /// <summary>
        /// Scheduling counterpart of SetMetadata, with the same identifier-replacement and one-shot
        /// timer rules as SetMetadataTableWithDelay. For example, Key "title" with a delay of 500
        /// writes about half a second later unless superseded or cancelled.
        /// </summary>
        public void SetMetadataWithDelay(int id, string Key, string Value, int delay, string identifier = null)
        {
            Logger?.Info(String.Format("Setting Metadata with delay {0}ms {1}:{2} with id {3}", delay, Key,Value, identifier));
            // create random identifier is none passed
            identifier = identifier ?? Guid.NewGuid().ToString();

            // Schedule the next invocation of this function (started once stored, however short the delay)
            Timer timer = new Timer(_ => { SetMetadata(id, Key,Value, identifier); }, null, Timeout.Infinite, Timeout.Infinite);

            // If an entry for the ID already exists, cancel the existing timer
            lock (activeTimers)
            if (activeTimers.TryGetValue(identifier, out Timer existingTimer))
            {
                existingTimer.Dispose();
                Logger?.Info("Disposing of previously delayed setmetadata with Identifier " + identifier);
            }

            // Store the new timer with its ID in the dictionary, then start it
            lock (activeTimers)
            {
                activeTimers[identifier] = timer;
                timer.Change(delay, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Removing the entry also stops a timer callback that has already started but not yet
        /// reached its identifier check, because that check then returns without writing. An
        /// unknown identifier is ignored.
        /// </summary>
        public void CancelSetMetadataWithDelay(string identifier)
        {
            // Check if the timer with the specified ID exists
            lock (activeTimers)
            if (activeTimers.TryGetValue(identifier, out Timer existingTimer))
            {
                // Remove the timer from the dictionary
                activeTimers.Remove(identifier);

                // Dispose the timer to stop further executions
                existingTimer.Dispose();
            }
        }

        /// <summary>
        /// Reads pin states from the first AxiaRxDataChannel found. When there is no such channel
        /// or the port is unknown, it returns five true values rather than failing.
        /// </summary>
        public bool[] GetGPI(int port)
        {
            var axiaDataChannel = dataChannelReceives.Values.FirstOrDefault(arx => arx.GetType() == typeof(AxiaRxDataChannel)) as AxiaRxDataChannel;
            if (axiaDataChannel != null) { 
                if (axiaDataChannel.GPIs.ContainsKey(port))
                        return axiaDataChannel.GPIs[port].Pins;
            }
            return new bool[] { true, true, true, true, true };
        }

        /// <summary>
        /// Same lookup and fallback as GetGPI, but over the output ports.
        /// </summary>
        public bool[] GetGPO(int port)
        {
            var axiaDataChannel = dataChannelReceives.Values.FirstOrDefault(arx => arx.GetType() == typeof(AxiaRxDataChannel)) as AxiaRxDataChannel;
            if (axiaDataChannel != null)
            {
                if (axiaDataChannel.GPOs.ContainsKey(port))
                        return axiaDataChannel.GPOs[port].Pins;
               }
            return new bool[] { true, true, true, true, true };
        }

        /// <summary>
        /// Returns the subscription address for the port, or an empty string when there is no such
        /// channel or subscription.
        /// </summary>
        public string GetCFGGPO(int port)
        {
            var axiaDataChannel = dataChannelReceives.Values.FirstOrDefault(arx => arx.GetType() == typeof(AxiaRxDataChannel)) as AxiaRxDataChannel;
            if (axiaDataChannel != null)
            {
                if (axiaDataChannel.GPOSubscriptions.ContainsKey(port))
                    return axiaDataChannel.GPOSubscriptions[port].address;
            }
            return "";
        }

        /// <summary>
        /// ExpandoObject messages are turned into indented JSON for both the logger and the event.
        /// Any other object is passed through unchanged, so LuaDebugMessage handlers may receive
        /// non-string objects.
        /// </summary>
        public void Log(object message)
        {

            if (message is ExpandoObject) {
                ExpandoObject expConvert = message as ExpandoObject;

                var result = JsonConvert.SerializeObject(expConvert, Formatting.Indented);
                Logger?.Info(result);
                LuaDebugMessage?.Invoke(this, result);
                return;
            }

            Logger?.Info(message);
            LuaDebugMessage?.Invoke(this, message);

        }
     
        /// <summary>
        /// Only raises EmailEvent. With no subscriber, nothing is sent and no error is reported.
        /// </summary>
        public void Email(string Subject,string MessageBody,string ToAddress)
        {
            EmailEvent?.Invoke(this, new EmailEventArgs() { Subject = Subject, MessageBody = MessageBody, ToAddess = ToAddress });
        }


        /// <summary>
        /// Reads or writes a live record by name, skipping soft-deleted ones. A null value means
        /// read: it returns the stored value, or "" when that is null. A non-null value overwrites
        /// the record and sets DataType to the value's runtime type name. An unknown name inserts a
        /// new record holding value or "", with DataType "String" in the empty case. For example,
        /// ("count") creates "", and a later ("count", "5") stores "5" typed "String". Because null
        /// means read, a value cannot be reset to null.
        /// </summary>
        public object LoadOrCreatePersistantVariable(string name, object value = null)
        {
            using(LiteDatabase liteDB = new LiteDatabase(databaseFilePath))
            {
                var persistantVariablesCollection = liteDB.GetCollection<PersistantVariable>("persistantVariables");
                var persistantVariable = persistantVariablesCollection.FindOne(v => v.Name == name && v.DeletedAt == null);
                if (persistantVariable != null)
                {
                    if (value == null)// Just retrieve the value as no new value has been given
                    {
                        return persistantVariable.Value ?? "";
                    } else // Update the value in the persistant variable before returning the result. The update/save needs to happen before we return.
                    {
                        persistantVariable.Value = value;
                        persistantVariable.UpdatedAt = DateTime.UtcNow;
                        persistantVariable.DataType = value.GetType().Name;
                        persistantVariablesCollection.Update(persistantVariable);
                        return persistantVariable.Value;
                    }

                }
                else
                {
                    // One timestamp is taken so CreatedAt and UpdatedAt are identical on a new
                    // record. The record gets a fresh GUID Id, so a name that was soft-deleted
                    // earlier gets a second record while the old one is kept.
                    var currentDateTime = DateTime.UtcNow;
                    var persistantVariableNew = new PersistantVariable
                    {
                        Name = name,
                        CreatedAt = currentDateTime,
                        UpdatedAt = currentDateTime,
                        Id = Guid.NewGuid().ToString(),
                        Value = value ?? "",
                        DataType = value?.GetType().Name ?? "String"
                    };

                    persistantVariablesCollection.Insert(persistantVariableNew);
                    return persistantVariableNew.Value;
                }
            }
        }

        /// <summary>
        /// Updates the live record by name. When there is none, including after a soft delete, it
        /// creates the record through LoadOrCreatePersistantVariable instead.
        /// </summary>
        public void UpdatePersistantVariable(string name, string newValue)
        {
            using (LiteDatabase liteDB = new LiteDatabase(databaseFilePath))
            {
                var persistantVariablesCollection = liteDB.GetCollection<PersistantVariable>("persistantVariables");
                var persistantVariable = persistantVariablesCollection.FindOne(v => v.Name == name && v.DeletedAt == null);
                if (persistantVariable != null)
                {
                    persistantVariable.Value = newValue;
                    persistantVariable.UpdatedAt= DateTime.UtcNow;
                    // The parameter is a string, so DataType becomes "String" here whatever type
                    // the value held before.
                    persistantVariable.DataType= newValue.GetType().Name;

                    persistantVariablesCollection.Update(persistantVariable);
                } else
                {
                    // Closed first: LoadOrCreatePersistantVariable opens the same file again.
                    liteDB.Dispose();
                    LoadOrCreatePersistantVariable(name, newValue);
                }
            }
        }

        /// <summary>
        /// Stamps DeletedAt on the live record. An unknown or already-deleted name is ignored, and
        /// a later LoadOrCreatePersistantVariable with the same name starts a new record.
        /// </summary>
        public void DeletePersistantVariable(string name)
        {
            using (LiteDatabase liteDB = new LiteDatabase(databaseFilePath))
            {
                var persistantVariablesCollection = liteDB.GetCollection<PersistantVariable>("persistantVariables");
                var persistantVariable = persistantVariablesCollection.FindOne(v => v.Name == name && v.DeletedAt == null);
                if (persistantVariable != null)
                {
                    // soft delete so the variable can be restored if deleted by mistake
                    persistantVariable.DeletedAt = DateTime.UtcNow;
                    persistantVariablesCollection.Update(persistantVariable);
                };
            }
        }
    }
}
