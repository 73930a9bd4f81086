namespace ServerApp.Clever
{
    public class CsvImport
    {
        public const string CsvToken = "CsvToken";
    }
}
