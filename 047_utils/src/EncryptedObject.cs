/*
 * Holds one byte array in a public field; [Serializable] lets binary serialization carry it.
 */
using System;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;

namespace utils
{
    [Serializable]
    public class EncryptedObject
    {
        public byte[] EncryptedObj;

        public EncryptedObject(byte[] encObj)
        {
            EncryptedObj = encObj;
        }
    }
}
