/*
 * Carries an ApiResponse together with a list of access rights, returned as one object.
 */
using System.Collections.Generic;
using ApplicationDataDLL;
using ConnectionServiceClient;

namespace Server.Services.GroupServices
{
    public class GroupCreationServiceResponseObject
    {
        public ApiResponse Response { get; set; }
        public List<clsAccessRight2> Rights { get; set; }
    }
}
