using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Windows {
    public class GetNextWindowsFromId : IQuery<IEnumerable<Window>> {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextWindowsFromId(long startIndex, int maxRecords) {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Window> Execute(ISession session) {
            return session.Query<Window>("SELECT Id, Hostname AS Host, User, WindowCaption AS Caption, Status, CommonId, DateOfRecord AS Time FROM WindowLogs WHERE ID BETWEEN @StartIndex AND @EndIndex", new { StartIndex = _startIndex, EndIndex = _startIndex + _maxRecords - 1 });
        }
    }
}
