/*
 * Values are distinct powers of two, so they can be OR-combined as bits.
 */
namespace examlib.UserControls.Draggable {
    public enum DraggableType {
        USER = 1,
        ANSWER = 2,
        BACKGROUND = 4,
        CORRECT = 8
    }
}
