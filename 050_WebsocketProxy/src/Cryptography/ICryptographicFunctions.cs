/*
 * Declares salt, hash and random-byte generation, RSA parameters passed as strings, AES setup from
 * a message, and AES string encryption and decryption.
 */
namespace WebsocketProxy.Cryptography;

public interface ICryptographicFunctions
{
	byte[] GenerateSalt();
	byte[] Hash(byte[] data);
	byte[] GenerateRandomBytes(int length);
	string HandleRSAParameters(string rsaParameters);
	void SetAesParameters(string message);
	string GetRsaParameters();
	bool Ready { get; }
	string EncryptStringAes(string plainText);
	string DecryptStringAes(string cipherText);
}
