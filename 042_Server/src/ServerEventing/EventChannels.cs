/*
 * Keeps a lock-guarded table of subscriber filters keyed by id and turns trigger firings into
 * events on an output channel. RegisterEventClient appends two handlers to a caller's trigger
 * delegate. The first purges expired filters. The second queues a task that snapshots the filters
 * of that event type, runs the supplied transformer for each one, and sends every non-null result
 * stamped with the filter's next sequence number.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;
using ConnectionServiceClient;
using log4net;
using Newtonsoft.Json;
using Server.Controllers;
using Server.Services;
using ServerApp;

namespace Server.ServerEventing
{
	public class ServerEventDispatcher
	{
		private static readonly ILog Log =
			LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Stays null until UseEventChannel is called; until then, results are computed and
		/// dropped.
		/// </summary>
		private IEventChannel _channel;

		private readonly Dictionary<string, EventFilter> _filters = new Dictionary<string, EventFilter>();

		private readonly object _serverEventControllerLock = new object();
		private readonly string _licenseKey;
		private readonly ITaskRunner _taskRunner;

		public ServerEventDispatcher(string licenseKey, ITaskRunner taskRunner = null)
		{
			_licenseKey = licenseKey;
			// Without an injected runner, dispatch goes to NonBlockingTaskRunner, so whoever
			// invokes the trigger does not wait for sends.
			_taskRunner = taskRunner ?? new NonBlockingTaskRunner();
		}

		public void UseEventChannel(IEventChannel channel)
		{
			_channel = channel;
		}

		public IReadOnlyDictionary<string, EventFilter> Filters
		{
			get
			{
				lock (_serverEventControllerLock)
				{
					return _filters;
				}
			}
		}

		public EventFilter AddFilter(EventFilter eventFilter)
		{
			if (eventFilter.FilterId == null)
			{
				return null;
			}

			Log.DebugFormat("Add filter: {0}", eventFilter);

			lock (_serverEventControllerLock)
			{
				// This must run before the store below, while any previous entry with the same id
				// can still be read.
				MaintainSequenceNumbers(eventFilter);
				_filters[eventFilter.FilterId] = eventFilter;
			}

			return eventFilter;
		}

		public void RemoveFilter(string filterId)
		{
			lock (_serverEventControllerLock)
			{
				_filters.Remove(filterId);
			}

			Log.DebugFormat("Removed filter: {0}", filterId);
		}

		public void RegisterEventClient<TI, TResult>(
			string eventType,
			Func<IEnumerable<TI>, IEnumerable<string>, TResult> itemTransformer,
			ref Action<IEnumerable<TI>> eventSource
		)
		{
			// Delegates are immutable, so only the ref parameter lets these += calls change the
			// caller's field. Handlers run in subscription order, so expired filters are purged
			// synchronously before the dispatch task is queued.
			eventSource += RemoveExpiredFilters;
			eventSource += items => _taskRunner.Run(async () =>
				await DispatchEvents(eventType, itemTransformer, items)
			);
		}

		private async Task DispatchEvents<TI, TResult>(
			string eventType,
			Func<IEnumerable<TI>, IEnumerable<string>, TResult> itemTransformer,
			IEnumerable<TI> items
		)
		{
			// Materialised once, so every filter's transformer sees the same items even when the
			// source is lazy.
			var newItems = items.ToList();

			List<EventFilter> filters;
			lock (_serverEventControllerLock)
			{
				// Copied under the lock, so the awaits below iterate a private list while other
				// threads add or remove filters.
				filters = _filters.Values.Where(f => f.FilterType == eventType).ToList();
			}

			foreach (var filter in filters)
			{
				await DispatchItemsMatchingFilter(itemTransformer, filter, newItems);
			}
		}

		private async Task DispatchItemsMatchingFilter<TI, TResult>(
			Func<IEnumerable<TI>, IEnumerable<string>, TResult> itemTransformer,
			EventFilter filter,
			IEnumerable<TI> newItems)
		{
			var safeCast = filter.FilterItemsSource().SafeCast<string>();
			var resultData = itemTransformer(newItems, safeCast);

			// A null result means no event for this filter, and the counter advances only when an
			// event is sent.
			if (resultData != null && _channel != null)
				await _channel.SendEvent(
					new ServerEvent
					{
						FilterId = filter.FilterId,
						FilterType = filter.FilterType,
						SequenceNumber = filter.SequenceNumber++,
						Data = resultData,
						LicenseKey = _licenseKey
					});
		}

		private void MaintainSequenceNumbers(EventFilter eventFilter)
		{
			// If stored filter A is at 7, a replacement A starts at 7 rather than 0, so the
			// receiver's sequence continues.
			if (_filters.TryGetValue(eventFilter.FilterId, out var existingFilter))
				eventFilter.SequenceNumber = existingFilter.SequenceNumber;
		}

		private void RemoveExpiredFilters<T>(IEnumerable<T> _)
		{
			lock (_serverEventControllerLock)
			{
				var now = DateTime.UtcNow;
				var expiredFilters = _filters.Values.Where(f => f.ExpiryTime < now)
					.Select(f => f.FilterId)
					.ToList();

				foreach (var id in expiredFilters)
				{
					_filters.Remove(id);
					Log.InfoFormat("Removed expired event filter: {0}", id);
				}
			}
		}
	}

	public static class EnumberableExtensions
	{
		public static IEnumerable<T> SafeCast<T>(this System.Collections.IEnumerable source)
		{
			try
			{
				// ToList forces the cast to run inside the try, so a bad element or a null source
				// becomes an empty list.
				return source.Cast<T>().ToList();
			}
			catch (Exception)
			{
				return new List<T>();
			}
		}
	}

	public class EventFilter
	{
		public string FilterId;

		public string FilterType;

		public IEnumerable<string> FilterItems;

		public DateTime ExpiryTime;

		public int SequenceNumber;

		/// <summary>
		/// By default filters expire after 5 mins.
		/// </summary>
		public static readonly TimeSpan DefaultLifetime = TimeSpan.FromMinutes(5);

		public EventFilter()
		{
			// Expiry defaults to five minutes after construction in UTC. Json.NET deserialisation
			// sets fields after the constructor, so a supplied ExpiryTime replaces this one.
			ExpiryTime = DateTime.UtcNow + DefaultLifetime;
		}

		[JsonIgnore]
		public Func<IEnumerable<string>> FilterItemsSource => () => FilterItems;

		public override string ToString()
		{
			return $"FilterId: {FilterId} ({FilterType}, Expires: {ExpiryTime}, Seq: {SequenceNumber}) [{string.Join(", ", FilterItems)}]";
		}
	}
}
