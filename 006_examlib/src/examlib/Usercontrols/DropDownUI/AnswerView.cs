/*
 * Two answer-view modes: None, the zero default, and Answers.
 */
namespace examlib.UserControls.DropDownUI {
    public enum AnswerView {
        None,
        Answers
    };
}
