/*
 * Handler signature for a reset notification carrying plain EventArgs, no data.
 */
namespace examlib.UserControls.ColorPicUI {
    public delegate void ResetChangeEventHandler(object sender, System.EventArgs e);
}
