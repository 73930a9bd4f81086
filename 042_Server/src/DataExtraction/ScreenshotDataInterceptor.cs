using System;
using DataBrokerClient.DataProvider;
using Newtonsoft.Json.Linq;

namespace Server.DataExtraction
{
    /// <summary>
    /// Adds the image of each screenshot row (read through the data provider's blob by its location) to the row.
    /// </summary>
    public class ScreenshotDataInterceptor : IDataInterceptor
    {
        private const string ScreenshotsSource = "screenshots";
        private readonly IDataProvider _dataProvider;

        public ScreenshotDataInterceptor(IDataProvider dataProvider)
        {
            _dataProvider = dataProvider;
        }

        public object Transform(string sourceName, object item)
        {
            if (sourceName != ScreenshotsSource || !(item is JObject row) || row["location"] == null)
                return item;

            var blob = _dataProvider.GetBlob(ScreenshotsSource, (string)row["location"]);
            if (blob.Status == BlobStatus.Ok)
                row["data"] = Convert.ToBase64String(blob.Data);

            return row;
        }
    }
}
