/*
 * Creates an ITokenValidator, a type from the WebAppAccessTokenValidator namespace, whenever a
 * caller asks for one.
 */
using WebAppAccessTokenValidator;

namespace Client.TabControl
{
    public interface ITokenValidatorFactory
    {
        ITokenValidator BuildTokenValidator();
    }
}
