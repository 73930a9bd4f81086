namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>ANSWERQUESTION: the user's answer, a reply to consoles.</summary>
public class AnswerQuestionConverter() : DelimitedMessageConverter(false, "Answer");
