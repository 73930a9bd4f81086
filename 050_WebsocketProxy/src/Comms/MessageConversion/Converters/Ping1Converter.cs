using WebsocketProxy.DTO;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>PING1: the client's regular ping, with the hashes of the groups, policies and settings it holds.</summary>
public class Ping1Converter() : DelimitedMessageConverter(true,
    nameof(Ping1.ComputerNameUpperCase), nameof(Ping1.UserName), nameof(Ping1.SessionInformation), nameof(Ping1.ClientVersion),
    nameof(Ping1.GroupsMD5), nameof(Ping1.PoliciesMD5), nameof(Ping1.SettingsMD5), nameof(Ping1.LicenceMD5),
    nameof(Ping1.SoftwareLicencingMD5), nameof(Ping1.ManagedPoliciesMD5));
