using System;
using System.Reflection;
using System.Threading.Tasks;
using log4net;

namespace Client.CADAccess
{
    public class CadAccessDisabler
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        
        private readonly ICadAccessToggler _accessToggler;
        private readonly IDelayedTaskExecutor _executor;

        public CadAccessDisabler(ICadAccessToggler accessToggler, IDelayedTaskExecutor executor)
        {
            _accessToggler = accessToggler;
            _executor = executor;
        }

        public void LoginFriendlyDisableCad(CadAccessBlockerConfiguration config)
        {
            var unlockAttempts = GetUnlockAttemptsCount(config);
            Log.InfoFormat("Disabling CAD: {0} iterations, config: {1}", unlockAttempts, config);

            _executor.RunTaskAfterDelay(CreateDisableCadTask(config, unlockAttempts), TimeSpan.Zero);
        }

        public void DisableCad()
        {
            Log.InfoFormat("Disabling CAD Immediately");
            _executor.ClearTasks();
            _accessToggler.DisableCad();
        }

        private static int GetUnlockAttemptsCount(CadAccessBlockerConfiguration config)
        {
            var durationOneInteractionBlocked = config.EnabledInterruptDuration.Ticks + config.TimeBetweenInterrupts.Ticks;
            if (durationOneInteractionBlocked == 0) return 0;
            return (int)((config.LoginPeriod.Ticks + durationOneInteractionBlocked - 1) / durationOneInteractionBlocked);
        }

        private Task CreateDisableCadTask(CadAccessBlockerConfiguration config, int unlockAttempts)
        {
            return new Task(() =>
            {
                _accessToggler.DisableCad();
                if (!config.Enabled || unlockAttempts <= 0) return;

                unlockAttempts--;
                _executor.RunTaskAfterDelay(CreateAllowCadTask(config, unlockAttempts), config.TimeBetweenInterrupts);
            });
        }

        private Task CreateAllowCadTask(CadAccessBlockerConfiguration config, int unlockAttempts)
        {
            return new Task(() =>
            {
                _accessToggler.AllowCad();
                _executor.RunTaskAfterDelay(CreateDisableCadTask(config, unlockAttempts), config.EnabledInterruptDuration);
            });
        }

        public void AllowCad()
        {
            Log.InfoFormat("Allowing CAD");
            _executor.ClearTasks();
            _accessToggler.AllowCad();
        }
    }
}
