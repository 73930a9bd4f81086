/*
 * Three answer-view modes: None as zero default, Items and Correct.
 */
namespace ClientExam.QuestionEditors.MatchUI {
	public enum AnswerView {
		None,
		Items,
		Correct
	};
}
