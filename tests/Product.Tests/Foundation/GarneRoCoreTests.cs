using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using GarneRo.Core;
using GarneRo.Core.Crypography;
using GarneRo.Core.Extensions;
using GarneRo.Core.IO;
using GarneRo.Core.Messaging;
using GarneRo.Core.RoomBooking;
using Xunit;

namespace Product.Tests.Foundation
{
    public class GarneRoCoreTests
    {
        private class Item
        {
            public string Name;
            public Item(string name) { Name = name; }
        }

        private class NameComparer : IEqualityComparer<Item>
        {
            public bool Equals(Item x, Item y) => x.Name == y.Name;
            public int GetHashCode(Item obj) => obj.Name.GetHashCode();
        }

        [Fact]
        public void ConcurrentList_FilterRemoveFirstFoundAndDifference()
        {
            var list = new IndexableConcurrentList<Item>();
            list.AddRange(new[] { new Item("a"), new Item("b"), new Item("a"), new Item("c") });

            var found = list.Filter(i => i.Name == "a").ToList();
            Assert.Equal(new[] { 0, 2 }, found.Select(f => f.Index));
            Assert.Equal(3, list.GetIndexFor(i => i.Name == "c"));

            Assert.True(list.RemoveFirstFound(i => i.Name == "a"));
            Assert.Equal(new[] { "b", "a", "c" }, list.Select(i => i.Name));
            Assert.False(list.RemoveFirstFound(i => i.Name == "z"));
            Assert.Equal(-1, list.GetIndexFor(i => i.Name == "z"));

            var difference = list.GetDifference(new List<Item> { new Item("a"), new Item("d") }, new NameComparer());
            Assert.Equal(new[] { "d" }, difference.Added.Select(i => i.Name));
            Assert.Equal(new[] { "b", "c" }, difference.Removed.Select(i => i.Name));
        }

        [Fact]
        public void Option_MapBindMatch()
        {
            var some = Option.Some(20).Map(x => x + 1).Bind(x => Option.Some(x.ToString()));
            Assert.Equal("some 21", some.Match(() => "none", v => "some " + v));

            var bindCalled = false;
            var none = Option.None<int>().Map(x => x + 1).Bind(x => { bindCalled = true; return Option.Some(x.ToString()); });
            Assert.Equal("none", none.Match(() => "none", v => "some " + v));
            Assert.False(bindCalled);
            Assert.Empty(none.ToIEnumerable());
            Assert.Equal("none", Option.Some(1).Bind(x => Option.None<string>()).Match(() => "none", v => v));
        }

        [Fact]
        public void StringExtensions_SplitTruncateCamelCase()
        {
            Assert.Equal(new[] { "a", "", "b" }, "a,,b".LazySplit(','));
            Assert.Equal(new[] { "a", "b" }, "a,,b".LazySplit(',', StringSplitOptions.RemoveEmptyEntries));
            Assert.Empty(((string)null).LazySplit(','));

            Assert.Equal("a", "a,b,c".GetSplitAtIndex(',', 0));
            Assert.Equal("b", "a,b,c".GetSplitAtIndex(',', 1));
            Assert.Equal("c", "a,b,c".GetSplitAtIndex(',', 2));
            Assert.Equal("", "a,b,c".GetSplitAtIndex(',', 5));

            Assert.Equal("abc...", "abcdef".Truncate(3));
            Assert.Equal("ab", "ab".Truncate(3));

            Assert.Equal("helloWorld", "HelloWorld".ToCamelCase());
            Assert.Equal("x", "X".ToCamelCase());
            Assert.Equal("", "".ToCamelCase());
        }

        [Fact]
        public void PrintableTaltetraMessage_NamesCarriageReturnAndLineFeed()
        {
            Assert.Equal("a<CR><LF>b<3>", "a\r\nb\u0003".PrintableTaltetraMessage());
        }

