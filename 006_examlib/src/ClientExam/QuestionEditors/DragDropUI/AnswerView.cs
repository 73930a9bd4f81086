/*
 * Five answer-view modes, with None as the zero default value.
 */
namespace ClientExam.QuestionEditors.DragDropUI {
    public enum AnswerView {
        None,
        Fixed,
        Locations,
        Answers,
        Correct
    };
}
