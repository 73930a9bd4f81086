/*
 * Command-line entry point: parses --OutFilePath=... and an optional --CfgFilePath=..., then hands
 * both paths to SecurityCenterReaderFunctions.RunSecurityCheck, which reads the security products
 * and writes the XML output. A missing or blank output path prints usage and exits. Any exception
 * from parsing or from the check is printed to the console instead of propagating.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using SecurityCenterReader.Files;
using SecurityCenterReader.SecurityCenterWmi;
using SecurityCenterReader.NetCfg;
using SecurityCenterReader.Utils;
using Data = SecurityCenterReader.Xml.Data;
using Product = SecurityCenterReader.Xml.Product;
using SecurityCenterReader.Extensions;
using Antispyware = SecurityCenterReader.Xml.Antispyware;
using Antivirus = SecurityCenterReader.Xml.Antivirus;
using Firewall = SecurityCenterReader.Xml.Firewall;
using PatchManagement = SecurityCenterReader.Xml.PatchManagement;

namespace SecurityCenterReader
{
    public class SecurityCenterReader
    {
        private const string OutFilePath = "--OutFilePath";
        private const string CfgFilePath = "--CfgFilePath";
        private static string _outputFilePath;
        private static string _cfgFilePath;

        private static void Main(string[] args)
        {
            try
            {
                IDictionary<string, string> argsList = ProcessArgs(args);
                // Usage is shown when the flag is absent or its value is blank; for example
                // "--OutFilePath=" yields an empty value from GetArgValue.
                if (!argsList.TryGetValue(OutFilePath, out _outputFilePath)
                    || _outputFilePath.IsNullOrWhiteSpace())
                {
                    PrintUsage();
                    Environment.Exit(0);
                }
                // An absent config path becomes an empty string rather than null before it reaches
                // the reader.
                if (!argsList.TryGetValue(CfgFilePath, out _cfgFilePath))
                {
                    _cfgFilePath = string.Empty;
                }

                SecurityCenterReaderFunctions.RunSecurityCheck(_outputFilePath, _cfgFilePath);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.Write(e);
            }
        }

        public static IDictionary<string, string> ProcessArgs(string[] args)
        {
            Dictionary<string, string> keyValuePairs = new Dictionary<string, string>();
            foreach (string arg in args)
            {
                // Matching is by case-sensitive prefix, and giving the same flag twice makes
                // Dictionary.Add throw, which Main catches and prints.
                if (arg.StartsWith(OutFilePath))
                {
                    keyValuePairs.Add(OutFilePath, GetArgValue(arg));
                }
                if (arg.StartsWith(CfgFilePath))
                {
                    keyValuePairs.Add(CfgFilePath, GetArgValue(arg));
                }
            }
            return keyValuePairs;
        }

        private static string GetArgValue(string arg)
        {
            // RemoveEmptyEntries drops empty pieces, so only input with exactly two non-empty
            // parts around '=' yields a value; "--CfgFilePath=a=b" gives three parts and returns
            // an empty string.
            string[] keyValuePair = arg.Split(new[] { '=' },
                StringSplitOptions.RemoveEmptyEntries);
            if (keyValuePair.Length == 2)
            {
                return keyValuePair[1].Trim();
            }
            return string.Empty;
        }
        private static void PrintUsage()
        {
            Console.WriteLine("Specify --OutFilePath=<outputfile> arg for output file.");
        }

    }
}
