/*
 * Pairs a group with its clients as input to group status pipelines.
 */
using System.Collections.Generic;
using ApplicationDataDLL;
using Server.Services;

namespace Server.ServerEventing
{
	public class GroupsWithClients
	{
		public clsGroup Group;
		public IEnumerable<IClient> Clients;
	}
}
