/*
 * Handler signature pairing a sender with ColorChangeEventArgs for colour changes.
 */
namespace examlib.UserControls.ColorPicUI {
    public delegate void ColorChangeEventHandler(object sender, ColorChangeEventArgs e);
}
