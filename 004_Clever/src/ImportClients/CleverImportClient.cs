/*
 * Reads roster data from the remote REST API and deserializes it into the entity classes. List
 * queries go through GetDataAs, which has GetData follow next links page by page and gather every
 * wrapped item, then unwraps each item's data property into T. Single-item queries go through
 * GetSingleDataAs instead. Both paths rely on GetAndThrowOnError, which throws CleverException for
 * bodies carrying a code property, and on Get for the request itself. One HttpClient, with its
 * base address and bearer header, serves all calls until Dispose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace Clever.ImportClients
{
    public class CleverImportClient : ICleverClient
    {
        private readonly HttpClient _httpClient;
        
        /// <summary>
        /// A null handler gives a default HttpClient. Otherwise the handler is wrapped and, by
        /// HttpClient's default, disposed together with the client.
        /// </summary>
        public CleverImportClient(string token, HttpMessageHandler handler = null)
        {
            _httpClient = handler == null ? new HttpClient() : new HttpClient(handler);
            // The trailing slash matters: relative paths such as "teachers" resolve beneath the
            // base path. GetNextPath also strips this same path from next links.
            _httpClient.BaseAddress = new Uri("https://api.clever.com/v2.1/");
            _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token);
        }

        // https://clever.com/developers/docs/v2.1/env-districts

        public async Task<IEnumerable<District>> GetDistricts()
        {
            return await GetDataAs<District>("districts");
        }

        // https://clever.com/developers/docs/v2.1/env-teachers

        public async Task<IEnumerable<Teacher>> GetTeachers()
        {
            return await GetDataAs<Teacher>("teachers");
        }

        // https://clever.com/developers/docs/v2.1/env-students

        public async Task<IEnumerable<Student>> GetStudents()
        {
            return await GetDataAs<Student>("students");
        }

        // https://clever.com/developers/docs/v2.1/env-sections

        public async Task<IEnumerable<Section>> GetSections()
        {
            return await GetDataAs<Section>("sections");
        }

        // https://clever.com/developers/docs/v2.1/env-schools

        public async Task<IEnumerable<School>> GetSchools()
        {
            return await GetDataAs<School>("schools");
        }

        // https://clever.com/developers/docs/v2.1/env-events

        public async Task<IEnumerable<Event>> GetEvents()
        {
            return await GetDataAs<Event>("events");
        }

        // https://clever.com/developers/docs/v2.1/env-school-admins

        public async Task<IEnumerable<SchoolAdmin>> GetSchoolAdmins()
        {
            return await GetDataAs<SchoolAdmin>("school_admins");
        }

        // https://clever.com/developers/docs/v2.1/env-teachers

        public async Task<Teacher> GetTeacher(string teacher)
        {
            return await GetSingleDataAs<Teacher>("teachers/" + teacher);
        }

        public async Task<IEnumerable<Section>> GetSectionsForSchool(string school)
        {
            return await GetDataAs<Section>("schools/" + school + "/sections");
        }

        public async Task<IEnumerable<Student>> GetStudentsForSchool(string school)
        {
            return await GetDataAs<Student>("schools/" + school + "/students");
        }

        public async Task<IEnumerable<Teacher>> GetTeachersForSchool(string school)
        {
            return await GetDataAs<Teacher>("schools/" + school + "/teachers");
        }

        public async Task<IEnumerable<SchoolAdmin>> GetSchoolAdminsForSchool(string school)
        {
            // The filter runs in memory after every school admin has been fetched. It keeps only
            // admins whose Schools list contains the given id exactly.
            return (await GetDataAs<SchoolAdmin>("school_admins")).Where(sa => sa.Schools.Any(s => s == school));
        }

        private async Task<T> GetSingleDataAs<T>(string path)
        {
            return (await GetAndThrowOnError(path))["data"].ToObject<T>();
        }

        private async Task<IEnumerable<T>> GetDataAs<T>(string path)
        {
            // Select is deferred, so each item's ToObject runs when the caller enumerates, and
            // again on each re-enumeration.
            return (await GetData(path)).Select(section => section["data"].ToObject<T>());
        }

        private async Task<JArray> GetData(string path)
        {
            var data = new JArray();
            // At least one request is always made. Each page's data entries are appended in order,
            // and the loop ends when a page has no next link.
            do
            {
                var json = await GetAndThrowOnError(path);
                foreach (var entry in json["data"])
                {
                    data.Add(entry);
                }

                path = GetNextPath(json);
            } while (path != null);

            return data;
        }

        private async Task<JObject> GetAndThrowOnError(string path)
        {
            var responseAsJson = await Get(path);
            // The HTTP status code is not checked here; only a code property in the parsed body
            // marks a failure.
            if (responseAsJson["code"] != null)
            {
                throw new CleverException((int) responseAsJson["code"], responseAsJson,
                    $"Request to path '{path}' failed with error code {(int) responseAsJson["code"]} and message: " +
                    $"{(string) responseAsJson["error"]}");
            }

            return responseAsJson;
        }

        private async Task<JObject> Get(string path)
        {
            using (var response = await _httpClient.GetAsync(path))
            {
                var content = await response.Content.ReadAsStringAsync();
                return JObject.Parse(content);
            }
        }

        private string GetNextPath(JObject json)
        {
            // Takes the first link whose rel is next. Example: with base path "/api/" and next uri
            // "/api/districts?page=2", everything up to and including "/api/" is cut, leaving
            // "districts?page=2" relative to the base address. When there is no next link, the
            // result is null.
            var next = json["links"].Where(link => (string) link["rel"] == "next").Select(link => (string) link["uri"])
                .FirstOrDefault();
            // the next link is a fully qualified path which includes the string denoting our api version,
            // which we don't want to hard code here, so lets find and remove it
            var apiVersion = _httpClient.BaseAddress.PathAndQuery;
            return next?.Substring(next.IndexOf(apiVersion) + apiVersion.Length);
        }

        public void Dispose()
        {
            _httpClient.Dispose();
        }
    }
}
