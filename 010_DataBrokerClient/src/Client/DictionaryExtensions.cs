/*
 * Reads typed options from a string dictionary, returning the given default when the key is
 * missing or the text fails int parsing.
 */
using System;
using System.Collections.Generic;

namespace DataBrokerClient.Client
{
 public static class DictionaryExtensions
 {
  /// <summary>
  /// For example, "30" yields 30 seconds, while "1.5" fails int parsing and yields the default.
  /// </summary>
  public static TimeSpan GetTimeSpanInSecsOption(this Dictionary<string, string> source, string key,
   TimeSpan defaultValue)
  {
   string value;
   int numberOfSeconds;
   if (!source.TryGetValue(key, out value) || !int.TryParse(value, out numberOfSeconds))
   {
    return defaultValue;
   }
   return TimeSpan.FromSeconds(numberOfSeconds);
  }

  public static int GetIntOption(this Dictionary<string, string> source, string key, int defaultValue)
  {
   string value;
   int number;
   if (!source.TryGetValue(key, out value) || !int.TryParse(value, out number))
   {
    return defaultValue;
   }
   return number;
  }

  public static string GetStringOption(this Dictionary<string, string> source, string key, string defaultValue)
  {
   string str;
   source.TryGetValue(key, out str);
   // A key that is present but maps to null also yields the default.
   return str ?? defaultValue;
  }
 }
}
