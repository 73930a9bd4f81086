/*
 * Holds one shared static string value for the server health message.
 */
using System;

namespace Taltetra.Testing.Models
{
    public static class Constants
    {
        public static String GetServerHealthMessage = "GETSERVERHEALTHMESSAGE";
    }
}
