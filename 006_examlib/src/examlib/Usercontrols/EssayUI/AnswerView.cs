/*
 * Two answer-view modes, with Keywords as the zero default value.
 */
namespace examlib.UserControls.EssayUI {
    public enum AnswerView {
        Keywords,
        Template
    };
}
