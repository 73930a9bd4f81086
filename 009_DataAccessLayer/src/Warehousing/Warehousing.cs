/*
 * Shared static names for the catalogue location and file, the meta table and its date column;
 * being public fields, they can be reassigned.
 */
namespace DataAccessLayer.Warehousing
{
    internal static class Warehousing
    {
        public static string CatalogueLocation = "";
        public static string CatalogueFileName = "cata.logs";
        public static string MetaDataTable = "WHL_Meta";
        public static string DateFieldColumn = "DateOfRecord";
    }
}
