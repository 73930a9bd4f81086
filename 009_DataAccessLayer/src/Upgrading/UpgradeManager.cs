using DataAccessLayer.Common.Queues;
using DataAccessLayer.Models.Upgrades;
using System.Threading;

namespace DataAccessLayer.Upgrading
{
    public class UpgradeManager
    {
        private static UpgradeManager instance;

        private Thread UpgradeWorker;

        private AutoResetEvent QueueWaitHandle;

        private BlockingQueue<UpgradeOperation> UpgradeQueue { get; set; }

        private object CurrentOpLock = new object();
        private UpgradeOperation CurrentOP;      

        public static UpgradeManager Instance
        {
            get
            {
                if (instance == null)
                {
                    instance = new UpgradeManager();
                }
                return instance;
            }
        }

        public UpgradeManager()
        {
            this.CurrentOP = null;
            this.QueueWaitHandle = new AutoResetEvent(false);
            this.UpgradeQueue = new BlockingQueue<UpgradeOperation>();
            this.UpgradeWorker = new Thread(ProcessQueue);
            this.UpgradeWorker.Name = "DALUpgradeWorker";
            this.UpgradeWorker.IsBackground = true;
            this.UpgradeWorker.Start();
        }

        public static void PerformUpgrade(UpgradeOperation operation)
        {
            Instance.PerformUpgrade_pri(operation);
        }

        public static UpgradeOperation GetCurrentOperation()
        {
            return Instance.GetCurrentOperation_pri();
        }

        private void PerformUpgrade_pri(UpgradeOperation operation)
        {
            UpgradeQueue.Add(operation);
            QueueWaitHandle.Set();
        } 

        private UpgradeOperation GetCurrentOperation_pri()
        {
            return GetCurrentUpgrade();
        }

        private void ProcessQueue()
        {
            while (true)
            {
                UpgradeOperation upgradeOp = null;

                if (UpgradeQueue.HasItems())
                {
                    upgradeOp = UpgradeQueue.Take();
                }
                else
                {
                    SetCurrentOperation(null);
                    QueueWaitHandle.WaitOne();
                }

                if (upgradeOp != null)
                {
                    SetCurrentOperation(upgradeOp);
                    HandleUpgradeOperation(upgradeOp);
                }
            }   
        }

        private void HandleUpgradeOperation(UpgradeOperation upgradeOp)
        {
            while(upgradeOp.NextStep())
            {
                if (upgradeOp.StatusChanged != null) upgradeOp.StatusChanged(upgradeOp, upgradeOp.Status);
            }

            if(upgradeOp.Status != UpgradingOperationStatus.Complete)
            {
                if (upgradeOp.FailureRaised != null) upgradeOp.FailureRaised(upgradeOp, upgradeOp.Status, upgradeOp.Failure);
                upgradeOp.Teardown();
            }           
        }

        private UpgradeOperation GetCurrentUpgrade()
        {
            lock(CurrentOpLock)
            {
                return CurrentOP;
            }
        }

        private void SetCurrentOperation(UpgradeOperation op)
        {
            lock(CurrentOpLock)
            {
                CurrentOP = op;
            }
        }
    }
}
