using System;
using System.Linq;
using ConnectionServiceClient;
using ConnectionServiceClient.Services;
using Newtonsoft.Json.Linq;
using Server.Controllers;
using Server.Services;
using Xunit;

namespace Product.Tests.Server
{
    public class RouteTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();

        public void Dispose() => _fixture.Dispose();

        [Fact]
        public void BoundRoutes_ListTheRoutesTheControllersBound_AndGoogleClassroomAnswersItsSetting()
        {
            var routes = new BoundRoutesService();
            var bindings = new RequestBindings(null, null, routes, new RequestContextBuilder(new ConsoleUserSearch(_fixture.Rights, _fixture.Data.TaltetraSettings)), new Configuration());
            _fixture.Data.TaltetraSettings.CloudGoogleClassroomEnabled = true;

            bindings.ImportRoutes(new GoogleClassroomController(_fixture.Data.TaltetraSettings));
            bindings.ImportRoutes(new BoundRoutesController(routes));

            var listed = ((JArray)_fixture.Call(new BoundRoutesController(routes), "Get:routes", "")["data"]).Select(r => (string)r).ToList();
            Assert.Contains("Get:google-classroom/enabled", listed);
            Assert.Contains("Get:routes", listed);
            Assert.True((bool)_fixture.Call(new GoogleClassroomController(_fixture.Data.TaltetraSettings), "Get:google-classroom/enabled", "teacher")["data"]);
        }
    }
}
