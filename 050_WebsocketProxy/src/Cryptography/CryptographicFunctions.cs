using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using WebsocketProxy.DTO;

namespace WebsocketProxy.Cryptography;

public class CryptographicFunctions : ICryptographicFunctions
{
    private readonly RSA _rsa = RSA.Create(2048);
    private AESParams? _aesParams;

    public bool Ready => _aesParams != null;

    /// <summary>A random salt as printable (hex) ASCII, so that it can travel in a text message.</summary>
    public byte[] GenerateSalt()
    {
        return Encoding.ASCII.GetBytes(Convert.ToHexString(GenerateRandomBytes(32)).ToLowerInvariant());
    }

    public byte[] Hash(byte[] data)
    {
        return SHA512.HashData(data);
    }

    public byte[] GenerateRandomBytes(int length)
    {
        return RandomNumberGenerator.GetBytes(length);
    }

    /// <summary>Takes the peer's RSA public key (XML), makes the AES parameters and returns them encrypted for the peer.</summary>
    public string HandleRSAParameters(string rsaParameters)
    {
        using RSA peer = RSA.Create();
        peer.FromXmlString(rsaParameters);
        _aesParams = new AESParams(Convert.ToBase64String(GenerateRandomBytes(32)), Convert.ToBase64String(GenerateRandomBytes(16)));
        byte[] json = JsonSerializer.SerializeToUtf8Bytes(_aesParams);
        return Convert.ToBase64String(peer.Encrypt(json, RSAEncryptionPadding.OaepSHA1));
    }

    /// <summary>Takes the AES parameters encrypted with this side's RSA public key.</summary>
    public void SetAesParameters(string message)
    {
        byte[] json = _rsa.Decrypt(Convert.FromBase64String(message), RSAEncryptionPadding.OaepSHA1);
        _aesParams = JsonSerializer.Deserialize<AESParams>(json);
    }

    public string GetRsaParameters()
    {
        return _rsa.ToXmlString(false);
    }

    public string EncryptStringAes(string plainText)
    {
        using Aes aes = CreateAes();
        byte[] bytes = Encoding.UTF8.GetBytes(plainText);
        return Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length));
    }

    public string DecryptStringAes(string cipherText)
    {
        using Aes aes = CreateAes();
        byte[] bytes = Convert.FromBase64String(cipherText);
        return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length));
    }

    private Aes CreateAes()
    {
        if (_aesParams == null)
        {
            throw new InvalidOperationException("AES parameters have not been set");
        }
        Aes aes = Aes.Create();
        aes.Key = Convert.FromBase64String(_aesParams.Key);
        aes.IV = Convert.FromBase64String(_aesParams.IV);
        return aes;
    }
}
