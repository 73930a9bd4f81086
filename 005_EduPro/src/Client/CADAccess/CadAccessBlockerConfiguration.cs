using System;
using System.ComponentModel;
using Newtonsoft.Json;

namespace Client.CADAccess
{
    public class CadAccessBlockerConfiguration
    {
        [DefaultValue(true)]
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Populate)]
        public bool Enabled;

        [DefaultValue("00:02:00.0000000")]
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Populate)]
        public TimeSpan LoginPeriod;

        [DefaultValue("00:00:00.1000000")]
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Populate)]
        public TimeSpan EnabledInterruptDuration;

        [DefaultValue("00:00:05")]
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Populate)]
        public TimeSpan TimeBetweenInterrupts;

        [DefaultValue("00:00:10")]
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Populate)]
        public TimeSpan TimeBeforeCadIsDisabledAfterLogin;

        public TimeSpan LoginGracePeriod => LoginPeriod + TimeBeforeCadIsDisabledAfterLogin;

        public override string ToString()
        {
            return nameof(Enabled) + ": " + Enabled + ", " +
                   nameof(LoginPeriod) + ": " + LoginPeriod + ", " +
                   nameof(EnabledInterruptDuration) + ": " + EnabledInterruptDuration + ", " +
                   nameof(TimeBetweenInterrupts) + ": " + TimeBetweenInterrupts + ", " +
                   nameof(TimeBeforeCadIsDisabledAfterLogin) + ": " + TimeBeforeCadIsDisabledAfterLogin;
        }
    }
}
