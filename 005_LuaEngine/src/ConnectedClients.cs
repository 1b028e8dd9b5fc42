/*
 * Two small data holders: zettaSite pairs a name with an integer id, and
 * ConnectedClientChangedEventArgs passes one integer through an event.
 */
using LuaEngine;
using System;

public class zettaSite
{
    public string name; public int id; public zettaSite(string name, int id) { this.name = name; this.id = id; }
}
public class ConnectedClientChangedEventArgs : EventArgs
{
    public int ConnectedClient { get; private set; }

    public ConnectedClientChangedEventArgs(int connectedClient)
    {
        ConnectedClient = connectedClient;
    }

}
