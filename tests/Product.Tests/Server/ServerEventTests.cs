using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ConnectionServiceClient;
using Server.Controllers;
using Server.ServerEventing;
using Server.Services;
using Xunit;

namespace Product.Tests.Server
{
    public class ServerEventTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();

        public void Dispose() => _fixture.Dispose();

        private class RunNow : ITaskRunner
        {
            public void Run(Func<Task> t) => t().Wait();
        }

        private class Channel : IEventChannel
        {
            public readonly List<ServerEvent> Sent = new List<ServerEvent>();
            public Task SendEvent(ServerEvent serverEvent) { Sent.Add(serverEvent); return Task.CompletedTask; }
        }

        [Fact]
        public void LessonStartedEvents_GoToTheSubscribersOfThatGroupOnly()
        {
            var dispatcher = new ServerEventDispatcher("LIC-1", new RunNow());
            var channel = new Channel();
            dispatcher.UseEventChannel(channel);
            var lessons = new LessonsService(_fixture.Data.Groups, _fixture.Data.TaltetraSettings);
            Action<IEnumerable<string>> started = null;
            LessonEvents.RegisterLessonStarted(dispatcher, ref started);
            lessons.LessonStarted = started;
            var controller = new ServerEventsController(dispatcher, _fixture.Access);

            Assert.True((bool)_fixture.Call(controller, "Post:serverevents/lesson-started", "teacher", new { filterId = "f1", groupGuid = ServerFixture.GroupGuid })["success"]);
            Assert.False((bool)_fixture.Call(controller, "Post:serverevents/lesson-started", "pupil", new { filterId = "f2", groupGuid = ServerFixture.GroupGuid })["success"]);

            lessons.OnLessonStarted(new[] { "other-group" });
            lessons.OnLessonStarted(new[] { ServerFixture.GroupGuid });
            _fixture.Call(controller, "Post:serverevents/RemoveEventFilter", "teacher", new { filterId = "f1" });
            lessons.OnLessonStarted(new[] { ServerFixture.GroupGuid });

            var sent = Assert.Single(channel.Sent);
            Assert.Equal("f1", sent.FilterId);
            Assert.Equal("lesson-started", sent.FilterType);
            Assert.Equal("LIC-1", sent.LicenseKey);
        }
    }
}
