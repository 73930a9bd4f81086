/*
 * Collects progress and failure messages into a Data result's LogEntries and Errors lists,
 * creating each list the first time it is needed. AddLogEntry is the common sink, and the plain
 * overload also echoes to the console while the exception overload does not. HandleException sends
 * an exception to the console, to a formatted log entry and to the error list.
 * LogProductStatusSummary runs after all products are gathered and reduces each category to one of
 * three states (no product, off, on) before logging a line for each.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using SecurityCenterReader.SecurityCenterWmi;
using Data = SecurityCenterReader.Xml.Data;
using Product = SecurityCenterReader.Xml.Product;

namespace SecurityCenterReader
{
    public class LogFunctions
    {
        public static void LogProductStatusSummary(Data securityCenterResult)
        {
            AddLogEntry(securityCenterResult, Environment.NewLine);
            AddLogEntry(securityCenterResult, "Summary:");
            // Each flag has three states: null means no product of this kind was seen, false means
            // at least one was seen but none enabled, and true means at least one enabled.
            bool? firewall = null;
            bool? antiVirus = null;
            bool? antiSpyWare = null;
            foreach (var product in securityCenterResult.Products)
            {
                if (product.Firewall != null)
                {
                    // The first matching product lifts null to false, and ?? keeps a true set by
                    // an earlier product from being reset. Example: an off product then an on one
                    // gives false then true; on then off stays true.
                    firewall = firewall ?? false;
                    if (product.Firewall.IsFirewallEnabled == 1)
                    {
                        firewall = true;
                    }
                }

                if (product.Antivirus != null)
                {
                    antiVirus = antiVirus ?? false;
                    if (product.Antivirus.Enabled)
                    {
                        antiVirus = true;
                    }
                }

                if (product.Antispyware != null)
                {
                    antiSpyWare = antiSpyWare ?? false;
                    if (product.Antispyware.Enabled)
                    {
                        antiSpyWare = true;
                    }
                }
            }

            LogProductStatus(securityCenterResult, firewall, "Firewall");
            LogProductStatus(securityCenterResult, antiVirus, "AntiVirus");
            LogProductStatus(securityCenterResult, antiSpyWare, "AntiSpyWare");
        }

        public static void AddErrorsMessage(Data result, string message)
        {
            if (result.Errors == null)
            {
                result.Errors = new List<string>();
            }
            result.Errors.Add(message);
        }

        public static void AddLogEntry(Data result, string message)
        {
            // write to console so people can see what's happening
            Console.WriteLine(message);

            EnsureLogEntriesListExists(result);

            result.LogEntries.Add(message);
        }

        /// <summary>
        /// Unlike the two-argument overload, this one does not write to the console.
        /// </summary>
        public static void AddLogEntry(Data result, string message, Exception ex)
        {
            EnsureLogEntriesListExists(result);

            COMException comException = ex as COMException;

            // COM exceptions also record Source and the HRESULT ErrorCode; any other exception
            // records only its Message.
            string logEntry = comException == null
                                  ? string.Format("{0}, exception details: Message = \"{1}\" ", message, ex.Message)
                                  : string.Format("{0}, exception details: Source = {1}, ErrorCode = {2}, Message = \"{3}\" ",
                                                  message, comException.Source, comException.ErrorCode, comException.Message);

            result.LogEntries.Add(logEntry);
        }

        /// <summary>
        /// Writes the message and the full exception to the console, then records both a detailed
        /// log entry and the bare message in Errors.
        /// </summary>
        public static void HandleException(Exception exception, Data result)
        {
            Console.WriteLine(exception.Message);
            Console.Write(exception);
            AddLogEntry(result, "Exception thrown", exception);
            AddErrorsMessage(result, exception.Message);
        }

        private static void AddLogProductIsOnorOffMessage(Data securityCenterResult, string product, bool isOn)
        {
            AddLogEntry(securityCenterResult, string.Format("{0} is {1}", product, isOn ? "ON" : "OFF"));
        }

        /// <summary>
        /// Lets callers append without checking for a null list; both AddLogEntry overloads call it
        /// before adding.
        /// </summary>
        private static void EnsureLogEntriesListExists(Data result)
        {
            if (result.LogEntries == null)
            {
                result.LogEntries = new List<string>();
            }
        }

        /// <summary>
        /// A missing value logs "No &lt;product&gt; product"; otherwise the value picks ON or OFF.
        /// </summary>
        private static void LogProductStatus(Data securityCenterResult, bool? isOn, string product)
        {
            if (!isOn.HasValue)
            {
                AddLogEntry(securityCenterResult, string.Format("No {0} product", product));
                return;
            }
            AddLogProductIsOnorOffMessage(securityCenterResult, product, isOn.Value);
        }
    }
}
