using ApplicationDataDLL;
using GarneRo.Core.Extensions;
using Server.Controllers;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Server.Services
{
    public interface ILessonsService
    {
        Action<IEnumerable<string>> LessonStarted { get; set; }
        Action<IEnumerable<string>> LessonEnded { get; set; }
        void OnLessonStarted(IEnumerable<string> args);
        void OnLessonEnded(IEnumerable<string> args);
        void AddAllowListItems(string groupId, IEnumerable<AllowedWebsite> items);
        void RemoveAllowListItems(string groupId, IEnumerable<AllowedWebsite> items);
        void RemoveAllAllowListItems(string groupId);
        void AddBlockListItems(string groupId, IEnumerable<BlockedWebsite> items);
        void RemoveBlockListItems(string groupId, IEnumerable<BlockedWebsite> items);
        void RemoveAllBlockListItems(string groupId);
        void LessonHasEnded(string groupId);
        void AddClientsToGroup(string groupId, string groupIdWhereClientsAreAdded, ClientDetails[] clients);
        void RemoveClientsFromGroup(string groupId, string groupIdWhereClientsAreRemoved, ClientDetails[] clients);
        TimeSpan GetDefaultLessonLength();
    }
}
