/*
 * Base model holding revision and sequence fields, both marked as event metadata; sequence starts
 * at 1.
 */
#region


using Newtonsoft.Json;

#endregion

namespace Taltetra.Service.Common.Models
{
    public class ModelBase
    {
        [EventMetaData]
        [JsonProperty("revision")]
        public string Revision;

        [EventMetaData]
        [JsonProperty("sequence")]
        public int Sequence = 1;
    }
}
