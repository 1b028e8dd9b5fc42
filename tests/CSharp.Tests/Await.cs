using System;
using System.Collections.Concurrent;
using Xunit;

// Takes what the tests' event handlers collect, failing when nothing comes in time.
static class Await
{
    static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

    public static T Next<T>(BlockingCollection<T> items)
    {
        Assert.True(items.TryTake(out var item, Wait), "timed out waiting for " + typeof(T).Name);
        return item;
    }

    // Takes items until one matches, failing on timeout.
    public static T NextWhere<T>(BlockingCollection<T> items, Func<T, bool> match)
    {
        while (true)
        {
            var item = Next(items);
            if (match(item)) return item;
        }
    }
}
