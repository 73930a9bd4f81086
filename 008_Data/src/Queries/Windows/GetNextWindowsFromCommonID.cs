using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Windows {
    public class GetNextWindowsFromCommonID : IQuery<IEnumerable<Window>> {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextWindowsFromCommonID(long startIndex, int maxRecords) {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Window> Execute(ISession session) {
            return session.Query<Window>("SELECT Id, Hostname AS Host, User, WindowCaption AS Caption, Status, CommonId, DateOfRecord AS Time FROM WindowLogs WHERE CommonID >= @StartIndex LIMIT @MaxRecords", new { StartIndex = _startIndex, MaxRecords = _maxRecords });
        }
    }
}
