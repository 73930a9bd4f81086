using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Configuration;
using WebAppAccessTokenValidator;

namespace Client.TabControl
{
    public class TokenValidatorFactory : ITokenValidatorFactory
    {
        private static readonly string[] Keys = { "SigningKey:MetadataAddress", "TokenValidation:Audience", "TokenValidation:Audiences", "TokenValidation:Issuer" };

        public ITokenValidator BuildTokenValidator()
        {
            var config = new ConfigurationBuilder()
                .AddInMemoryCollection(Keys.Select(k => new KeyValuePair<string, string>(k, System.Configuration.ConfigurationManager.AppSettings[k])))
                .Build();
            return new TokenValidator(new TokenValidationConfiguration(config),
                new SigningKeyProvider(new SigningKeyConfiguration(config), new SigningKeyConfigurationManager()));
        }
    }
}
