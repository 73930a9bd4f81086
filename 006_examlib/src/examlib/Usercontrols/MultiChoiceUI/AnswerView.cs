/*
 * Three answer-view modes: None as zero default, Order and Correct.
 */
namespace examlib.UserControls.MultiChoiceUI {
    public enum AnswerView {
        None,
        Order,
        Correct
    };
}
