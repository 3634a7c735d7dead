using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;
using log4net;

namespace DorneVik.DAO.Impl.DataReplication
{
	public class Cacher<T>
	{
		private static readonly ILog log = LogManager.GetLogger("DorneVik.DAO.Impl.DataReplication.Cacher");
		private static readonly Random PRNG = new Random();
		
		// the number of timeouts that should be covered by the perturbation; this should be EVEN or your edge case
		// won't apply
		private static readonly int DEFAULT_TIMEOUT_PERTURBATION_FRACTION = 4;

		// which cache items have which wait times for updates, they are specified in milliseconds
		private Dictionary<string, long> policy;
		
		public Cacher (Dictionary<string, long> policy)
		{
			this.policy = policy;
		}
		
		// invariant: each call to get<type>(cachekey) for any value of cachekey has the same type, which holds because
		//  a cachekey 'foo.bar' combines getXXX where XXX is included in 'foo' and bar is a function of the data

		private readonly Dictionary<string, CacheItem<T>> cache = new Dictionary<string, CacheItem<T>>();

		/// <summary>
		/// The delegate that defines how data is fetched when the cache decides it is time to update it (because either
		/// it hadn't been cached, or the cached data has gone stale). This emulates the [correct target-typed
		/// semantics of Java generics by exploiting the delegate's shape to delay knowing the result type until when the
		/// call is made, which is where it should be done. Thereby, I do not think the infamous C# limitation that
		/// fetch wouldn't typecheck without knowledge of R applies.
		/// </summary>
		public delegate T Fetcher();

		/// <summary>
		/// Get the value associated with the "cachekey" if it is in the cache and younger than the "timeout"; otherwise
		/// fetch the data and add it to the cache.
		/// </summary>
		///
		/// <param name="typekey"> is a *string* because the heterogeneous collection is a Dictionary -- it could
		/// also be an instance of the System DataType, but no reason is obvious why it should it be so. Whereas we
		/// don't need the flexibility the System DataType provides (because there isn't a collection of heterogeneous
		/// cache policies), the cache <em>does</em> need to be typesafe so it handles one type and
		/// indexes on the strings we'll instead use for the type key. This conforms with the general invariant that each
		/// cachekey (which amalgamates the typeKey and the dataKey) has one and only one type.
		/// </param>
		///
		/// <param name="typekey"> is string that identifies the item to be fetched and its type </param>
		/// <param name="datakey"> is the string that gives the specific identifier for the item to be
		/// fetched (name, path, etc) </param>
		/// <param name="fetcher"> a Delegate that encodes how to fetch the initial value or an update </param>
		public T fetch(string typekey, string datakey, Fetcher fetcher)
		{
			// perturb the "true" wait time to avoid the edge case in which the same node waits exactly the same
			// amount of time in all cases (rendering its behavior at odds with the designed-in desire to share
			// load smoothly).
			
			string cachekey = typekey + "." + datakey;
			
			// One dictionary holds every kind of value, keyed by typekey + "." + datakey. Callers
			// rely on each key always holding the same runtime type, because they cast the result.
			CacheItem<T> item = cache.ContainsKey(cachekey) ? cache[cachekey] : null;
			
			// keep the timeout small enough that neither the int conversion nor the perturbation overflows
			int timeout = policy.ContainsKey(typekey) ? (int)Math.Min(policy[typekey], int.MaxValue / 2) : 0;
			
			timeout = perturbTimeout(timeout, DEFAULT_TIMEOUT_PERTURBATION_FRACTION);
			
			log.DebugFormat("Timeout for cachekey '{0}': {1}", cachekey, timeout);

			// If the first fetch throws, nothing is stored, so the next call tries again.
			if (item == null)
			{
				// if the key is not already cached, invoke the fetcher, cache the result, and return it
				log.DebugFormat("Item is null, fetching initial value for cachekey '{0}'", cachekey);

				item = new CacheItem<T>(fetcher());
				cache[cachekey] = item;
			}
			else if (item.Age > timeout)
			{
				// moldy but listenable
				log.DebugFormat("Cached data is moldy, fetching new value for cachekey '{0}'", cachekey);

				try
				{
					// The new item is built before anything is written, so if the fetcher throws,
					// the old entry is still there for the catch block.
					item = new CacheItem<T>(fetcher());
				}
				catch (Exception e)
				{
					// log the error only; don't rethrow until we generate a fresh element so that we don't repeatedly
					// let the fetch time out (which, in the end-user interface, is logged as a "frozen console").
					log.WarnFormat("Item fetch failed, updating the cache time for key '{0}'", cachekey);
				
					// The stale data is rewrapped with a new stopwatch, so the age resets. Until
					// the timeout passes again, calls return the old value instead of retrying a
					// failing remote call. Only this caller sees the exception.
					item = new CacheItem<T>(item);
					cache[cachekey] = item;

					throw e;
				}

				cache[cachekey] = item;
				
				log.DebugFormat("Cached data is updated for cachekey '{0}'", cachekey);
			}
			else
			{
				// otherwise, it's time to eat the cached data -- the food, a snack, comfort, delight, etc. 
				// the item after remains an invariant -- regardless of the type -- if it was created, it's still in the fridge,
				// and the cache references the same value

				log.DebugFormat("Cache data is still fresh, using value from the fridge for cachekey '{0}'", cachekey);
			}
		
			return item.Data;
		}
		
		public void invalidate()
		{
			// Entries for every type key and server are dropped together. Each key is then fetched
			// again on its next read.
			cache.Clear();
		}
		
		public string stringOfInternalState()
		{
			StringBuilder sb = new StringBuilder();
			
			foreach (KeyValuePair<string, CacheItem<T>> entry in cache)
			{
				sb.AppendFormat("{0} => {1}\n", entry.Key, entry.Value);
			}
			
			return sb.ToString();
		}
		
		// private methods
		
		// given timeout, return a random value in the half-open interval +/- timeout/pomFraction
		private static int perturbTimeout(int timeout, int pomFraction)
		{
			// Example: timeout 6000 with fraction 4 gives an offset of 1500 and a result in [4500,
			// 7500). When the timeout is 0, both bounds are 0 and Next returns 0.
			int offset = timeout / pomFraction;
			
            return PRNG.Next(timeout - offset, timeout + offset);
		}
		
		private class CacheItem<I>
		{
			/// <summary>
			/// The stopwatch starts when the item is constructed, so Age measures time since the
			/// value was stored, or since it was rewrapped after a failed refresh.
			/// </summary>
			private Stopwatch stopwatch = Stopwatch.StartNew();

			private I data;

            public CacheItem(I data)
			{
				this.data = data;
			}
	
			/// <summary>
			/// This keeps the same data with a new stopwatch. It is used to restart the age of a
			/// stale entry without changing its value.
			/// </summary>
			public CacheItem(CacheItem<I> item)
			{
				this.data = item.data;
			}

			public long Age
			{
				get
				{
					return stopwatch.ElapsedMilliseconds;	// returns millis
				}
			}

			public I Data
			{
				get
				{
					return data;
				}
			}

			override public String ToString()
			{
				return "[" + Age + "]:" + data;
			}
		}
	}
}
