namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>STOPQUESTION: a console withdraws its question.</summary>
public class StopQuestionConverter() : DelimitedMessageConverter(false);
