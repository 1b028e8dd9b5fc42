/*
 * Plain data classes with no behaviour. They cover queue entries pairing text data with a string
 * callback (one with a transaction id), payloads for web-socket sends and sync-group updates, and
 * UTC-timestamped message and error records carrying a TxId.
 */
using System;

public class MessageQueueObject
{
    public Action<string> callback;
    public int txtid { get; set; }
    public string data { get; set; }
}

public class WebSocketSendEventArgs
{
    public string data { get; set; }
}

public class UpdateSyncGroupEventArgs
{
    public string path { get; set; }
    public string[] value { get; set; }
    public bool txid_readonly { get; set; }
    public string setId { get; set; }
}

public class ErrorMessageData
{
    public int TxId { get; set; }
    public DateTime UtcTime { get; set; }
    public string Message { get; set; }
    public string ErrorLine { get; set; }
}

public class MessageData
{
    public DateTime UtcTime { get; set; }
    public string Message { get; set; }
    public string Response { get; set; }

    public int TxId { get; set; }
}
public class MessageQueueType
{
    public Action<string> callback;
    public string data { get; set; }
}
