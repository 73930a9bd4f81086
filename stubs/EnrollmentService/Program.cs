// Stand-in for the maker's cloud Enrollment Service: starts EnrollmentServer on 127.0.0.1.
// Usage: EnrollmentService.exe PORT SHARED_SECRET [DEVICE_ID=ORG_KEY ...]
using System;

namespace EnrollmentService
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            using (var server = new EnrollmentServer(args[1], int.Parse(args[0])))
            {
                for (var i = 2; i < args.Length; i++)
                {
                    var pair = args[i].Split('=');
                    server.Enrollments[pair[0]] = pair[1];
                }
                server.Start();
                Console.WriteLine("Enrollment stand-in listening on " + server.BaseUrl + " (Enter stops it; without a console it runs until killed)");
                if (Console.ReadLine() == null) System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
        }
    }
}
