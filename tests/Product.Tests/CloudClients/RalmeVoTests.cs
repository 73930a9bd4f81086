using System.Security.Claims;
using Microsoft.AspNetCore.Http;
using RalmeVo;
using Xunit;

namespace Product.Tests.CloudClients
{
    public class RalmeVoTests
    {
        private static ClaimsPrincipal User(params (string type, string value)[] claims)
        {
            var identity = new ClaimsIdentity("test");
            foreach (var (type, value) in claims)
                identity.AddClaim(new Claim(type, value));
            return new ClaimsPrincipal(identity);
        }

        [Fact]
        public void EmailNameAndProviderComeFromClaims()
        {
            var user = User((ClaimsPrincipleExtensions.EmailAddressSchemaPropertyName, "ann@school.example"),
                            ("email", "other@school.example"),
                            (ClaimsPrincipleExtensions.GivenNameProperty, "Ann"), (ClaimsPrincipleExtensions.SurnameProperty, "Lee"),
                            ("http://schemas.microsoft.com/identity/claims/identityprovider", "Google"));
            Assert.Equal("ann@school.example", user.GetEmail());
            Assert.Equal("Ann Lee", user.Name());
            Assert.True(user.IsGoogleUser());

            var azure = User((ClaimsPrincipleExtensions.AzureEmailAddressPropertyName, "bob@tenant.example"), ("name", "Bob B"),
                             ("http://schemas.microsoft.com/identity/claims/identityprovider", "live.com"));
            Assert.Equal("bob@tenant.example", azure.GetEmail());
            Assert.Equal("Bob B", azure.Name());
            Assert.False(azure.IsGoogleUser());
        }

        [Fact]
        public void IdentityComesFromClaimsAndCookies()
        {
            var context = new DefaultHttpContext();
            context.Request.Headers["Cookie"] = "token=tok123; licenceKey=LIC-9";
            var identity = new Identity(User(("email", "carl@district.example")), context.Request.Cookies);
            Assert.Equal("carl", identity.Username);
            Assert.Equal("district.example", identity.Domain);
            Assert.Equal("tok123", identity.Token);
            Assert.Equal("LIC-9", identity.LicenseKey);

            var noMail = new Identity(User(("email", "carl")), null);
            Assert.Null(noMail.Domain);
            Assert.Null(noMail.Token);
        }
    }
}
