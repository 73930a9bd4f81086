using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using EdProKnownFileNames;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SharedDataModels;
using Taltetra.Registry.Models;
using Taltetra.Service.Common;
using Taltetra.Service.Common.Extensions;
using Taltetra.Service.Roles.Models;
using Taltetra.Service.Users.Models;
using Taltetra.Testing.Models;
using Xunit;

namespace Product.Tests.Models
{
    public class ServiceResultTests
    {
        [Fact]
        public void Ops_RefuseSuccessWithoutData_AndFailureWithoutMessage()
        {
            Assert.Throws<ArgumentNullException>(() => ServiceResultOps.Success<string>(null));
            Assert.Throws<ArgumentNullException>(() => ServiceResultOps.Failure<string>(null));
            Assert.Throws<ArgumentException>(() => ServiceResultOps.Failure<string>(""));
            Assert.Throws<ArgumentException>(() => ServiceResultOps.Failure("", "context"));
        }

        [Fact]
        public void MapBindMatch_CarryValuesAndFailureMessages()
        {
            var ok = ServiceResultOps.Success(20).Map(x => x + 1).Bind(x => ServiceResultOps.Success(x.ToString()));
            Assert.True(ok.Success);
            Assert.Equal("21", ok.Data);

            var failed = ServiceResultOps.Failure<int>("broken").Map(x => x + 1).Bind(x => ServiceResultOps.Success(x.ToString()));
            Assert.False(failed.Success);
            Assert.Equal("broken", failed.Message);
            Assert.Equal("failure broken", failed.Match(d => "success " + d, () => "failure " + failed.Message));
            Assert.Equal("boom", ServiceResultExtensions.Try<int>(() => throw new InvalidOperationException("boom")).Message);
        }

        [Fact]
        public void PatchObject_HoldsEventMetaDataAndOnlyNamedFields()
        {
            var original = new UserModel { UserId = "u1", Email = "a@b.c", Roles = new List<string> { "admin" }, Revision = "r1", Sequence = 1 };
            var updated = new UserModel { Revision = "r2", Sequence = 5 };
            JObject patch = original.CreateJObjectWithEventMetaDataAndSpecifiedFields(new[] { "roles" }, updated);

            Assert.Equal(new[] { "roles", "revision", "sequence" }, patch.Properties().Select(p => p.Name).OrderBy(n => n == "roles" ? 0 : 1).ToArray());
            Assert.Equal("admin", (string)patch["roles"][0]);
            Assert.Equal("r2", (string)patch["revision"]);
            Assert.Equal(5, (int)patch["sequence"]);
            Assert.Equal("r2", (string)original.CreateJObjectWithEventMetaDataAndSpecifiedFields(new[] { "roles", "revision" }, updated)["revision"]);
        }
    }

    public class KnownFileNamesTests
    {
        [Fact]
        public void FileNamesForVersion_GivesNamesAndPaths_IgnoringCase()
        {
            string dir = Path.GetTempPath();
            var names = new GarneRoFileNamesForVersion("1.2.3", dir);
            Assert.Equal("TaltetraServerSetup1.2.3.msi", names.ServerMSIFileName);
            Assert.Equal("TaltetraClientSetup1.2.3.msi", names.WindowsClientMSI);
            Assert.Equal("TaltetraClient.zip", names.WindowsClientZIP);
            Assert.Equal("TaltetraClientSetupMAC.zip", names.MacClientZIP);
            Assert.Equal("ManagedPolicies.zip", names.ManagedPoliciesZip);
            Assert.Equal(Path.Combine(dir, "TaltetraClientSetup1.2.3.msi"), names.WindowsClientMSIFullPath);
            Assert.True(names.IsServerMSIFileName("taltetraserversetup1.2.3.MSI"));
            Assert.True(names.IsMacClientZIPFileName("TALTETRACLIENTSETUPMAC.ZIP"));
            Assert.False(names.IsWindowsClientZIPFileName("TaltetraClient1.2.3.zip"));
        }

        [Fact]
        public void FileNamesForVersion_RefusesMissingFolder()
        {
            Assert.Throws<DirectoryNotFoundException>(() => new GarneRoFileNamesForVersion("1", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())));
        }
    }

    public class SharedDataModelsTests
    {
        [Fact]
        public void ApiResponse_Json()
        {
            var ok = JObject.Parse(JsonConvert.SerializeObject(ApiResponse.Successful(new[] { 1, 2 })));
            Assert.True((bool)ok["success"]);
            Assert.Equal("shared-data", (string)ok["source"]);
            Assert.Equal("response.success", (string)ok["translationId"]);
            Assert.Equal("Success", (string)ok["description"]);
            Assert.Equal(2, ok["data"].Count());

            var fail = JObject.Parse(JsonConvert.SerializeObject(ApiResponse.Failure("no access")));
            Assert.False((bool)fail["success"]);
            Assert.Equal("no access", (string)fail["description"]);
            Assert.Equal(ApiResponse.DefaultTranslationId, (string)fail["translationId"]);
        }

        [Fact]
        public void DefaultFilters_HoldEveryEnumValue()
        {
            var json = JObject.Parse(JsonConvert.SerializeObject(CaptureFilters.DefaultFilters));
            Assert.Equal(new[] { 0, 1, 2 }, json["severity"].Select(t => (int)t));
            Assert.Equal(6, json["status"].Count());
            Assert.Equal(EnumUtils.All<CaptureType>().Count(), json["type"].Count());
            Assert.Empty(json["groups"]);
            Assert.Equal(new[] { CaptureSeverity.Minor, CaptureSeverity.Moderate, CaptureSeverity.Severe }, EnumUtils.All<CaptureSeverity>());
        }
    }

    public class CloudModelsTests
    {
        [Fact]
        public void RoleOrganisationUser_RoundTripThroughJson()
        {
            var role = new RoleModel { RoleId = "r", Name = "Teacher", Permissions = new List<PermissionModel> { new PermissionModel { Area = "console", Key = "access" } } };
            var org = new OrganisationModel { Id = Guid.NewGuid(), Name = "School", Architecture = Architecture.OnPremises, Region = new RegionModel { ConnectionServiceUrl = "http://127.0.0.1" } };
            var user = new UserModel { UserId = "u", Email = "t@school", Roles = new List<string> { "r" } };

            string orgJson = JsonConvert.SerializeObject(org);
            Assert.Equal(1, (int)JObject.Parse(orgJson)["architecture"]);
            Assert.Equal("http://127.0.0.1", (string)JObject.Parse(orgJson)["region"]["consvcurl"]);

            var role2 = JsonConvert.DeserializeObject<RoleModel>(JsonConvert.SerializeObject(role));
            var org2 = JsonConvert.DeserializeObject<OrganisationModel>(orgJson);
            var user2 = JsonConvert.DeserializeObject<UserModel>(JsonConvert.SerializeObject(user));
            Assert.Equal("access", role2.Permissions.Single().Key);
            Assert.Equal(org.Id, org2.Id);
            Assert.Equal(Architecture.OnPremises, org2.Architecture);
            Assert.Equal("r", user2.Roles.Single());
            Assert.Equal(1, user2.Sequence);
        }
    }

    public class TestingModelsTests
    {
        [Fact]
        public void QueryCPU_GivesOneReadingPerCore()
        {
            CPUUsageData data = CPUPerformanceCounter.QueryCPU();
            Assert.Equal(Enumerable.Range(0, Environment.ProcessorCount), data.CoreUsage.Select(c => c.CoreNumber));
        }
    }
}
