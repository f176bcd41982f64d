using System;
using System.Runtime.Caching;

namespace CalmeFen.Libs
{
    /// <summary>
    /// The cache shared by the processes of one installation; a POS runs a single process, so it
    /// lives in this process's memory. A zero lifetime keeps the value until it is replaced.
    /// </summary>
    internal static class DistributedCache
    {
        private static readonly MemoryCache cache = new MemoryCache("DistributedCache");

        public static T Get<T>(string key)
        {
            return cache.Get(key) is T value ? value : default(T);
        }

        public static void AddOrUpdate(string key, object value, TimeSpan lifetime)
        {
            var policy = new CacheItemPolicy();
            if (lifetime > TimeSpan.Zero)
                policy.AbsoluteExpiration = DateTimeOffset.Now.Add(lifetime);
            cache.Set(key, value, policy);
        }
    }
}
