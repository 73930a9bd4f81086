// Stand-in for the maker's cloud connection service: starts ConnectionServiceServer on 127.0.0.1, writes its
// certificate to CERT_FILE (for `cert-sync --user CERT_FILE`, so that Mono's HTTPS clients trust it) and takes one
// line each from the console:  request ROUTE [JSON object of headers/data]   or   device DEVICE_ID JSON_MESSAGE
// (the replies, the server events and the devices' responses that came in are printed after each line)
// Usage: ConnectionService.exe PORT CERT_FILE
using System;
using System.IO;
using Newtonsoft.Json.Linq;

namespace ConnectionService
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            using (var service = new ConnectionServiceServer(int.Parse(args[0])))
            {
                File.WriteAllText(args[1], "-----BEGIN CERTIFICATE-----\n" + Convert.ToBase64String(service.Certificate.RawData, Base64FormattingOptions.InsertLineBreaks) + "\n-----END CERTIFICATE-----\n");
                Console.WriteLine($"Connection service stand-in on {service.Url} (empty line stops it; without a console it runs until killed)");
                string line;
                while ((line = Console.ReadLine()) != "")
                {
                    if (line == null)
                        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
                    var parts = line.Split(new[] { ' ' }, 3);
                    if (parts[0] == "request")
                        Console.WriteLine("Sent to {0} connection(s)", service.Request(parts[1], Guid.NewGuid(), parts.Length > 2 ? JObject.Parse(parts[2]) : new JObject()));
                    else if (parts[0] == "device" && parts.Length > 2)
                        service.Queue(parts[1], JObject.Parse(parts[2]));
                    while (service.Replies.TryDequeue(out var reply))
                        Console.WriteLine("{0} {1}", reply.Kind, reply.Body);
                    while (service.ServerEvents.TryDequeue(out var serverEvent))
                        Console.WriteLine("event {0}", serverEvent);
                    while (service.DeviceResponses.TryDequeue(out var response))
                        Console.WriteLine("device {0}", response.ToString(Newtonsoft.Json.Formatting.None));
                }
            }
        }
    }
}
