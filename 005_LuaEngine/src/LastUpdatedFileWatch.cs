/*
 * Holds the last file-system change recorded for one file: change kind, time, full path and name.
 */
using System;
using System.IO;

public class LastUpdatedFileWatch
{
    public WatcherChangeTypes LastUpdatedType { get; set; }
    public DateTime LastUpdatedTime { get; set; }
    public string FullPath { get; set; }
    public string Name { get; set; }
}
