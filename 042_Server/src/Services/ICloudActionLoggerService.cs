using System;
using System.Linq;
using GarneRo.Core.Extensions;
using Server.Controllers;
using Utilities;

namespace Server.Services
{
    public interface ICloudActionLoggerService
    {
        void LogCloudSendMessageActions(ClientDetails[] clients, string message, string whoFrom);
        void LogCloudSendMessageAction(string message, string whoFrom, string whoTo);
        void LogOpenAllowList(string groupName, string user);
        void LogAddToAllowList(string groupName, string user, string item);
        void LogDeleteFromAllowList(string groupName, string user, string item);
        void LogAddToBlockList(string groupName, string user, string item);
        void LogOpenBlockList(string groupName, string user);
        void LogDeleteFromBlockList(string groupName, string user, string item);
        void LogGetAllowListExpiryTime(string groupName, string user);
        void LogSetAllowListExpiryTime(string groupName, string user, DateTime expiryTime);
        void LogGetBlockListExpiryTime(string groupName, string user);
        void LogSetBlockListExpiryTime(string groupName, string user, DateTime expiryTime);
        void LogSetLessonExpiryTime(string groupName, string user, DateTime expiryTime);
    }
}
