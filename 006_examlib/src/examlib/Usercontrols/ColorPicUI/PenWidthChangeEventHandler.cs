/*
 * Handler signature pairing a sender with PenWidthChangeEventArgs for width changes.
 */
namespace examlib.UserControls.ColorPicUI {
    public delegate void PenWidthChangeEventHandler(object sender, PenWidthChangeEventArgs e);
}
