using DataAccessLayer.Connection.Abstraction;
using DataAccessLayer.Exceptions.Upgrading;
using DataAccessLayer.Models.Schema;
using System.IO;

namespace DataAccessLayer.Upgrading
{
    public abstract class UpgradePath : SQLRepository
    {
        public string SourcePath { get; set; }

        public string TargetPath { get; set; }

        public Schema TargetSchema { get; set; }

        protected UpgradePath(string source, string target, Schema targetSchema)
        {
            SourcePath = source;
            TargetPath = target;
            TargetSchema = targetSchema;
        }
        public virtual bool VerifiyTargets()
        {
            if (!SourceAlreadyExists())
                throw new SourceFileInvalidException(SourcePath);

            if (TargetAlreadyExists())
                throw new TargetFileInvalidException(TargetPath);
            return true;
        }

        public virtual bool TeardownOnFailure()
        {
            return false;
        }

        protected bool SourceAlreadyExists()
        {
            return File.Exists(SourcePath);
        }

        protected bool TargetAlreadyExists()
        {
            return File.Exists(TargetPath);
        }

        public abstract bool CreateTarget();

        public abstract bool PreFixTarget();

        public abstract bool CopyData();

        public abstract bool PostFixTarget();

        public abstract bool ValidateTarget();
    }
}
