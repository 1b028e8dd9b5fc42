/*
 * EventArgs carriers for three notifications: a new login status, an enabled flag and a logging
 * flag. Each value is set in the constructor and has no setter afterwards.
 */
using LuaEngine;
using System;

public class LoginStatusChangedEventArgs : EventArgs
{
    public PathfinderLoginStatus NewLoginStatus { get; }

    public LoginStatusChangedEventArgs(PathfinderLoginStatus newLoginStatus)
    {
        NewLoginStatus = newLoginStatus;
    }
}

public class EnabledStatusChangedEventArgs : EventArgs
{
    public bool Enabled { get; }
    public EnabledStatusChangedEventArgs(bool enabled)
    {
        Enabled = enabled;
    }
}

public class LoggingStatusChangedEventArgs : EventArgs
{
    public bool NewLoggingStatus { get; }

    public LoggingStatusChangedEventArgs(bool newLoggingStatus)
    {
        NewLoggingStatus = newLoggingStatus;
    }
}
