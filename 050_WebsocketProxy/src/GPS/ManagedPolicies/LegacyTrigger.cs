/*
 * Converts between the Triggers flag enum and four separate booleans for content, word, caption
 * and url. FromTrigger tests each flag by masking, and ToTrigger ORs one flag back in for each
 * true property. A round trip keeps only these four flags, and any other bits in the input are
 * dropped.
 */
using System.Diagnostics.CodeAnalysis;

namespace WebsocketProxy.GPS.ManagedPolicies
{
    [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "list")]
    public class LegacyTrigger
    {
        /// <summary>
        /// Contains content trigger
        /// </summary>
        public bool Content { get; set; }

        /// <summary>
        /// Contains word trigger
        /// </summary>
        public bool Word { get; set; }

        /// <summary>
        /// Contains caption trigger
        /// </summary>
        public bool Caption { get; set; }

        /// <summary>
        /// Contains url trigger
        /// </summary>
        public bool Url { get; set; }

        /// <summary>
        /// Each property is true only when its whole flag is set; for example, Content|Url gives
        /// Content and Url true and Word and Caption false.
        /// </summary>
        public static LegacyTrigger FromTrigger(Triggers triggers)
        {
            return new LegacyTrigger
            {
                Content = (triggers & Triggers.Content) == Triggers.Content,
                Caption = (triggers & Triggers.Caption) == Triggers.Caption,
                Url = (triggers & Triggers.Url) == Triggers.Url,
                Word = (triggers & Triggers.Word) == Triggers.Word,
            };
        }

        public Triggers ToTrigger()
        {
            // Starting from None means that when all four properties are false, the result is
            // None.
            Triggers triggers = Triggers.None;

            if (Content)
            {
                triggers |= Triggers.Content;
            }

            if (Word)
            {
                triggers |= Triggers.Word;
            }

            if (Caption)
            {
                triggers |= Triggers.Caption;
            }

            if (Url)
            {
                triggers |= Triggers.Url;
            }

            return triggers;
        }
    }
}
