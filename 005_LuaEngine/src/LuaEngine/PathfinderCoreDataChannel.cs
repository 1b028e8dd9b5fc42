/*
 * Drives a line-based text protocol over TCP: on connect it logs in, and it sends get, sub, unsub
 * and set commands, each tagged with a $TXID and kept in a bounded history. Get, sub and unsub
 * requests made before login completes wait in MessageQueue and are replayed once LoginStatus
 * becomes successful. After a login successful reply, completion may wait for a selected Devices#0
 * flag, polled every 3 s, and then an optional delay. Received indi lines are either error
 * replies, matched to the sent request by TXID, or property updates merged into PropertyTree and
 * forwarded through SendToWebSockets and UpdateSyncGroups.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Text;
using System.Timers;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using LiteDB;
using System.Threading;
using NLua.Exceptions;

namespace LuaEngine
{
    public class PathfinderCoreDataChannel : TcpRxClientDataChannel
    {
		/// <summary>
		/// Last TXID handed out; it is only changed through Interlocked, so concurrent senders get
		/// distinct ids.
		/// </summary>
		private int txCounter;
		/// <summary>
		/// Caps both the TXID range, 1 to 5000, and the number of sent messages kept for error
		/// matching.
		/// </summary>
		private const int MaxQueueSize = 5000;
        public event EventHandler<WebSocketSendEventArgs> SendToWebSockets;
        public event EventHandler<UpdateSyncGroupEventArgs> UpdateSyncGroups;
        public event EventHandler<EnabledStatusChangedEventArgs> OnEnabledStatusChanged;
        public event EventHandler<LoginStatusChangedEventArgs> OnLoginStatusChanged;
        public event EventHandler<LoggingStatusChangedEventArgs> OnLoggingStatusChanged;

        /// <summary>
        /// History of sent lines with their TXID and send time, guarded by queueLock;
        /// HandleIndiMessages reads it to attach an error reply to the request that caused it.
        /// </summary>
        private List<MessageData> messageQueue = new List<MessageData>();
        /// <summary>
        /// Errors found that way; exposed as ErrorList and emptied by ClearErrors.
        /// </summary>
        private List<ErrorMessageData> errorMessageQueue = new List<ErrorMessageData>();

        public Dictionary<PathfinderCoreDataChannel, ConnectionStatus> channelStates = new Dictionary<PathfinderCoreDataChannel, ConnectionStatus>();
        public Dictionary<PathfinderCoreDataChannel, DateTime> channelConnectionTimes = new Dictionary<PathfinderCoreDataChannel, DateTime>();

        public override string Type
        {
            get { return "pfCoreClient"; }
        }

        /// <summary>
        /// Tree of every property path seen in indi updates, with one nested object per
        /// dot-separated segment.
        /// </summary>
        public JObject PropertyTree { get; set; } = new JObject();

        public bool AlertingEnabled;
        /// <summary>
        /// Requests made before login completes wait here as MessageQueueType items holding the
        /// text and the send method to call again; JsonIgnore keeps the queue out of Newtonsoft
        /// serialization of the channel.
        /// </summary>
        [JsonIgnore]
        public Queue MessageQueue = Queue.Synchronized(new Queue());
        private Dictionary<string,PathfinderProperty> Propertys { get; set; } = new Dictionary<string,PathfinderProperty>();

        /// <summary>
        /// Repeats the flag request every 3 s while login awaits the flag; it is replaced on each
        /// login and disposed when the flag arrives or the link drops.
        /// </summary>
        private System.Timers.Timer ServicesLoadedTimer;

        /// <summary>
        /// AllServicesLoaded, LoadComplete and SystemStartupState each select a flag; any other
        /// value, none included, needs no flag, and login completes on the login successful reply.
        /// </summary>
        public string _allServicesLoaded = "AllServicesLoaded";
        /// <summary>
        /// Selects which Devices#0 flag must report ready before login counts as successful.
        /// Setting it to "none" (any case) stops the polling timer and, if login is waiting for the
        /// flag, completes it at once.
        /// </summary>
        public string AllServicesLoaded
        {
            get
            {
                return _allServicesLoaded;
            }
            set
            {
                if (_allServicesLoaded != value)
                {
                    _allServicesLoaded = value;

                    // ToLower is called on the new value, so assigning null throws once it differs
                    // from the current value.
                    if (value.ToLower() == "none")
                    {
                        if (ServicesLoadedTimer != null)
                        {
                            ServicesLoadedTimer.Stop();
                            // Removing through a new delegate instance works because delegate
                            // equality compares target and method.
                            ServicesLoadedTimer.Elapsed -= new ElapsedEventHandler(SendServicesLoaded);
                            ServicesLoadedTimer.Dispose();
                            ServicesLoadedTimer = null;
                        }

                        if (LoginStatus == PathfinderLoginStatus.awaitingservicesloadedflag)
                        {
                            LoginStatus = PathfinderLoginStatus.successful;
                            handleQueuedMessages();
                        }
                    }
                }
            }
        }

        public string Username;
        public string Password;
		/// <summary>
		/// Pause after the flag reports ready before login counts as successful; 0 or less skips
		/// the pause.
		/// </summary>
		public int AllServiceLoadedDelay; // in seconds

        private PathfinderLoginStatus loginStatus = PathfinderLoginStatus.none;
        public PathfinderLoginStatus LoginStatus
        {
            get
            {
                return loginStatus;
            }
            set
            {
                // The event fires only on an actual change, so setting the same status again
                // raises nothing.
                if (loginStatus != value)
                {
                    loginStatus = value;
					OnLoginStatusChanged?.Invoke(this, new LoginStatusChangedEventArgs(value));
                }
            }
        }

        private IPAddress Address;
        public short HttpPort = 80;

        /// <summary>
        /// Returns the live list, not a copy, so later errors and ClearErrors show through it.
        /// </summary>
        public List<ErrorMessageData> ErrorList
        {
            get { return errorMessageQueue; }
        }

        public void ClearErrors()
        {
            errorMessageQueue.Clear();
        }

        public PathfinderCoreDataChannel()
        {
            // Subscribed in the constructor, so a Disconnected status resets login even if Connect
            // was never called through this class.
            ConnectionStatusChanged += HandleConnectionStatusChanged;
            RetryInterval = 2000;
        }
        
        /// <summary>
        /// Any loss of the link resets login and stops the flag poll and the delay, so the next
        /// connect repeats the full login and services-loaded sequence.
        /// </summary>
        private void HandleConnectionStatusChanged(object sender, ConnectionStatusChangedEventArgs e)
        {
            if (e.Status == ConnectionStatus.Disconnected)
            {
                ServicesLoadedTimer?.Dispose();
                ServicesLoadedTimer = null;
                _delayTimer?.Dispose();
                _delayTimer = null;
                // Drops any half-received line, so bytes from the old connection are not joined to
                // the next one.
                partialLine = "";
                LoginStatus = PathfinderLoginStatus.none;
            }
            else if (e.Status == ConnectionStatus.Disposed)
            {
                LoginStatus = PathfinderLoginStatus.none;
            }
        }

        /// <summary>
        /// Created on the first Connect and reused, so the -= below finds and removes the earlier
        /// subscription.
        /// </summary>
        private EventHandler<ConnectionStatusChangedEventArgs> connectHandler;

        public override void Connect()
        {
			EventHandler<ConnectionStatusChangedEventArgs> handler = connectHandler ?? (connectHandler = (s, e) =>
			{

				if (e.Status == ConnectionStatus.Connected)
				{
					// Login is sent on each Connected status, so a reconnect logs in again.
					Login();
					KeepAliveEnabled = true;
				}
				if (e.Status == ConnectionStatus.Disconnected)
				{
					KeepAliveEnabled = false;
				}
			});

			// unregister then register to prevent multiple handlers piling up
			ConnectionStatusChanged -= handler;
			ConnectionStatusChanged += handler;
			base.Connect();
        }

        public void Login()
        {
            if (IsConnected)
            {
                // The leading CRLF starts Login on a fresh line; Send then adds the $TXID tag and
                // the closing CRLF.
                Send("\r\n"+"Login" + " " + Username + " " + Password);
            }
        }

        /// <summary>
        /// Wraps the base LoggingEnabled flag so that changes raise OnLoggingStatusChanged; setting
        /// LoggingEnabled directly raises nothing.
        /// </summary>
        public bool Logging
        {
            get
            {
                return LoggingEnabled;
            }
            set
            {
                if (LoggingEnabled != value)
                {
                    LoggingEnabled = value;
					OnLoggingStatusChanged?.Invoke(this, new LoggingStatusChangedEventArgs(value));
				}
            }
        }

        /// <summary>
        /// Declared new, so it runs only when the channel is used through this class's type; a set
        /// through a base-class reference raises no OnEnabledStatusChanged.
        /// </summary>
        public new bool Enabled
        {
            get
            {
                return base.Enabled;
            }
            set
            {
                if (base.Enabled != value)
                {
                    base.Enabled = value;
                    OnEnabledStatusChanged?.Invoke(this, new EnabledStatusChangedEventArgs(value));
                }
            }
        }

        public short PriorityLevel { get; set; }

        /// <summary>
        /// JObject.ToString gives indented JSON of the whole tree.
        /// </summary>
        public string GetPropertyTree()
        {
            return PropertyTree.ToString();
        }

        [ExposeMethod]
        public void SendGet(string message)
        {
            // Gets are allowed while awaiting the flag, because the flag request and the initial
            // get . are themselves sent through SendGet in that state.
            if (loginStatus == PathfinderLoginStatus.successful || loginStatus == PathfinderLoginStatus.awaitingservicesloadedflag)
            {
                Send("get " + message);
            }
            else if ((Enabled && firstConnect) || IsConnected)
            {
                MessageQueue.Enqueue(new MessageQueueType() { data = message, callback = SendGet });
            }
        }

        [ExposeMethod]
        public void SendSub(string message)
        {
            // Unlike gets, subscriptions wait for full success, so they are queued during the flag
            // wait and the delay.
            if (loginStatus == PathfinderLoginStatus.successful)
                Send("sub " + message);
            else if ((Enabled && firstConnect) || IsConnected)
            {
                MessageQueue.Enqueue(new MessageQueueType() { data = message, callback = SendSub });
            }
        }

        
        public void SendReadOnlyGet(string message)
        {
            // The queued copy already carries $RESYNC and is replayed through SendGet, so it goes
            // out as get message $RESYNC; in indi replies ParsePropertiesToArray turns $RESYNC
            // into txid_readonly for sync groups.
            if (loginStatus == PathfinderLoginStatus.successful)
            {
                Send("get " + message + " $RESYNC");
            }
            else if ((Enabled && firstConnect) || IsConnected)
            {
                MessageQueue.Enqueue(new MessageQueueType() { data = message + " $RESYNC", callback = SendGet });
            }
        }

        /// <summary>
        /// Decodes the selected bytes as UTF-8 before sending.
        /// </summary>
        public void SendSet(byte[] buffer, int offset, int length)
        {
            SendSet(Encoding.UTF8.GetString(buffer, offset, length));
        }
        
        public void SendUnSub(byte[] buffer, int offset, int length)
        {
            SendUnSub(Encoding.UTF8.GetString(buffer, offset, length));
        }

        public void SendSub(byte[] buffer, int offset, int length)
        {
            SendSub(Encoding.UTF8.GetString(buffer, offset, length));
        }
        /// <summary>
        /// An indi line carrying $SETID has it passed to UpdateSyncGroups as setId rather than as a
        /// property.
        /// </summary>
        public void SendSyncSet(string message)
        {
            SendSet(message + " $SETID=DM");
        }
        [ExposeMethod]
        public void SendSet(string message)
        {
            // Any message containing the <#UNDEFINED#> marker is dropped.
            if (message == "<#UNDEFINED#>" || message.Contains("<#UNDEFINED#>")) return;
            
            // Sets are never queued; before login succeeds they are discarded.
            if (loginStatus == PathfinderLoginStatus.successful)
                Send("set " + message);
        }

        [ExposeMethod]
        public void SendUnSub(string message)
        {
            if (loginStatus == PathfinderLoginStatus.successful)
                Send("unsub " + message);
            else if ((Enabled && firstConnect) || IsConnected)
            {
                MessageQueue.Enqueue(new MessageQueueType() { data = message, callback = SendUnSub });
            }
        }

        [ExposeMethod]
        public void Send(string message)
		{
			// Get the next TXID (thread-safe)
			int currentTxId = Interlocked.Increment(ref txCounter);

			// Reset TXID if it reaches the max queue size: the ids go on from 1, and only the
			// last thread past the size resets the counter, so none repeats or is 0
			if (currentTxId > MaxQueueSize)
			{
				// Example: with the counter at 5000, the increment gives 5001, this send uses id
				// 1, the counter is reset to 1, and the next sender gets 2.
				Interlocked.CompareExchange(ref txCounter, currentTxId - MaxQueueSize, currentTxId);
				currentTxId -= MaxQueueSize; // Reload new TXID
			}
			string txidTag = $" $TXID={currentTxId}";

			message += txidTag;
			DateTime txUtcTime = DateTime.UtcNow;

			// Lock access to the queue
			lock (queueLock)
			{
				// Ensure the queue does not exceed max size
				if (messageQueue.Count >= MaxQueueSize)
				{
					// At most 5000 entries are kept; once the oldest is removed, an error reply
					// for it finds no match.
					messageQueue.RemoveAt(0); // Remove the oldest message
				}

				// Store transmitted message
				messageQueue.Add(new MessageData { UtcTime = txUtcTime, Message = message, TxId = currentTxId });
			}

			// Convert message to bytes and send
			byte[] sendBuffer = Encoding.UTF8.GetBytes(message + "\r\n");
			// The message is in the history before its bytes go out through the byte-array Send.
			this.Send(sendBuffer, 0, sendBuffer.Length);
		}

		/// <summary>
		/// The start of a line whose end has not been received yet.
		/// </summary>
		private string partialLine = "";

		/// <summary>
		/// Returns one PFResponseObject for each login or indi line in this read; other lines hit
		/// the continue and add nothing.
		/// </summary>
		protected override object ParseData(byte[] buffer, int offset, int length)
        {
            // Convert the received bytes to a string, after what is left of the last read
            string receivedText = partialLine + Encoding.ASCII.GetString(buffer, offset, length);
            // Split the string into lines based on newlines
            List<PFResponseObject> response = new List<PFResponseObject>();
            // CR and LF are both treated as separators, and empty entries are dropped, so CRLF
            // does not produce blank lines. A line not yet ended waits for the next read.
            int end = receivedText.LastIndexOfAny(new[] { '\r', '\n' }) + 1;
            partialLine = receivedText.Substring(end);
            string[] lines = receivedText.Substring(0, end).Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string line in lines)
            {
				// Extract and remove $TXID
				Regex rxIdRegex = new Regex(@"\$TXID=(\d+)");
				Match rxIdMatch = rxIdRegex.Match(line);
				string cleanedLine = line;
				int receivedTxId = 0;

				if (rxIdMatch.Success)
				{
					receivedTxId = int.Parse(rxIdMatch.Groups[1].Value);
					cleanedLine = rxIdRegex.Replace(line, "").Trim(); // Remove $TXID and trim spaces
				}
				PFResponseObject rx = new PFResponseObject();

				// Splits at the first space into the command word and the rest, so login
				// successful gives login and successful.
				string[] messages = cleanedLine.Split(new[] { ' ' }, 2);


                switch (messages[0])
                {
                    case "login":
                        // A bare "login" line has no messages[1] and matches no case.
                        switch (messages.Length > 1 ? messages[1] : "")
                        {
                            case "none":
                                // none means the session is not logged in, so Login is sent again.
                                LoginStatus = PathfinderLoginStatus.none;
                                this.Login();
                                break;
                            case "error":
                                LoginStatus = PathfinderLoginStatus.failed;
                                break;
                            case "successful":
                                string servicesLoadedFlag = null;

                                
								// The match is exact and case-sensitive; none or any other value
								// leaves the flag null and takes the immediate-success branch
								// below.
								if (AllServicesLoaded == "AllServicesLoaded")
                                    servicesLoadedFlag = "Devices#0 AllServicesLoaded";
                                else if (AllServicesLoaded == "LoadComplete")
                                    servicesLoadedFlag = "Devices#0 LoadComplete";
                                else if (AllServicesLoaded == "SystemStartupState")
                                    servicesLoadedFlag = "Devices#0 SystemStartupState";

                                // A repeated login successful while already awaiting the flag
                                // fails this test and falls to the branch below, which completes
                                // login at once.
                                if (servicesLoadedFlag != null && loginStatus != PathfinderLoginStatus.awaitingservicesloadedflag)
                                {
                                    LoginStatus = PathfinderLoginStatus.awaitingservicesloadedflag;
									// Sent after the status change, so SendGet transmits it
									// instead of queueing it.
									this.SendGet(".");
									if (ServicesLoadedTimer != null)
                                    {
                                        ServicesLoadedTimer.Stop();
                                        ServicesLoadedTimer.Elapsed -= new ElapsedEventHandler(SendServicesLoaded);
                                        ServicesLoadedTimer.Dispose();
                                        ServicesLoadedTimer = null;
                                    }
                                    // Elapsed runs on a thread-pool thread, so SendServicesLoaded
                                    // can overlap with incoming reads.
                                    ServicesLoadedTimer = new System.Timers.Timer(3000);
                                    ServicesLoadedTimer.Elapsed += new ElapsedEventHandler(SendServicesLoaded);
                                    ServicesLoadedTimer.AutoReset = true;
                                    ServicesLoadedTimer.Enabled = true;


                                    // The first flag request; the timer repeats it until
                                    // HandleIndiMessages sees the flag or the link drops.
                                    this.SendGet(servicesLoadedFlag);
                                }
                                else if (LoginStatus != PathfinderLoginStatus.successful)
                                {
                                    LoginStatus = PathfinderLoginStatus.successful;
                                    // Sends get . as the flag branch does, then replays the queued
                                    // requests.
                                    this.SendGet(".");
                                    handleQueuedMessages();
                                }
								break;
                        }
                        break;
                    case "indi":
						HandleIndiMessages(cleanedLine, receivedTxId);
                        break;
                    default:
                        continue;
                }

                response.Add(rx);
            }
            // Send for parsing
            return response;
        }

        /// <summary>
        /// Re-sends the selected flag request on each tick; if AllServicesLoaded has since changed
        /// to a value with no flag, the tick sends nothing.
        /// </summary>
        private void SendServicesLoaded(object sender, ElapsedEventArgs e)
        {
            if (AllServicesLoaded == "AllServicesLoaded")
                SendGet("Devices#0 AllServicesLoaded");
            else if (AllServicesLoaded == "LoadComplete")
                SendGet("Devices#0 LoadComplete");
            else if (AllServicesLoaded == "SystemStartupState")
                SendGet("Devices#0 SystemStartupState");
        }

		/// <summary>
		/// Guards messageQueue between Send and the TXID lookup in HandleIndiMessages.
		/// </summary>
		private readonly object queueLock = new object();

		/// <summary>
		/// Handles indi lines: error replies, the services-loaded flag, and otherwise property
		/// updates, built into PropertyTree for SendToWebSockets and passed to sync groups.
		/// </summary>
		private void HandleIndiMessages(string line, int txid)
        {
			// The sent request with the same TXID is looked up; if it was already evicted, or the
			// reply had no TXID, no error is recorded.
			if (line.Contains("indi NONE"))
			{
				// Lock the queue to ensure thread safety
				lock (queueLock)
				{
					var topMessage = messageQueue.FirstOrDefault(x => x.TxId == txid);

					if (topMessage != null)
					{
						errorMessageQueue.Add(new ErrorMessageData
						{
							TxId = txid,
							UtcTime = topMessage.UtcTime,
							Message = topMessage.Message,
							ErrorLine = line
						});
					}
				}
				return;
			}

            // Only the flag that AllServicesLoaded selects counts: with LoadComplete chosen,
            // LoadComplete=True ends the wait but AllServicesLoaded=True does not.
            var servicesLoaded = line.Contains("AllServicesLoaded=True") && AllServicesLoaded == "AllServicesLoaded";
            var loadComplete = line.Contains("LoadComplete=True") && AllServicesLoaded == "LoadComplete";
            var startupComplete = line.Contains("SystemStartupState=Complete") && AllServicesLoaded == "SystemStartupState";
            // A flag line that arrives when login is not waiting for it falls through to the
            // property-update branch.
            if ((servicesLoaded || loadComplete || startupComplete) && LoginStatus == PathfinderLoginStatus.awaitingservicesloadedflag)
            {
                if (ServicesLoadedTimer != null)
                {
                    ServicesLoadedTimer.Dispose();
                    ServicesLoadedTimer = null;
                }

                // With a positive delay, success is deferred to DelayTimer_Elapsed.
                if (AllServiceLoadedDelay > 0 && LoginStatus != PathfinderLoginStatus.servicesloadedflagdelaywaiting)
                {
                    StartDelayedSuccessHandler();
                }
                else
                {
                    LoginStatus = PathfinderLoginStatus.successful;
                    handleQueuedMessages();
                }
            }
            else
            {
                // The browse tree: dots inside IPs, times and bracketed lists become '*', so
                // splitting the path on '.' does not cut through those values.
                SendToWebSockets?.Invoke(this, new WebSocketSendEventArgs() { data = HandleIndiUpdate(ParseOutProperties(line.Substring(4).Trim()), PropertyTree) });
                // Uses the unstarred line: indi A.B x=1,y=2 gives path A.B and values x=1 and y=2.
                var msgs = line.Split(new[] { ' ' }, 3);
                if (msgs.Length >= 3)
                {
                    string path = msgs[1];                        
                    string[] values = ParsePropertiesToArray(msgs[2], out bool containsResync, out string setId);

                    UpdateSyncGroups?.Invoke(this, new UpdateSyncGroupEventArgs()
                    {
                        path = path,
                        value = values,
                        txid_readonly = containsResync,
                        setId = setId
                    });
                }
            }
        }


		/// <summary>
		/// One-shot timer for the post-flag delay; its Elapsed handler compares its sender with
		/// this field to ignore stale timers.
		/// </summary>
		private System.Timers.Timer _delayTimer;

		private void StartDelayedSuccessHandler()
		{
            LoginStatus = PathfinderLoginStatus.servicesloadedflagdelaywaiting;

            if (_delayTimer != null){
				_delayTimer.Stop();
				_delayTimer.Dispose();
				_delayTimer = null;
			}

			// The delay is given in seconds, so a delay of 5 gives 5000 ms.
			_delayTimer = new System.Timers.Timer((AllServiceLoadedDelay * 1000));
			_delayTimer.AutoReset = false;
			_delayTimer.Elapsed += DelayTimer_Elapsed;
			_delayTimer.Start();
		}

		private void DelayTimer_Elapsed(object sender, ElapsedEventArgs e)
		{
			// A delay stopped or started again since (the link was lost) completes no login.
			if (sender != _delayTimer)
				return;
			if (_delayTimer != null)
			{
				_delayTimer.Stop();
				_delayTimer.Dispose();
				_delayTimer = null;
			}

			LoginStatus = PathfinderLoginStatus.successful;
			handleQueuedMessages();
		}

		/// <summary>
		/// Splits a property list into name=value strings and pulls out $RESYNC and $SETID.
		/// Example: a=1,b="x y" $RESYNC c gives a=1, b=x y and c=, with containsResync true; a bare
		/// name becomes name= and a bare $SETID is dropped.
		/// </summary>
		private static string[] ParsePropertiesToArray(string input, out bool containsResync, out string setId)
        {
            List<string> properties = new List<string>();
            containsResync = false;
            setId = null;

            int i = 0;
            while (i < input.Length)
            {
                // Extract property name
                int nameStart = i;
                while (i < input.Length && input[i] != '=' && input[i] != ' ') i++;
                // A name ends at = or a space; commas do not end it.
                string name = input.Substring(nameStart, i - nameStart).Trim();

                if (i < input.Length && input[i] == '=') // Property-value pair
                {
                    i++; // Skip '='
                    string value = "";

                    // The quotes are stripped. A quote preceded by a backslash does not end the
                    // value, and the backslash is kept; without a closing quote the value runs to
                    // the end.
                    if (i < input.Length && input[i] == '"')
                    {
                        // Handle quoted value
                        int valueStart = ++i;
                        while (i < input.Length && (input[i] != '"' || input[i - 1] == '\\')) i++;
                        value = input.Substring(valueStart, i - valueStart);
                        i++; // Skip closing quote
                    }
                    else if (i < input.Length && input[i] == '[')
                    {
                        // Handle bracketed array
                        int valueStart = i;
                        i++;
                        while (i < input.Length && input[i] != ']') i++;
                        // Brackets are kept in the value; with no closing bracket the value stays
                        // empty and the scan is at the end.
                        if (i < input.Length && input[i] == ']')
                        {
                            i++;
                            value = input.Substring(valueStart, i - valueStart);
                        }
                    }
                    else if (i + 12 < input.Length && input.Substring(i, 12) == "%BeginEncap%")
                    {
                        // Handle encapsulated value
                        int valueStart = i + 12;
                        i += 12;
                        while (i + 10 <= input.Length && input.Substring(i, 10) != "%EndEncap%") i++;
                        // The markers are removed from the value, and with no %EndEncap% the value
                        // stays empty; the opening marker is recognised only if at least one
                        // character follows it.
                        if (i + 10 <= input.Length && input.Substring(i, 10) == "%EndEncap%")
                        {
                            value = input.Substring(valueStart, i - valueStart);
                            i += 10;
                        }
                    }
                    else
                    {
                        // Handle unquoted value
                        int valueStart = i;
                        while (i < input.Length && input[i] != ' ' && input[i] != ',') i++;
                        // An unquoted value ends at a space or a comma.
                        value = input.Substring(valueStart, i - valueStart);
                    }

                    // Add property if not special
                    if (i < input.Length && input[i] == ',') i++; // Skip comma
                    // $SETID=value goes out through setId instead of the list, and a later $SETID
                    // overwrites an earlier one.
                    if (name == "$SETID")
                    {
                        setId = value;
                    }
                    else
                    {
                        properties.Add($"{name}={value}");
                    }
                }
                else if (name.Length > 0)
                {
                    // Handle boolean-only property
                    if (name == "$RESYNC") containsResync = true;
                    else if (name != "$SETID") properties.Add($"{name}=");
                }

                // Skip spaces
                while (i < input.Length && input[i] == ' ') i++;
            }

            return properties.ToArray();
        }

        /// <summary>
        /// Replays requests in arrival order through their stored send method; every caller sets
        /// LoginStatus to successful first, so each request is sent rather than queued again.
        /// </summary>
        private void handleQueuedMessages()
        {
            while (MessageQueue.Count > 0)
            {       
                var t = (MessageQueueType)MessageQueue.Dequeue();
                t.callback(t.data);
            }
        }

        /// <summary>
        /// Each match is replaced wherever that text occurs in the string, not only at its
        /// position. Example: 12:30:45.123 becomes 12:30:45*123.
        /// </summary>
        private string ParseOutProperties(string prop)
        {
            //IP Addresses
            Regex IP_pattern = new Regex(@"\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}(?:\/\d{2})?");
            foreach (Match match in IP_pattern.Matches(prop))
            {
                string modified = match.Value.Replace(".", "*");
                prop = prop.Replace(match.Value, modified);
            }

            Regex sec_pattern = new Regex(@"[0-2][0-9]:[0-5][0-9]:[0-5][0-9].[0-9][0-9][0-9]");
            foreach (Match match in sec_pattern.Matches(prop))
            {
                string modified = match.Value.Replace(".", "*");
                prop = prop.Replace(match.Value, modified);
            }

            Regex neighbor_pattern = new Regex(@"\[[^\.]*\.([^\.]*\.)*[^\.]*\]");
            foreach (Match match in neighbor_pattern.Matches(prop))
            {
                string modified = match.Value.Replace(".", "*");
                prop = prop.Replace(match.Value, modified);
            }

            return prop;
        }

        /// <summary>
        /// Walks the dotted path one segment per recursive call, creating missing objects under
        /// root, and stores the name=value pairs on the last segment. The result is the whole tree
        /// as JSON from its root, not the change. Example: A.B x=1,y=2 on an empty tree creates A,
        /// sends get A $DONE, recurses with .B x=1,y=2 on A, creates B and sets x and y to the
        /// strings 1 and 2.
        /// </summary>
        private string HandleIndiUpdate(string properties, JToken root)
        {
            string ret = "";
            string props = "";
            string[] pval = new string[0];
            string[] pathParts;

            if (properties.IndexOf(" ") != -1)
            {
                props = properties.Substring(0, properties.IndexOf(" "));
                pathParts = props.Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
                //check for encapsulated properties
                string vals = properties.Substring(properties.IndexOf(" "), properties.Length - properties.IndexOf(" "));
                // Splits on commas that are followed by an even number of quotes, so commas inside
                // quotes stay; the captured commas are then filtered out. Example: a="1,2",b=3
                // gives a="1,2" and b=3.
                pval = System.Text.RegularExpressions.Regex.Split(vals, @"(,)(?=(?:[^""]|""[^""]*"")*$)").Where(s => s != ",").ToArray();
                // An encapsulated value may contain commas, so all the pieces are joined back into
                // one entry.
                if (pval[0].Contains("%BeginEncap%"))
                {
                    pval[0] = String.Join(",", pval);
                    pval = pval.Where(w => w == pval[0]).ToArray();
                }
            }
            else
            {
                pathParts = properties.Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            }

            // handle processing
            foreach (var section in pathParts)
            {
                if (!root.ToObject<JObject>().ContainsKey(section))
                {
                    root[section] = new JObject();

                    ret = root.Root.ToObject<JObject>().ToString();

                    // Only a new segment directly under the tree root triggers a get segment
                    // $DONE.
                    if (root.Parent == null)
                    {
                        if (section.Contains("Routers"))
                        {
                            SendGet(section + " $DONE");
                        }
                        else
                        {
                            SendGet(section + " $DONE");
                        }
                    }

                    // The offset skips the dot that starts the remainder in recursive calls, where
                    // properties looks like .B x=1.
                    int offset = ((properties.StartsWith(".")) ? 1 : 0);
                    // A non-empty rest of the path means more segments follow, so the walk
                    // recurses into the child and the loop stops.
                    if (props.Substring(((section.Length < props.Length) ? section.Length + offset : 0)) != "")
                    {
                        ret = HandleIndiUpdate(properties.Substring(section.Length + offset), root[section]);
                        break;
                    }
                    else
                    {
                        //handle creation of value here
                        for (int i = 0; i < pval.Length; i++)
                        {
                            try
                            {
                                // Empty parts are dropped. Names starting with $ are skipped, a
                                // pair with no value throws on p[1] and is swallowed by the catch,
                                // and only the text before a second = is kept.
                                string[] p = pval[i].Split(new[] { '=' }, StringSplitOptions.RemoveEmptyEntries);
                                if (!p[0].Trim().StartsWith("$"))
                                    root[section][p[0].Trim()] = p[1];
                            }
                            catch
                            {

                            }
                        }
                    }
                }
                else
                {
                    int offset = ((properties.StartsWith(".")) ? 1 : 0);
                    if (props.Substring(((section.Length < props.Length) ? section.Length + offset : 0)) != "")
                    {
                        // Every occurrence of the segment followed by a space is removed from the
                        // remainder before recursing.
                        ret = HandleIndiUpdate(properties.Substring(section.Length + offset).Replace(section + " ", ""), root[section]);
                        break;
                    }
                    else
                    {
                        for (int i = 0; i < pval.Length; i++)
                        {
                            try
                            {
                                string[] p = pval[i].Split(new[] { '=' }, StringSplitOptions.RemoveEmptyEntries);
                                if (!p[0].Trim().StartsWith("$"))
                                    root[section][p[0].Trim()] = p[1];
                            }
                            catch
                            {

                            }
                        }
                    }
                    ret = root.Root.ToObject<JObject>().ToString();
                    break;
                }
            }

            // Reached when no segment set ret, for example when the path is empty.
            if (ret == "")
                ret = root.Root.ToObject<JObject>().ToString();

            return ret;
        }
    }
}
