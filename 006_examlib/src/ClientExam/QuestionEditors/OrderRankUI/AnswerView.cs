/*
 * Three answer-view modes, with Items as the zero default value.
 */
namespace ClientExam.QuestionEditors.OrderRankUI {
	public enum AnswerView {
		Items,
		StartOrder,
		Correct
	};
}
