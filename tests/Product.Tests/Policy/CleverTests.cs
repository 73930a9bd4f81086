using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Clever;
using Clever.ImportClients;
using Clever.ImportConfiguration;
using Clever.ObjectID;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Product.Tests.Policy
{
    public class CleverTests : IDisposable
    {
        // Stand-in for the Clever API v2.1 (https://api.clever.com/v2.1/): bearer-token check, collections paged
        // two at a time through links rel=next (starting_after), single records, school-scoped lists, error JSON.
        private class CleverApiStandIn : IDisposable
        {
            private readonly HttpListener _listener = new HttpListener();
            public readonly Dictionary<string, List<JObject>> Collections = new Dictionary<string, List<JObject>>();
            public readonly List<string> Requests = new List<string>();
            public readonly int Port;
            public string Token = "district-token";

            public CleverApiStandIn()
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                Port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
                _listener.Prefixes.Add($"http://127.0.0.1:{Port}/");
                _listener.Start();
                Task.Run(Serve);
            }

            private async Task Serve()
            {
                while (_listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = await _listener.GetContextAsync(); } catch { return; }
                    lock (Requests) Requests.Add(context.Request.Url.PathAndQuery);
                    var body = Answer(context.Request).ToString();
                    var bytes = Encoding.UTF8.GetBytes(body);
                    context.Response.ContentType = "application/json";
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                }
            }

            private static JObject Error(int code, string message) => new JObject { ["code"] = code, ["error"] = message };

            private JObject Answer(HttpListenerRequest request)
            {
                if (request.Headers["Authorization"] != "Bearer " + Token)
                    return Error(401, "Unauthorized");
                var parts = request.Url.AbsolutePath.Trim('/').Split('/');
                if (parts[0] != "v2.1" || parts.Length < 2 || !Collections.ContainsKey(parts[1]))
                    return Error(404, "Resource not found");
                var records = Collections[parts[1]];
                if (parts.Length == 3)
                {
                    var record = records.FirstOrDefault(r => (string)r["id"] == parts[2]);
                    return record == null ? Error(404, "Resource not found") : new JObject { ["data"] = record, ["links"] = new JArray() };
                }
                if (parts.Length == 4)
                    records = Collections[parts[3]].Where(r => (string)r["school"] == parts[2] || (r["schools"]?.Values<string>().Contains(parts[2]) ?? false)).ToList();

                var after = request.QueryString["starting_after"];
                var start = after == null ? 0 : records.FindIndex(r => (string)r["id"] == after) + 1;
                var page = records.Skip(start).Take(2).ToList();
                var links = new JArray(new JObject { ["rel"] = "self", ["uri"] = "/v2.1" + request.Url.PathAndQuery.Substring(5) });
                if (start + page.Count < records.Count)
                    links.Add(new JObject { ["rel"] = "next", ["uri"] = $"/v2.1/{string.Join("/", parts.Skip(1))}?starting_after={page.Last()["id"]}" });
                return new JObject
                {
                    ["data"] = new JArray(page.Select(r => new JObject { ["data"] = r, ["uri"] = $"/v2.1/{parts.Last()}/{r["id"]}" })),
                    ["links"] = links
                };
            }

            public void Dispose() => _listener.Close();
        }

        // Points the client's requests at the stand-in on this machine.
        private class ToStandIn : DelegatingHandler
        {
            private readonly int _port;
            public ToStandIn(int port) : base(new HttpClientHandler()) { _port = port; }

            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                request.RequestUri = new Uri($"http://127.0.0.1:{_port}{request.RequestUri.PathAndQuery}");
                return base.SendAsync(request, cancellationToken);
            }
        }

        private readonly CleverApiStandIn _api = new CleverApiStandIn();
        private readonly string _dataDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");

        public CleverTests()
        {
            _api.Collections["districts"] = new List<JObject> { JObject.Parse("{id:'d1',name:'North District'}") };
            _api.Collections["schools"] = new List<JObject> { JObject.Parse("{id:'s1',district:'d1',name:'Hill School',low_grade:'1',high_grade:'5'}"), JObject.Parse("{id:'s2',district:'d1',name:'Vale School'}") };
            _api.Collections["students"] = Enumerable.Range(1, 5).Select(i => JObject.Parse(
                $"{{id:'st{i}',district:'d1',school:'s{1 + i % 2}',name:{{first:'Pupil',last:'No{i}'}},gender:'{(i % 2 == 0 ? "F" : "M")}',hispanic_ethnicity:'Y',grade:'3',race:'Asian',credentials:{{district_username:'p{i}'}}}}")).ToList();
            _api.Collections["teachers"] = new List<JObject> { JObject.Parse("{id:'t1',district:'d1',school:'s1',schools:['s1','s2'],email:'t1@school.test',name:{first:'Ann',last:'Bee'}}") };
            _api.Collections["sections"] = new List<JObject> { JObject.Parse("{id:'c1',district:'d1',school:'s1',teacher:'t1',name:'Maths',students:['st2','st4'],grade:'3'}") };
            _api.Collections["events"] = new List<JObject> { JObject.Parse("{id:'e1',type:'students.created',created:'2024-01-02T03:04:05Z',data:{}}") };
        }

        public void Dispose()
        {
            _api.Dispose();
            if (!Directory.Exists(_dataDir)) return;
            File.Delete(Path.Combine(_dataDir, "importconfiguration.json"));
            if (Directory.Exists(Path.Combine(_dataDir, "CSVImport"))) Directory.Delete(Path.Combine(_dataDir, "CSVImport"), true);
        }

        [Fact]
        public async Task CleverClient_ReadsTheApiThroughTheGivenHandler_FollowingNextLinks()
        {
            using (var client = new CleverClient(_api.Token, new ToStandIn(_api.Port)))
            {
                Assert.Equal("North District", (await client.GetDistricts()).Single().Name);
                Assert.Equal(GradeLevel.Five, (await client.GetSchools()).First().HighGrade);
                var students = (await client.GetStudents()).ToList();
                Assert.Equal(new[] { "st1", "st2", "st3", "st4", "st5" }, students.Select(s => s.Id));
                Assert.Equal(StudentGender.Female, students[1].Gender);
                Assert.Equal(StudentHispanicEthnicity.Yes, students[0].HispanicEthnicity);
                Assert.Equal("p5", students[4].Credentials.DistrictUsername);
                Assert.Equal(new[] { "st2", "st4" }, (await client.GetSections()).Single().Students);
                Assert.Equal(EventType.StudentsCreated, (await client.GetEvents()).Single().Type);
                Assert.Equal("Ann Bee", (await client.GetTeacher("t1")).Name.ToString());
                Assert.Equal(new[] { "st2", "st4" }, (await client.GetStudentsForSchool("s1")).Select(s => s.Id));
                Assert.Single(await client.GetTeachersForSchool("s2"));
            }
            Assert.Contains("/v2.1/students?starting_after=st4", _api.Requests);
        }

        [Fact]
        public async Task CleverClient_RaisesCleverExceptionFromTheErrorJson()
        {
            using (var client = new CleverClient("wrong-token", new ToStandIn(_api.Port)))
            {
                var e = await Assert.ThrowsAsync<CleverException>(() => client.GetSchools());
                Assert.Equal(401, e.Code);
                Assert.Contains("'schools' failed with error code 401 and message: Unauthorized", e.Message);
            }
            using (var client = new CleverClient(_api.Token, new ToStandIn(_api.Port)))
                Assert.Equal(404, (await Assert.ThrowsAsync<CleverException>(() => client.GetTeacher("t9"))).Code);
        }

        [Fact]
        public async Task CleverClient_CsvToken_ImportsSectionsStudentsAndTeachersFromTheCsvFiles()
        {
            Directory.CreateDirectory(Path.Combine(_dataDir, "CSVImport"));
            File.WriteAllText(Path.Combine(_dataDir, "CSVImport", "students.csv"), "Username,Class\n\namy,Maths\nbob,Maths\namy,Art\n,Art\n");
            File.WriteAllText(Path.Combine(_dataDir, "CSVImport", "teachers.csv"), "Username,Class\n\nmrs.t,Maths\nmr.c,Maths\n");

            using (var client = new CleverClient(CsvImport.CsvToken))
            {
                var sections = (await client.GetSectionsForSchool("CSV")).ToList();
                Assert.Equal(new[] { "Maths", "Art" }, sections.Select(s => s.Name));
                Assert.Equal("mrs.t".GenerateObjectId(), sections[0].Teacher);
                Assert.Equal(new[] { "mr.c".GenerateObjectId() }, sections[0].Teachers);
                Assert.Null(sections[1].Teacher);
                Assert.Equal(new[] { "amy", "bob" }, (await client.GetStudentsForSchool("CSV")).Select(s => s.Credentials.DistrictUsername));
                Assert.Equal(2, (await client.GetTeachersForSchool("CSV")).Count());
                await Assert.ThrowsAsync<NotSupportedException>(() => client.GetStudents());
            }
        }

        [Fact]
        public async Task CleverClient_CsvToken_SkipsARowWithoutAClass()
        {
            Directory.CreateDirectory(Path.Combine(_dataDir, "CSVImport"));
            File.WriteAllText(Path.Combine(_dataDir, "CSVImport", "students.csv"), "Username,Class\n\ncarl\namy,Maths\n");

            using (var client = new CleverClient(CsvImport.CsvToken))
                Assert.Equal(new[] { "amy" }, (await client.GetStudentsForSchool("CSV")).Select(s => s.Credentials.DistrictUsername));
        }

        [Fact]
        public void ClientConfig_ReadsTheFileKeepsDefaultsAndResolvesDefaultPathsBesideTheProgram()
        {
            Directory.CreateDirectory(_dataDir);
            var file = Path.Combine(_dataDir, "importconfiguration.json");
            File.WriteAllText(file, "{\"ShouldImportFromCsv\": true, \"TeachersFile\": \"/srv/teachers.csv\"}");
            var config = new ClientConfigSanitiser().SanitiseConfig(ClientConfigProvider.GetConfig(file));

            Assert.True(config.ShouldImportFromCsv);
            Assert.Equal("/srv/teachers.csv", config.TeachersFile);
            Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "CSVImport", "students.csv"), config.StudentsFile);

            File.WriteAllText(file, "not json");
            Assert.Equal(ImportClientConfiguration.DefaultTeachersCsv, ClientConfigProvider.GetConfig(file).TeachersFile);
        }
    }
}
