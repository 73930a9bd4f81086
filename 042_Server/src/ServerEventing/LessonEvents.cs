/*
 * Emits lesson-started and lesson-ended events. The payload is just the event name, and it goes
 * only to filters whose group ids overlap the groups in the trigger.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using log4net;
namespace Server.ServerEventing
{
	public class LessonEvents
	{
		public const string LessonStarted = "lesson-started";
		public const string LessonEnded = "lesson-ended";

		public static void RegisterLessonStarted(
			ServerEventDispatcher dispatcher,
			ref Action<IEnumerable<string>> eventHandler
		)
		{
			dispatcher.RegisterEventClient<string, string>(
				LessonStarted,
				itemTransformer: TransformDataForLessonStartedEvent,
				ref eventHandler
			);
		}

		public static void RegisterLessonEnded(
			ServerEventDispatcher dispatcher,
			ref Action<IEnumerable<string>> eventHandler
		)
		{
			dispatcher.RegisterEventClient<string, string>(
				LessonEnded,
				itemTransformer: TransformDataForLessonEndedEvent,
				ref eventHandler
			);
		}

		public static string TransformDataForLessonStartedEvent(
			IEnumerable<string> groupIdsFromTrigger,
			IEnumerable<string> groupIdsFromFilter
		)
		{
			// Example: filter ["g1","g2"] and trigger ["g2"] overlap, so this returns
			// "lesson-started". With no overlap it returns null, and nothing is sent.
			return groupIdsFromFilter.Intersect(groupIdsFromTrigger).Any() ? LessonStarted : null;
		}

		public static string TransformDataForLessonEndedEvent(
			IEnumerable<string> groupIdsFromTrigger,
			IEnumerable<string> groupIdsFromFilter
		)
		{
			return groupIdsFromFilter.Intersect(groupIdsFromTrigger).Any() ? LessonEnded : null;
		}
	}
}
