/*
 * Turns report rows into JSON by pairing each value with the column at the same position.
 * ToJObject yields lazily built objects, and ToJson builds one array string.
 */
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.DataProvider
{
 public static class ResultDataConvertor
 {
  public static IEnumerable<JObject> ToJObject(this IReportResults results)
  {
   // Zip stops at the shorter sequence, so with three columns and two values a row gets only the
   // first two properties.
   return results.Rows.Select(row => row.Data.Zip(results.Columns,
    (data, columnName) => new DataItem(columnName, data)))
    .Select(row =>
     new JObject(
      row.Select(
       item =>
        new JProperty(item.Name, item.Item))));
  }

  public static string ToJson(this IReportResults results)
  {
   // Same pairing as ToJObject, but here it is materialized into a single JArray and rendered as
   // indented JSON text.
   var obj = new JArray(results.Rows.Select(row => row.Data
    .Zip(results.Columns,
     (data, columnName) => new DataItem(columnName, data)))
    .Select(row =>
     new JObject(
      row.Select(
       item =>
        new JProperty(item.Name, item.Item)))));
   return obj.ToString();
  }

  private class DataItem
  {
   public DataItem(string name, object item)
   {
    Name = name;
    Item = item;
   }

   public string Name { get; }

   public object Item { get; }
  }
 }
}
