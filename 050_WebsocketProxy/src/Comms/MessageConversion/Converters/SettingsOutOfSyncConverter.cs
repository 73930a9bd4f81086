namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>SETTINGSOUTOFSYNC: the client's settings are out of date; the body carries the new settings.</summary>
public class SettingsOutOfSyncConverter() : DelimitedMessageConverter(false, "Settings");
