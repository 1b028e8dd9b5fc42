using System;
namespace RetryPattern
{
    /**
     * Need a RetryStrategy that holds information about
     * let's say 3 retry's with a timeout of 10 seconds
     **/
    public class RetryStrategy
    {
        private int MaxRetries { get; set; }
        private TimeSpan Interval { get; set; }

        /**
         * Initializes a new instance of the <see cref="RetryStrategy"/> class.
         * @Param maxRetries tells how many attempts are made in total
         * @Param interval tells how long to wait between retry's
         **/
        public RetryStrategy(int maxRetries, TimeSpan interval)
        {
            this.MaxRetries = maxRetries;
            this.Interval = interval;
        }

        /**
         * Gets the maximum retries.
         * @return the maximum retries.
         **/
        public int getMaxRetries()
        {
            return this.MaxRetries;
        }

        /**
         * Gets the time interval.
         * @return the time interval.
         **/
        public TimeSpan getTimeInterval()
        {
            return this.Interval;
        }
    }

    public class RetryExecutor
    {

        public RetryStrategy retryStrategy = null;

        /**
         * Initializes a new instance of the <see cref="RetryExecutor"/> class.
         * @param retryStrategy strategy determining retries and time to wait
         **/
        public RetryExecutor(RetryStrategy retryStrategy)
        {
            this.retryStrategy = retryStrategy;
        }

        /**
         * Retry the specified logic encapsulated in an anonymous C# delegate.
         * @param logic given logic to execute (SendMessage(to), SendMail(to))
         **/
        public void Retry(Action logic)
        {
            // retries counts attempts made, including the first call.
            int retries = 0;
            int maxRetries = this.retryStrategy.getMaxRetries();
            TimeSpan waitInterval = this.retryStrategy.getTimeInterval();

            // Ends only on success or when the attempt count equals maxRetries, when the last
            // failure is thrown on; a maxRetries of zero or less never matches, so failures repeat
            // without end.
            while (true)
            {
                try
                {
                    retries++;
                    logic.Invoke();
                    break; // success!
                }
                catch (Exception)
                {
                    if (retries == maxRetries)
                    {
                        throw;
                    }
                    else
                    {
                        // Blocks the calling thread for the interval before the next attempt. With
                        // 3 retries and 10 seconds, a call that always fails waits 20 seconds in
                        // total.
                        System.Threading.Tasks.Task.Delay(waitInterval).Wait();
                    }
                }
            }
        }
    }
}
