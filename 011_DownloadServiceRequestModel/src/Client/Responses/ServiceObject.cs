/*
 * Base for parsed service replies. It keeps the raw reply text and tries once, at construction, to
 * parse it as a JSON object. It then offers typed reads of single fields or full deserialization
 * into a model. Parse failures are not thrown: they leave Json unset and IsValidJson false, and
 * the readers then fall back to null, zero or default.
 */
using System;
using System.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DownloadService.RequestModel.Client.Responses
{
    public abstract class ServiceObject
    {
        #region Properties

        public JObject Json
        {
            get;
            protected set;
        }

        public bool IsHttpError
        {
            get;
            protected set;
        }

        public HttpStatusCode HttpErrorstatusCode
        {
            get;
            protected set;
        }

        public string HttpErrorReason
        {
            get;
            protected set;
        }

        /// <summary>
        /// Set only when deserialization in ConstructResponse throws; invalid JSON leaves it null.
        /// </summary>
        public string ConstuctError
        {
            get;
            private set;
        }

        private string _rawData;

        private bool _isValidJson;
        
        #endregion

        public ServiceObject(string rawData)
        {
            _rawData = rawData;
            // JObject.Parse accepts only an object at the top level, so a reply that is a JSON
            // array, or null text, counts as invalid.
            parseJson(rawData);
        }

        public string RawData
        {
            get { return _rawData; }
        }

        public bool IsValidJson
        {
            get { return _isValidJson; }
        }

        protected void parseJson(string jsonText)
        {
            try
            {
                Json = JObject.Parse(jsonText);
                _isValidJson = true;
            }
            catch(Exception)
            {
                _isValidJson = false;
            }
        }

        protected virtual string GetStringOrNull(string name)
        {
            JToken value;
            if (Json != null && Json.TryGetValue(name, out value))
            {               
                // For a string value ToString returns the bare text; for an object or array it
                // returns formatted JSON.
                return value.ToString();
            }
            return null;
        }

        protected virtual long GetLongOrNull(string name)
        {
            JToken value;
            if (Json != null && Json.TryGetValue(name, out value))
            {
                long time;
                // Going through the text accepts both a JSON number and a numeric string, for
                // example 3600 or "3600". A fraction such as 3600.5, a missing field or a
                // non-object reply all give 0.
                if (long.TryParse(value.ToString(), out time))
                {
                    return time;
                }
            }
            return 0;
        }

        public T ConstructResponse<T>()
        {
            // Deserializes from the raw text rather than the parsed JObject. If the text failed to
            // parse, this returns default(T) without setting ConstuctError.
            if (_rawData != null && _isValidJson)
            {
                try
                {
                    return JsonConvert.DeserializeObject<T>(_rawData);
                }
                catch (Exception e)
                {
                    ConstuctError = e.Message;
                    return default(T);
                }
            }
            else
            {
                return default(T);
            }
        }
    }
}
