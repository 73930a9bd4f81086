using System.Collections.Generic;
using System.Threading.Tasks;
using EnrollmentService;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Taltetra.Enrollment.Client;
using Xunit;

namespace Product.Tests.CloudClients
{
    public class EnrollmentClientTests
    {
        private static IEnrollmentClient Client(string url, string secret) => new ServiceCollection()
            .AddLogging()
            .AddSingleton<IConfiguration>(new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
                { ["Enrollment:Url"] = url, ["State:SharedSecret"] = secret }).Build())
            .ConfigureEnrollmentClient()
            .BuildServiceProvider()
            .GetRequiredService<IEnrollmentClient>();

        [Fact]
        public async Task GetsAndRefreshesEnrollmentFromService()
        {
            using (var server = new EnrollmentServer("app-secret").Start())
            {
                server.Enrollments["device-1"] = "org-A";
                var client = Client(server.BaseUrl, "app-secret");

                var got = await client.GetDeviceEnrollment("device-1", "org-A");
                var refreshed = await client.RefreshDeviceEnrollment("device-1", "org-A");

                Assert.Equal("device-1", got.Map(e => e.DeviceId).IfNone(""));
                Assert.Equal("org-A", refreshed.Map(e => e.OrgKey).IfNone(""));
                Assert.True((await Client(server.BaseUrl.TrimEnd('/'), "app-secret").GetDeviceEnrollment("device-1", "org-A")).IsSome);
            }
        }

        [Fact]
        public async Task FailureComesBackAsNone()
        {
            using (var server = new EnrollmentServer("app-secret").Start())
            {
                server.Enrollments["device-1"] = "org-A";
                Assert.True((await Client(server.BaseUrl, "app-secret").GetDeviceEnrollment("device-1", "org-B")).IsNone);
                Assert.True((await Client(server.BaseUrl, "wrong").GetDeviceEnrollment("device-1", "org-A")).IsNone);
            }
            Assert.True((await Client("http://127.0.0.1:1/enrollment/", "app-secret").RefreshDeviceEnrollment("device-1", "org-A")).IsNone);
        }
    }
}
