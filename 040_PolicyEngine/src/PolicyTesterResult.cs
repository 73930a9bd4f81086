/*
 * Records which policy item matched and the term that matched, and offers decryption of the item's
 * description from those parts.
 */
using PolicyEngine.Indexing;

namespace PolicyEngine
{
    public class PolicyTesterResult
    {
        public PolicyTesterResult(ManagedPolicy managedPolicy, Item item, string term)
        {
            ManagedPolicy = managedPolicy;
            Item = item;
            Term = term;
        }
        
        public ManagedPolicy ManagedPolicy { get; private set; }
        public Item Item { get; private set; }
        public string Term { get; private set; }
    }

    public static class PolicyTesterResultExtensions
    {
        public static string DecryptDescription(this PolicyTesterResult result)
        {
            var descriptionEncrypter = new DescriptionEncrypter();
            // Passes the matched term, the item's words and its stored description to
            // DescriptionEncrypter.Decrypt.
            return descriptionEncrypter.Decrypt(result.Term, result.Item.Words, result.Item.Description);
        }
    }
}
