/*
 * Turns client status-change triggers into CLIENT_STATUS_CHANGE events. Each subscriber filter
 * lists client ids, and the event carries ClientData for only the triggering clients whose ID is
 * in that list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using log4net;
using Server.Controllers;
using Server.Services;
using ClientData = Server.Controllers.ClientData;

namespace Server.ServerEventing
{
	public class ClientEvents
	{
		private static readonly ILog Log = LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);

		public static void Register(
			ServerEventDispatcher dispatcher,
			ref Action<IEnumerable<IClient>> eventHandler
		)
		{
			dispatcher.RegisterEventClient<IClient, IEnumerable<ClientData>>(
				"CLIENT_STATUS_CHANGE",
				itemTransformer: TransformData,
				ref eventHandler
			);
		}

		public static IEnumerable<ClientData> TransformData(IEnumerable<IClient> clients, IEnumerable<string> filterClientIds)
		{
			if (clients == null || filterClientIds == null)
			{
				return new List<ClientData>();
			}

			// Ids that do not parse as integers are dropped, so ["3","x","5"] keeps clients 3 and
			// 5. No matches still yields a non-null empty sequence, which the dispatcher sends.
			var filterIds = filterClientIds.Where(IsValidFilterId).Select(id => Int32.Parse(id));

			return clients.Where(client => client != null).Where(client => filterIds.Any(id => id == client.ID))
				.Select(client => client.ToClientData());
		}

		public static bool IsValidFilterId(string filterId)
		{
			return Int32.TryParse(filterId, out var _);
		}
	}
}
