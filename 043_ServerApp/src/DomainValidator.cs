using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace ServerApp;

public class DomainValidator
{
    public static bool IsValidDomain(string domain)
    {
        return IsValidEmail("user" + domain);
    }
    
     public static bool IsValidEmail(string email) {
            if (string.IsNullOrEmpty(email)) {
                return false;
            }

            try {
                // Normalize the domain
                email = Regex.Replace(email, "(@)(.+)$", DomainMapper, RegexOptions.None);

                // Examines the domain part of the email and normalizes it.
                // Return true if the email address is correctly formated, otherwise returns false.
                return Regex.IsMatch(email, "^(?(\")(\"[^\"]+?\"@)|(([0-9a-z]((\\.(?!\\.))|[-!#\\$%&'\\*\\+/=\\?\\^`\\{\\}\\|~\\w])*)(?<=[0-9a-z])@))(?(\\[)(\\[(\\d{1,3}\\.){3}\\d{1,3}\\])|(([0-9a-z][-\\w]*[0-9a-z]*\\.)+[a-z0-9]{2,17}))$", RegexOptions.IgnoreCase);
            } 
            catch (Exception) {
                //ignored
            }
            return false;
        }

        private static string DomainMapper(Match match) {
            // IdnMapping class with default property values.
            var idn = new IdnMapping();

            var domainName = match.Groups[2].Value;
            domainName = idn.GetAscii(domainName);
            return match.Groups[1].Value + domainName;
        }
    
}
