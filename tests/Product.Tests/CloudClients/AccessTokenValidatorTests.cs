using System;
using System.Collections.Generic;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Security.Claims;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.IdentityModel.Tokens;
using OidcIssuer;
using WebAppAccessTokenValidator;
using Xunit;

namespace Product.Tests.CloudClients
{
    public class AccessTokenValidatorTests : IDisposable
    {
        private const string Audience = "web-app";
        private readonly OidcMetadataServer _issuer = new OidcMetadataServer();
        private static readonly RSA Key = new RSACryptoServiceProvider(2048), OtherKey = new RSACryptoServiceProvider(2048);
        private readonly IServiceProvider _services;

        public AccessTokenValidatorTests()
        {
            MonoTrustStore.Trust(_issuer.Certificate);
            _issuer.SigningKeys["key-1"] = Key.ExportParameters(false);
            var config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                ["SigningKey:MetadataAddress"] = _issuer.MetadataAddress,
                ["TokenValidation:Audience"] = Audience,
                ["TokenValidation:Issuer"] = _issuer.Issuer
            }).Build();
            var services = new ServiceCollection()
                .AddLogging()
                .AddSingleton<IConfiguration>(config)
                .AddSingleton<SigningKeyConfiguration>()
                .AddSingleton<TokenValidationConfiguration>()
                .AddSingleton<ISigningKeyConfigurationManager, SigningKeyConfigurationManager>()
                .AddSingleton<ISigningKeyProvider, SigningKeyProvider>()
                .AddSingleton<ITokenValidator, TokenValidator>();
            services.AddAuthentication(o => o.DefaultAuthenticateScheme = AccessTokenAuthOptions.DefaultScheme)
                .AddAccessTokenAuth(o => { });
            _services = services.BuildServiceProvider();
        }

        public void Dispose()
        {
            MonoTrustStore.Untrust(_issuer.Certificate);
            _issuer.Dispose();
        }

        private string Token(RSA key, string keyId, DateTime expires, string issuer = null) =>
            new JwtSecurityTokenHandler().CreateEncodedJwt(issuer ?? _issuer.Issuer, Audience,
                new ClaimsIdentity(new[] { new Claim("email", "dana@school.example"), new Claim("sub", "dana") }),
                expires.AddHours(-2), expires, expires.AddHours(-2),
                new SigningCredentials(new RsaSecurityKey(key) { KeyId = keyId }, SecurityAlgorithms.RsaSha256));

        private Task<AuthenticateResult> Authenticate(Action<HttpRequest> setToken)
        {
            var context = new DefaultHttpContext { RequestServices = _services.CreateScope().ServiceProvider };
            setToken(context.Request);
            return context.AuthenticateAsync();
        }

        [Fact]
        public async Task TokenFromHeaderOrQueryAuthenticatesWithRoleAndEmail()
        {
            var token = Token(Key, "key-1", DateTime.UtcNow.AddHours(1));
            foreach (var result in new[]
                     {
                         await Authenticate(r => r.Headers["Authorization"] = "Bearer " + token),
                         await Authenticate(r => r.QueryString = new QueryString("?access_token=" + token))
                     })
            {
                Assert.True(result.Succeeded, result.Failure?.Message);
                Assert.Equal(AccessTokenAuthOptions.DefaultScheme, result.Ticket.AuthenticationScheme);
                Assert.True(result.Principal.IsInRole("user"));
                Assert.Equal("dana@school.example", result.Principal.FindFirst("email").Value);
            }
        }

        [Fact]
        public async Task BadExpiredOrForeignTokenFails()
        {
            Assert.False((await Authenticate(r => r.Headers["Authorization"] = "Bearer " + Token(OtherKey, "key-1", DateTime.UtcNow.AddHours(1)))).Succeeded);
            Assert.False((await Authenticate(r => r.Headers["Authorization"] = "Bearer " + Token(Key, "key-1", DateTime.UtcNow.AddMinutes(-10)))).Succeeded);
            Assert.False((await Authenticate(r => r.Headers["Authorization"] = "Bearer " + Token(Key, "key-1", DateTime.UtcNow.AddHours(1), "https://elsewhere.example"))).Succeeded);
            Assert.False((await Authenticate(r => r.Headers["Authorization"] = "Bearer not.a.token")).Succeeded);
            Assert.False((await Authenticate(r => { })).Succeeded);
        }

        [Fact]
        public async Task RotatedKeyIsFetchedAgainFromMetadata()
        {
            Assert.True((await Authenticate(r => r.Headers["Authorization"] = "Bearer " + Token(Key, "key-1", DateTime.UtcNow.AddHours(1)))).Succeeded);
            _issuer.SigningKeys["key-2"] = OtherKey.ExportParameters(false);
            var before = _issuer.MetadataRequests;
            Assert.True((await Authenticate(r => r.Headers["Authorization"] = "Bearer " + Token(OtherKey, "key-2", DateTime.UtcNow.AddHours(1)))).Succeeded);
            Assert.Equal(before + 1, _issuer.MetadataRequests);
        }
    }
}
