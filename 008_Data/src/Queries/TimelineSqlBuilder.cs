using Data.Extensions;

namespace Data.Queries {
    public class TimelineSqlBuilder : ITimelineSqlBuilder {

        public string GetApplicationLogsSql() {
            return @"
                SELECT
                    DateOfRecord,
                    User,
                    Hostname,
                    Path As Detail,
                    'accessed application' As Action,
                    CommonId As Id
                FROM ( SELECT * from ApplicationLogs where
                        DateOfRecord >= @startDate
                        AND DateOfRecord <= @endDate
                        LIMIT -1 OFFSET 0 )
                WHERE User = @username";
        }

        public string GetDeleteLogsSql() {
            return @"
                SELECT
                    DateOfRecord,
                    User,
                    Hostname,
                    Path As Detail,
                    'deleted file' As Action,
                    CommonId As Id
                FROM ( SELECT * from DeleteLogs where
                        DateOfRecord >= @startDate
                        AND DateOfRecord <= @endDate
                        LIMIT -1 OFFSET 0 )
                WHERE User = @username";
        }

        public string GetWebsiteLogsSql() {
            return @"
                SELECT
                    DateOfRecord,
                    User,
                    Hostname,
                    URL As Detail,
                    'accessed website' As Action,
                    CommonId As Id
                FROM ( SELECT * from WebsiteLogs where
                        DateOfRecord >= @startDate
                        AND DateOfRecord <= @endDate
                        LIMIT -1 OFFSET 0 )
                WHERE User = @username";
        }

        public string GetViolationLogsSql() {
            return @"
                SELECT
                    DateOfRecord,
                    User,
                    Hostname,
                    Trigger || ' (From: '|| PolicyName || ')' As Detail,
                    'flagged a capture' As Action,
                    CommonId As Id
                FROM ( SELECT * from ViolationLogs where
                        DateOfRecord >= @startDate
                        AND DateOfRecord <= @endDate
                        LIMIT -1 OFFSET 0 )
                WHERE User = @username";
        }

        public string GetPrintLogsSql() {
            return @"
                SELECT
                    DateOfRecord,
                    User,
                    Hostname,
                    DocumentTitle As Detail,
                    'printed a document' As Action,
                    CommonId As Id
                FROM ( SELECT * from PrintLogs where
                        DateOfRecord >= @startDate
                        AND DateOfRecord <= @endDate
                        LIMIT -1 OFFSET 0 )
                WHERE User = @username";
        }

        public string GetWindowLogsSql() {
            return @"
                SELECT
                    DateOfRecord,
                    User,
                    Hostname,
                    WindowCaption As Detail,
                    'accessed window' As Action,
                    CommonId As Id
                FROM ( SELECT * from WindowLogs where
                        DateOfRecord >= @startDate
                        AND DateOfRecord <= @endDate
                        LIMIT -1 OFFSET 0 )
                WHERE User = @username";
        }
    }
}
