/*
 * Contract for turning a piece of text into a searchable word index.
 */
namespace PolicyEngine.Indexing
{
    public interface IIndexer
    {
        IIndex<string> Index(string text);
    }
}
