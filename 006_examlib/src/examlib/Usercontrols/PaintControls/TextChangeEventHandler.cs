/*
 * Handler signature pairing a sender with TextChangedEventArgs for text changes.
 */
namespace examlib.UserControls.PaintControls {
    public delegate void TextChangeEventHandler(object sender, TextChangedEventArgs e);
}