        [Fact]
        public void RoomBookings_WriteThenReadGivesSameReservations()
        {
            var path = Path.GetTempFileName();
            try
            {
                var bookings = new Dictionary<string, List<Reservation>>
                {
                    ["PC1"] = new List<Reservation>
                    {
                        new Reservation(new TimeSpan(9, 0, 0), new TimeSpan(10, 30, 0), new DateTime(2026, 3, 4), 5 * 60000, "pw", AllowedBookingTypes.Room, "t@school", "teacher", "ovr", 7, "PC1") { Guid = "g1", IsRepeating = true },
                        new Reservation(new TimeSpan(13, 15, 0), new TimeSpan(14, 0, 0), new DateTime(2026, 3, 5), 10 * 60000, "", AllowedBookingTypes.Drop_In, "", "other", "ovr", 7, "PC1") { Guid = "g2" },
                    },
                    ["PC2"] = new List<Reservation>
                    {
                        new Reservation(new TimeSpan(8, 5, 0), new TimeSpan(8, 45, 0), new DateTime(2026, 12, 31), 0, "x", AllowedBookingTypes.Unavailable, "e", "u", "ovr", 7, "PC2") { Guid = "g3" },
                    },
                };

                new ReservationWriter(new FileWriter(path)).Write(bookings);
                var read = new ReservationReader(new FileReader(path)).Read("ovr", 7);

                Assert.Equal(new[] { "PC1", "PC2" }, read.Keys.OrderBy(k => k));
                foreach (var machine in bookings.Keys)
                {
                    Assert.Equal(bookings[machine].Select(Describe), read[machine].Select(Describe));
                }
            }
            finally
            {
                File.Delete(path);
            }
        }

        private static string Describe(Reservation r) => r.ReservationAsString + "|" + r.MachineName + "|" + r.IsRepeating;

        [Fact]
        public void KeyAndIvGenerators_GiveAesKeyAndIvThatDecryptWhatTheyEncrypt()
        {
            Assert.Null(KeyGenerator.GenerateKey(null));
            Assert.Null(IvGenerator.GenerateIv(null));

            var key = KeyGenerator.GenerateKey("classroom");
            var iv = IvGenerator.GenerateIv("classroom");
            Assert.Equal(32, key.Length);
            Assert.Equal(16, iv.Length);
            Assert.NotEqual(key.Take(16), iv);
            Assert.NotEqual(key, KeyGenerator.GenerateKey("classroon"));
            using (var sha = SHA512.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes("класс"));
                Assert.Equal(hash.Take(32), KeyGenerator.GenerateKey("класс"));
                Assert.Equal(hash.Skip(32).Take(16), IvGenerator.GenerateIv("класс"));
            }

            byte[] cipher;
            using (var aes = Aes.Create())
            using (var encryptor = aes.CreateEncryptor(key, iv))
            {
                var plain = Encoding.UTF8.GetBytes("lesson plan");
                cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length);
            }
            using (var aes = Aes.Create())
            using (var decryptor = aes.CreateDecryptor(KeyGenerator.GenerateKey("classroom"), IvGenerator.GenerateIv("classroom")))
            {
                Assert.Equal("lesson plan", Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipher, 0, cipher.Length)));
            }
        }

        [Fact]
        public void TimerWrapper_RaisesTimerExpiredRepeatedlyUntilStopped()
        {
            var count = 0;
            var twice = new CountdownEvent(2);
            var timer = new TimerWrapperFactory().CreateTimer(TimeSpan.FromMilliseconds(20));
            timer.TimerExpired += () =>
            {
                Interlocked.Increment(ref count);
                if (!twice.IsSet) twice.Signal();
            };

            timer.Start();
            Assert.True(twice.Wait(TimeSpan.FromSeconds(5)));
            timer.Stop();
            Thread.Sleep(250);
            var afterStop = Volatile.Read(ref count);
            Thread.Sleep(250);
            Assert.Equal(afterStop, Volatile.Read(ref count));
        }

        [Fact]
        public void ConfigurationUtilities_ReadAppSettingsOrDefault()
        {
            var result = (string)AppSettingsDomain.Run(
                "<add key=\"MaxThreads\" value=\"42\" /><add key=\"Bad\" value=\"abc\" /><add key=\"Flag\" value=\"true\" />",
                ReadConfiguration);
            Assert.Equal("42 7 7 True False", result);
        }

        private static void ReadConfiguration()
        {
            AppDomain.CurrentDomain.SetData("result", string.Join(" ",
                ConfigurationUtilities.ReadIntConfig("MaxThreads", 7),
                ConfigurationUtilities.ReadIntConfig("Bad", 7),
                ConfigurationUtilities.ReadIntConfig("Missing", 7),
                ConfigurationUtilities.ReadBoolConfig("Flag", false),
                ConfigurationUtilities.ReadBoolConfig("Missing", false)));
        }
    }
}
