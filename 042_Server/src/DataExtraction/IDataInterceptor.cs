namespace Server.DataExtraction
{
    /// <summary>
    /// IDataInterceptor is responsible for transforming/intercepting data obtained from data providers
    /// </summary>
    public interface IDataInterceptor
    {
        object Transform(string sourceName, object item);
    }
}
