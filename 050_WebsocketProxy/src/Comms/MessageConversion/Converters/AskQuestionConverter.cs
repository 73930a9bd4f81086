namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>ASKQUESTION: a console asks the client's user a question.</summary>
public class AskQuestionConverter() : DelimitedMessageConverter(false, "Question", "Answers");
