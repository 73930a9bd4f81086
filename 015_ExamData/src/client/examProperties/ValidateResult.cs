/*
 * Results of validating a question; OrderRank.Validate returns Good, MissingAnAnswer or
 * MissingCorrectAnswer.
 */
namespace examdata.client.examProperties
{
    public enum ValidateResult
    {
        Good,
        MissingQuestionText,
        MissingCorrectAnswer,
        MissingAnAnswer,
        MissingQuestions
    };
}
