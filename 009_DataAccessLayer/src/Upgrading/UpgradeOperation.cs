using DataAccessLayer.Models.Upgrades;
using System;

namespace DataAccessLayer.Upgrading
{
    public class UpgradeOperation
    {
        private DataAccessLayer.Upgrading.UpgradePath UpgradeSteps;

        public String OpID { get; private set; }

        public UpgradingOperationStatus Status { get; private set; }

        public Exception Failure { get; private set; }

        public UpgradeStatusChanged StatusChanged { get; set; }

        public UpgradeStatusError FailureRaised { get; set; }

        public UpgradeOperation()
        {
            OpID = Guid.NewGuid().ToString();
            Status = UpgradingOperationStatus.Waiting;
        }

        public void SetUpgradeStep(UpgradePath path)
        {
            UpgradeSteps = path;
        }

        public bool NextStep()
        {
            var proceeding = false;
            try
            {
                switch (Status)
                {
                    case UpgradingOperationStatus.Waiting:
                        proceeding = true;
                        Status = UpgradingOperationStatus.VerifyTarget;
                        break;
                    case UpgradingOperationStatus.VerifyTarget:
                        proceeding = ExecuteStepAndMoveIfComplete(UpgradeSteps.VerifiyTargets, UpgradingOperationStatus.CreateTarget);
                        break;
                    case UpgradingOperationStatus.CreateTarget:
                        proceeding = ExecuteStepAndMoveIfComplete(UpgradeSteps.CreateTarget, UpgradingOperationStatus.PreFixTarget);
                        break;
                    case UpgradingOperationStatus.PreFixTarget:
                        proceeding = ExecuteStepAndMoveIfComplete(UpgradeSteps.PreFixTarget, UpgradingOperationStatus.CopyData);
                        break;
                    case UpgradingOperationStatus.CopyData:
                        proceeding = ExecuteStepAndMoveIfComplete(UpgradeSteps.CopyData, UpgradingOperationStatus.PostFixTarget);
                        break;
                    case UpgradingOperationStatus.PostFixTarget:
                        proceeding = ExecuteStepAndMoveIfComplete(UpgradeSteps.PostFixTarget, UpgradingOperationStatus.Validate);
                        break;
                    case UpgradingOperationStatus.Validate:
                        proceeding = ExecuteStepAndMoveIfComplete(UpgradeSteps.ValidateTarget, UpgradingOperationStatus.Complete);
                        break;
                    case UpgradingOperationStatus.Complete:
                        proceeding = false;
                        break;
                }
            }
            catch(Exception ex)
            {
                Failure = ex;
            }
            return proceeding;
        }

        public void Teardown()
        {
            UpgradeSteps.TeardownOnFailure();
        }

        private bool ExecuteStepAndMoveIfComplete(Func<bool> stepMethod, UpgradingOperationStatus nextStep)
        {
            bool wasSuccessful = stepMethod();
            if (wasSuccessful)
            {
                Status = nextStep;
            }
            return wasSuccessful;
        }
    }
}
