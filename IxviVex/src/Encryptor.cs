using System;
using System.Security.Cryptography;
using System.Text;

namespace IxviVex
{
    /// <summary>
    /// Encrypts text with the chosen algorithm under a key derived from a pass phrase; a new random
    /// IV is made for each instance and must be kept with the result (see EncDec).
    /// </summary>
    public class Encryptor
    {
        readonly SymmetricAlgorithm algorithm;

        public Encryptor(EncryptionAlgorithm algorithmId, string key)
        {
            algorithm = CreateAlgorithm(algorithmId, key);
            algorithm.GenerateIV();
        }

        public byte[] IV
        {
            get { return algorithm.IV; }
        }

        /// <summary>
        /// The UTF-8 bytes of the text, encrypted, as Base64.
        /// </summary>
        public string Encrypt(string text)
        {
            byte[] plain = Encoding.UTF8.GetBytes(text ?? string.Empty);
            using (ICryptoTransform transform = algorithm.CreateEncryptor())
                return Convert.ToBase64String(transform.TransformFinalBlock(plain, 0, plain.Length));
        }

        /// <summary>
        /// The algorithm with its key: the pass phrase's SHA-256 hash cut to the largest key size
        /// the algorithm takes (DES 8 bytes, the others 16).
        /// </summary>
        internal static SymmetricAlgorithm CreateAlgorithm(EncryptionAlgorithm algorithmId, string key)
        {
            SymmetricAlgorithm algorithm;
            switch (algorithmId)
            {
                case EncryptionAlgorithm.DES: algorithm = DES.Create(); break;
                case EncryptionAlgorithm.Rc2: algorithm = RC2.Create(); break;
                case EncryptionAlgorithm.Rijndael: algorithm = Rijndael.Create(); break;
                case EncryptionAlgorithm.TripleDes: algorithm = TripleDES.Create(); break;
                default: throw new CryptographicException("Unknown algorithm " + algorithmId);
            }
            byte[] hash;
            using (SHA256 sha = SHA256.Create())
                hash = sha.ComputeHash(Encoding.UTF8.GetBytes(key ?? string.Empty));
            byte[] keyBytes = new byte[algorithmId == EncryptionAlgorithm.DES ? 8 : 16];
            Array.Copy(hash, keyBytes, keyBytes.Length);
            algorithm.Key = keyBytes;
            return algorithm;
        }
    }

    /// <summary>
    /// Decrypts what Encryptor produced, given the IV it used.
    /// </summary>
    public class Decryptor
    {
        readonly EncryptionAlgorithm algorithmId;
        readonly byte[] iv;

        public Decryptor(EncryptionAlgorithm algorithmId, byte[] iv)
        {
            this.algorithmId = algorithmId;
            this.iv = iv;
        }

        /// <summary>
        /// The text from Base64 cipher text encrypted under the same pass phrase.
        /// </summary>
        public string Decrypt(string cipherText, string key)
        {
            byte[] cipher = Convert.FromBase64String(cipherText);
            using (SymmetricAlgorithm algorithm = Encryptor.CreateAlgorithm(algorithmId, key))
            {
                algorithm.IV = iv;
                using (ICryptoTransform transform = algorithm.CreateDecryptor())
                    return Encoding.UTF8.GetString(transform.TransformFinalBlock(cipher, 0, cipher.Length));
            }
        }
    }
}
