/*
 * Holds the data models for sync groups and their messages. A PathfinderSyncGroup owns its
 * properties and the TCP connections subscribed to it. Setting its Enabled, Syncing or InSync flag
 * can raise a .NET event and send a STATUS line to each connected subscriber. Enabling a group or
 * calling Start runs a one-shot settle timer that sets Syncing once SettleTimeSecs has passed.
 * Each PathfinderSyncGroupProperty keeps one PathfinderSyncGroupPropertyInstance per short key and
 * forwards an instance's value changes as its own GroupPropertyUpdated event. Smaller types carry
 * ACL entries, GPIO pin states parsed from text, and typed response wrappers.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace LuaEngine
{
    public class ACL
    {
        public string id;
        public string ip;
        public string mask;
    }

    #region PathfinderProperty
    public class PathfinderProperty
    {
        public PathfinderCoreProperty type;
        public DateTime updateTime;
        public string Name;
        public object Value;
        /// <summary>
        /// Sets the value and stamps the current UTC time together, so updateTime only tracks
        /// writes made through this method, not direct assignments to Value.
        /// </summary>
        public void UpdateValue(object value)
        {
            Value = value;
            updateTime = DateTime.UtcNow;
        }
    }
    #endregion
    #region Summary Object
    public class PathfinderSyncGroupSummary
    {
        // User-facing text...
        public int TotalGroups { get; set; }
        public int TotalProperties { get; set; }
        public int EnabledAndInSync { get; set; }
        public int EnabledNotInSync { get; set; }

        // UI logic values...
        public int OutOfSyncActive => EnabledNotInSync;  // For the 'any out of sync?' check

        /// <summary>
        /// Checks run in a fixed order, so any out-of-sync group wins. EnabledNotInSync=2 with
        /// EnabledAndInSync=5 gives the danger class. Both at 0 gives the muted class.
        /// EnabledNotInSync=0 with EnabledAndInSync=3 gives the success class.
        /// </summary>
        public string IconClass
        {
            get
            {
                if (EnabledNotInSync > 0)
                    return "text-danger fa-times-circle";
                if (EnabledAndInSync == 0)
                    return "text-muted fa-minus-circle";
                return "text-success fa-check-circle";
            }
        }
    }
    #endregion
    #region PathfinderResponseObject
    public class PFResponseObject
    {
        public int Type;
        /// <summary>
        /// Plain casts in both directions with no range check, so an integer with no matching enum
        /// member still round-trips unchanged.
        /// </summary>
        public PathfinderCoreProperty TypeEnum { get => (PathfinderCoreProperty)Type; set => Type = (int)value; }
        public object Response { get; set; }
    }
    #endregion
    #region PathfinderCore SyncGroup Logic
    public class PathfinderSyncGroup
    {
        public bool isOneTimeSync = false;
        public event EventHandler<SyncStatusChangedEventArgs> SyncStatusChanged;
        public event EventHandler<SyncStatusChangedEventArgs> SyncingStatusChanged;
        public event EventHandler<SyncStatusChangedEventArgs> EnabledStatusChanged;

        // Define your custom logic when the property value changes
        protected virtual void OnSyncStatusChanged(bool newValue)
        {
            SyncStatusChanged?.Invoke(this, new SyncStatusChangedEventArgs(newValue));
            UpdateClientsAboutStatusChange("INSYNC", newValue);
        }

        protected virtual void OnSyncingStatusChanged(bool newValue)
        {
            SyncingStatusChanged?.Invoke(this, new SyncStatusChangedEventArgs(newValue));
            UpdateClientsAboutStatusChange("SYNCON", newValue);
        }

        protected virtual void OnEnabledStatusChanged(bool newValue)
        {
            EnabledStatusChanged?.Invoke(this, new SyncStatusChangedEventArgs(newValue));
            UpdateClientsAboutStatusChange("ENABLED", newValue);
        }
        public enum LoggingLevelEnum
        {
            Off = 0,      // Minimal logging
            Info = 1,     // Detailed logging
            Verbose = 2,  // Detailed logging with detailed commands
            Global = 3    // Check to see if the global logging setting is off or set to verbose
        }
        public string Id;  // Identifier of the syncgroup
        public string Name;  // Full path of the syncgroup
        public PathfinderSyncGroup.LoggingLevelEnum LoggingLevel = LoggingLevelEnum.Global;  // syncrooup logging level
        /// <summary>
        /// The settle timer interval is SettleTimeSecs * 1000 ms (at least 1 ms), so the default of
        /// 60 gives 60000 ms.
        /// </summary>
        public short SettleTimeSecs { get; set; } = 60;  // Time In seconds for the group to settle
        /// <summary>
        /// Joined into a comma-separated string by PFClients.
        /// </summary>
        public List<short> PathfinderCoreClients { get; set; } = new List<short>();  // List of the pathfinder core real time sockets registred for the group
        [Newtonsoft.Json.JsonIgnore]
        public List<TcpRxClientDataChannel> SubscribedConnections { get; set; } = new List<TcpRxClientDataChannel>();  // List of the pathfinder core real time sockets registred for the group
        public List<PathfinderSyncGroupProperty> Properties { get; set; } = new List<PathfinderSyncGroupProperty>();  // List of the properties of the group
        private bool syncing = false;
        private bool inSync = false;
        private bool enabled = false;
        /// <summary>
        /// One-shot timer for the settle period. Each Elapsed handler compares its sender with this
        /// field, so a timer that has been disposed or replaced does nothing when it fires late.
        /// </summary>
        private System.Timers.Timer settleTimer;
        /// <summary>
        /// Set to true when a settle timer fires, and cleared only when the group is disabled.
        /// </summary>
        public bool TimerExpired = false;
        public PathfinderSyncGroup(string id = null)
        {
            // Check if id is "null". If so the constructor was called to create a new group, overwise it was called to construct an object share from one already process
            if (id == null)
            {
                Id = Guid.NewGuid().ToString();
            }
            else
            {
                Id = id;
            }
        }
        public bool Syncing
        {
            get { return syncing; }
            // The event fires only when the stored value actually changes. The log says "Syncing"
            // only when the value is true and the group is enabled, otherwise "Not Syncing".
            // Either way the passed value is stored.
            set { if (value && enabled)
                {
                    Engine.Logger.Info("SyncGroup " + Name + " Syncing");
                    if (syncing != value)
                    {
                        syncing = value;
                        OnSyncingStatusChanged(value);
                    }
                    else
                        syncing = value;
                }
                else
                {
                    Engine.Logger.Info("SyncGroup " + Name + " Not Syncing");
                    if (syncing != value)
                    {
                        syncing = value;
                        OnSyncingStatusChanged(value);
                    }
                    else
                        syncing = value;
                }
            }
        }
        /// <summary>
        /// The status is upper-cased, so Name "Studio", statusType "INSYNC" and true give "STATUS
        /// SYNCGROUP.Studio INSYNC=TRUE" followed by CRLF. Connections that report not connected
        /// are skipped but stay in the list.
        /// </summary>
        public void UpdateClientsAboutStatusChange(string statusType, bool status)
        {
            string responseString = "STATUS SYNCGROUP."+Name+" " + statusType + "=" + status.ToString().ToUpper();
            foreach (TcpRxClientDataChannel connection in SubscribedConnections)
            {
                if (connection.IsConnected)
                    connection.Send(responseString + "\r\n");
            }
        }
        /// <summary>
        /// Same line format as the bool overload. The status string is upper-cased, so a null
        /// status throws before anything is sent.
        /// </summary>
        public void UpdateClientsAboutStatusChange(string statusType, string status)
        {
            string responseString = "STATUS SYNCGROUP." + Name + " " + statusType + "=" + status.ToUpper();
            foreach (TcpRxClientDataChannel connection in SubscribedConnections)
            {
                if (connection.IsConnected)
                    connection.Send(responseString + "\r\n");
            }
        }
        /// <summary>
        /// Raises the event and notifies clients only on a real change, so assigning the same value
        /// again is silent.
        /// </summary>
        public bool InSync
        {
            get { return inSync; }
            set
            {
                if (inSync != value)
                {
                    inSync = value;
                    OnSyncStatusChanged(value);
                }
            }
        }
        public bool Enabled
        {
            get { return enabled; }
            set
            {

                // Turning on: a new timer is created only if none exists or the current one has
                // stopped. Enabling again while the settle period runs therefore does not restart
                // it.
                if (value)
                {
                    enabled = true;
                    Engine.Logger.Info("SyncGroup " + Name + " Enabled");
                    if ((settleTimer == null) || (settleTimer.Enabled == false)){
                        // The interval is SettleTimeSecs*1000 ms, with a floor of 1. For example,
                        // 60 gives 60000 ms, and 0 or a negative value gives 1 ms.
                        settleTimer = new System.Timers.Timer(Math.Max(SettleTimeSecs*1000, 1));
                        settleTimer.Elapsed += (sender, e) =>
                        {
                            // A timer dropped or replaced since has nothing to do.
                            if (sender != settleTimer) return;
                            // here is where we do stuff....
                            if (enabled)
                                Syncing = true;
                            TimerExpired = true;
                            settleTimer?.Stop();
                        };
                        settleTimer.AutoReset = false;
                        settleTimer.Start();
                    }
                }
                else
                {
                    Engine.Logger.Info("SyncGroup " + Name + " Disabled");
                    // enabled is cleared before Syncing is set to false, so the Syncing setter
                    // logs "Not Syncing" and sends SYNCON=FALSE only if the group was syncing.
                    TimerExpired = false;
                    enabled = false;
                    Syncing = false;
                    // Disposing and clearing the field means any Elapsed call still queued from
                    // this timer fails the sender check and returns.
                    if (settleTimer != null)
                    {
                        settleTimer.Stop();
                        settleTimer.Dispose();
                        settleTimer = null;
                    }
                }
                // Unlike InSync, this runs on every assignment, so setting Enabled to its current
                // value still raises the event and resends ENABLED.
                OnEnabledStatusChanged(value);
            }
        }
        public string PFClients
        {
            // Client ids 3 and 7 give "3,7". An empty list gives an empty string.
            get { return String.Join(",", PathfinderCoreClients.ToArray()); }
        }
        /// <summary>
        /// Does nothing while the group is disabled. Otherwise any existing timer is disposed and
        /// replaced, so each call restarts the full settle period.
        /// </summary>
        public void Start()
        {
            if (enabled)
            {
                if (settleTimer != null)
                {
                    settleTimer.Dispose();
                }
                settleTimer = new System.Timers.Timer(Math.Max(SettleTimeSecs * 1000, 1));
                // Unlike the Enabled handler, this one sets Syncing without checking enabled. It
                // then disposes its own timer and clears the field.
                settleTimer.Elapsed += (sender, e) =>
                {
                    // A timer dropped or replaced since has nothing to do.
                    if (sender != settleTimer) return;
                    // here is where we do stuff....
                    Syncing = true;
                    TimerExpired = true;
                    ((System.Timers.Timer)sender).Dispose();
                    settleTimer = null;
                };
                settleTimer.AutoReset = false;
                settleTimer.Start();
            }
        }
    }
    public class SyncStatusChangedEventArgs : EventArgs
    {
        public bool NewStatus { get; }
        public SyncStatusChangedEventArgs(bool newStatus)
        {
            NewStatus = newStatus;
        }
    }
    /// <summary>
    /// SyncGroupLogic
    /// </summary>
    public class PathfinderSyncGroupProperty
    {
        // Represents SynGroup values of sync groups
        public string Id = Guid.NewGuid().ToString();
        public string PropertyPath;
        public string PropertyValues;
        private bool _caseSensitive = true;
        /// <summary>
        /// Only stores the flag. No event is raised and no instance is touched.
        /// </summary>
        public bool caseSensitive
        {
            get { return _caseSensitive; }
            set
            {
                if (_caseSensitive != value)
                {
                    _caseSensitive = value;
                }
                _caseSensitive = value;
            }
        }
        private bool _inSync = false;
        /// <summary>
        /// GroupPropertyUpdated fires only when the flag actually changes.
        /// </summary>
        public bool inSync
        {
            get { return _inSync; }
            set
            {
                if (_inSync != value)
                {
                    _inSync = value;
                    // Raise the event to notify of the change
                    GroupPropertyUpdated?.Invoke(this, EventArgs.Empty);
                }
                _inSync = value;
            }
        }
        private bool _debounce = false;
        public bool firstSync = true;
        public int[] readOnlyInstances = new int[0];
        public bool subSent = false;
        /// <summary>
        /// Add and remove entries through AddInstance and RemoveInstance so the change handler is
        /// attached and detached. Writing to the dictionary directly bypasses that wiring.
        /// </summary>
        public Dictionary<short, PathfinderSyncGroupPropertyInstance> PfCoreInstanceValues { get; set; } = new Dictionary<short, PathfinderSyncGroupPropertyInstance>();  // List of the pathfinder core real time sockets registred for the group
        public event EventHandler GroupPropertyUpdated;
        public bool Debounce
        {
            get { return _debounce; }
            // Each set copies the value to every instance currently stored. Instances added later
            // keep their own Debounce value.
            set
            {
                if (_debounce != value)
                {
                    _debounce = value;
                }
                PfCoreInstanceValues.Values.ToList().ForEach(x => { x.Debounce = value; });
                _debounce = value;
            }
        }
        /// <summary>
        /// Captured once, in UTC, when the property object is constructed.
        /// </summary>
        public DateTime intialPropTime = DateTime.UtcNow;
        /// <summary>
        /// The handler is attached before Add. A duplicate key makes Dictionary.Add throw, but the
        /// handler has already been attached to the new instance by then.
        /// </summary>
        public void AddInstance(short key, PathfinderSyncGroupPropertyInstance instance)
        {
            instance.PropertyValueChange += Instance_PropertyValueChange;
            PfCoreInstanceValues.Add(key, instance);
        }
        /// <summary>
        /// An unknown key is ignored. A found instance is unhooked before it is removed, so it
        /// stops raising group updates.
        /// </summary>
        public void RemoveInstance(short key)
        {
            if (PfCoreInstanceValues.TryGetValue(key, out var instance))
            {
                instance.PropertyValueChange -= Instance_PropertyValueChange;
                PfCoreInstanceValues.Remove(key);
            }
            
        }
        /// <summary>
        /// Writes a console line, then re-raises the change with this property as the sender, so
        /// listeners see the group property rather than the instance.
        /// </summary>
        private void Instance_PropertyValueChange(object sender, EventArgs e)
        {
            // Handle the property value change
            Console.WriteLine("An instance property value has changed.");
            GroupPropertyUpdated?.Invoke(this, EventArgs.Empty);
        }
    }
    public class PathfinderSyncGroupPropertyInstance
    {
        public DateTime updateTime;
        public int dataReceiver = 0;
        public bool readOnly = false;
        private bool _debounce = false;
        public event EventHandler PropertyValueChange;
        private string propertyValue = "";
        public bool Debounce
        {
            get { return _debounce; }
            set
            {
                if (_debounce != value)
                {
                    _debounce = value;
                }
                _debounce = value;
            }
        }
        public string Id = Guid.NewGuid().ToString();
        /// <summary>
        /// Goes through the PropertyValue setter, which starts from "". A non-empty value stamps
        /// updateTime with now and raises the event, though no handler can be attached yet. An
        /// empty value leaves updateTime at default(DateTime).
        /// </summary>
        public PathfinderSyncGroupPropertyInstance(string value)
        {
            PropertyValue = value;
        }
        public void CheckFirstSet(string value, bool firstread)
        {
            // On a first read, the value is written straight to the backing field with a
            // 1900-01-01 timestamp and no event. Otherwise it goes through the setter.
            if (firstread)
            {
                propertyValue = value;
                updateTime = new DateTime(1900, 1, 1);
            }
               
            else
                PropertyValue = value;
        }
        public string PropertyValue
        {
            get { return propertyValue; }
            set
            {
                // Uses ordinal string comparison, so a difference only in letter case counts as a
                // change and stamps a new time.
                if (propertyValue != value)
                {
                    propertyValue = value;
                    updateTime = DateTime.UtcNow;
                    // Raise the event to notify of the change
                    PropertyValueChange?.Invoke(this, EventArgs.Empty);
                }
            }
        }
        /// <summary>
        /// Writes the marker directly, so no PropertyValueChange event fires.
        /// </summary>
        public void ResetPropertyValue()
        {
            propertyValue = "<#UNDEFINED#>";
            // Updatetime is far in the past, so this will not supercede claims....
            updateTime = new DateTime(1900, 1, 1);
        }
    }
    /// <summary>
    /// Subscriptions
    /// </summary>
    public class GPOSubscription
    {
        public int LocalPort;
        public bool isMulticast;
        public string address;
    }
    /// <summary>
    /// General Purpose Input Classes
    /// </summary>
    public class GPIO
    {
        public int PORT;
        public char[] PinChars;
        public bool[] Pins;
        public bool isGPI;
        /// <summary>
        /// Expects exactly two parts split on single spaces. "3 hLlH" gives PORT 3 and Pins
        /// true,false,false,true, with only 'h' or 'H' counting as high. Any other shape, such as a
        /// double space, leaves PORT at 0 and both arrays null. A non-numeric port makes int.Parse
        /// throw.
        /// </summary>
        public GPIO(bool isGPI, string line)
        {
            this.isGPI = isGPI;
            string[] parts = line.Split(' ');
            if (parts.Length == 2)
            {
                PORT = int.Parse(parts[0]);
                PinChars = parts[1].ToArray();
                Pins = PinChars.Select(ch => ch == 'h' || ch == 'H').ToArray();
            }
        }
    }
    /// <summary>
    /// ResponseObject
    /// </summary>
    public class ResponseObject
    {
        public int Type;
        /// <summary>
        /// Same unchecked two-way cast as PFResponseObject.TypeEnum.
        /// </summary>
        public ResponseType TypeEnum { get => (ResponseType)Type; set => Type = (int)value; }
        public object Response { get; set; }
    }
    #endregion
}
