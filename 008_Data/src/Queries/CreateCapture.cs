using Data.Models;
using System.Linq;

namespace Data.Queries {
    public class CreateCapture : IQuery<Capture> {
        private const long EntireNetwork = 1;

        public CaptureContent Content { get; }

        public CreateCapture(CaptureContent content) {
            Content = content;
        }

        public Capture Execute(ISession session) {
            var commonId = session.Execute(new CreateGroupToCommonId(EntireNetwork));
            return session.Query<Capture>(
                @"
                INSERT INTO ViolationLogs (
                    CommonId,
                    DateOfRecord,
                    Hostname,
                    User,
                    ViolationType,
                    ViolationStatus,
                    Reason,
                    Severity,
                    Notes,
                    Trigger,
                    PolicyName,
                    Definition
                )
                VALUES (
                    @CommonId,
                    @DateOfRecord,
                    @Hostname,
                    @User,
                    @ViolationType,
                    @ViolationStatus,
                    @Reason,
                    @Severity,
                    @Notes,
                    @Trigger,
                    @PolicyName,
                    @Definition
                );

                SELECT
                    *
                FROM
                    ViolationLogs
                WHERE
                    ID = last_insert_rowid();
                ",
                new Capture {
                    CommonId = commonId.CommonId,
                    DateOfRecord = Content.DateOfRecord,
                    Hostname = Content.Hostname,
                    User = Content.User,
                    ViolationType = Content.ViolationType,
                    ViolationStatus = Content.ViolationStatus,
                    Reason = Content.Reason,
                    Severity = Content.Severity,
                    Notes = Content.Notes,
                    Trigger = Content.Trigger,
                    PolicyName = Content.PolicyName,
                    Definition = Content.Definition
                }
            ).First();
        }
    }
}
