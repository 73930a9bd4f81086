/*
 * Handler signature pairing a sender with DrawModeChangeEventArgs for mode changes.
 */
namespace examlib.UserControls.ColorPicUI {
    public delegate void DrawModeChangeEventHandler(object sender, DrawModeChangeEventArgs e);
}
