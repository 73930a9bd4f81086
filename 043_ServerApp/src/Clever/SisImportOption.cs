/*
 * Lists the two import sources the source dropdown offers.
 */
namespace ServerApp.Clever
{
    public enum SisImportOption
    {
        Clever,
        Csv
    }
}
