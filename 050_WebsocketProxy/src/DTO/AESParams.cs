/*
 * Holds an AES key and IV as two strings, both set once in the constructor.
 */
namespace WebsocketProxy.DTO
{
    public class AESParams
    {
        public string Key { get; }
        public string IV { get; }

        public AESParams(string key, string iv)
        {
            Key = key;
            IV = iv;
        }
    }
}
