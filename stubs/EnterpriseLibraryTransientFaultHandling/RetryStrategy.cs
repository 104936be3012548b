// Stand-in for Microsoft.Practices.EnterpriseLibrary.TransientFaultHandling.RetryStrategy (outside code, not served):
// RetryStrategy.DefaultExponential and FastFirstRetry, which 089 hands to the DocumentDB reliable client.
using System;

namespace Microsoft.Practices.EnterpriseLibrary.TransientFaultHandling
{
    /// <summary>Decides whether another try follows a failure, and after what delay.</summary>
    public delegate bool ShouldRetry(int retryCount, Exception lastException, out TimeSpan delay);

    public abstract class RetryStrategy
    {
        /// <summary>Ten tries, delays doubling from one second up to thirty seconds.</summary>
        public static readonly RetryStrategy DefaultExponential =
            new ExponentialBackoff(10, TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(30), TimeSpan.FromSeconds(1));

        protected RetryStrategy(bool firstFastRetry)
        {
            FastFirstRetry = firstFastRetry;
        }

        /// <summary>When true, the first retry runs at once, without its delay.</summary>
        public bool FastFirstRetry { get; set; }

        public abstract ShouldRetry GetShouldRetry();
    }

    public class ExponentialBackoff : RetryStrategy
    {
        private readonly int retryCount;
        private readonly TimeSpan minBackoff;
        private readonly TimeSpan maxBackoff;
        private readonly TimeSpan deltaBackoff;

        public ExponentialBackoff(int retryCount, TimeSpan minBackoff, TimeSpan maxBackoff, TimeSpan deltaBackoff)
            : base(true)
        {
            this.retryCount = retryCount;
            this.minBackoff = minBackoff;
            this.maxBackoff = maxBackoff;
            this.deltaBackoff = deltaBackoff;
        }

        public override ShouldRetry GetShouldRetry()
        {
            return delegate (int currentRetryCount, Exception lastException, out TimeSpan delay)
            {
                if (currentRetryCount < retryCount)
                {
                    double ms = minBackoff.TotalMilliseconds + (Math.Pow(2.0, currentRetryCount) - 1) * deltaBackoff.TotalMilliseconds;
                    delay = TimeSpan.FromMilliseconds(Math.Min(ms, maxBackoff.TotalMilliseconds));
                    return true;
                }
                delay = TimeSpan.Zero;
                return false;
            };
        }
    }
}
