/*
 * Reads the accepted audiences and the issuer from the TokenValidation configuration section.
 */
using Microsoft.Extensions.Configuration;

namespace WebAppAccessTokenValidator
{
    public class TokenValidationConfiguration
    {
        public string[] Audiences { get; }

        public readonly string Issuer;

        public TokenValidationConfiguration(IConfiguration config)
        {
            var audience = config["TokenValidation:Audience"];
            var audiences = config["TokenValidation:Audiences"];
            // The comma list wins over the single Audience key, and Split does not trim: "a, b"
            // gives "a" and " b". Without the list, the array holds one entry, which may be null.
            if (!string.IsNullOrEmpty(audiences))
            {
                Audiences = audiences.Split(',');
            }
            else
            {
                Audiences = new string[] { audience };
            }
            Issuer = config["TokenValidation:Issuer"];
        }
    }
}
