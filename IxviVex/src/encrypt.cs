/*
 * Holds instance versions of the RC2 encode and decode helpers, built on the same Encryptor and
 * Decryptor types. On decode the input is read as a 12-character Base64 IV prefix followed by
 * ciphertext. Each method catches any exception, shows it in a message box when the process is
 * interactive, and returns an empty string. NoInlining stops the JIT from inlining either method
 * into its callers.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace IxviVex {
    public class Encrypt {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string Encode_String(string text, String PrivateKey) {
            string inputString, result;
            EncryptionAlgorithm encryptionAlgorithm = EncryptionAlgorithm.Rc2;
            try
            {
                Encryptor enc = new Encryptor(encryptionAlgorithm, PrivateKey);
                inputString = enc.Encrypt(text);
                result = string.Format("", Convert.ToBase64String(enc.IV), inputString);
            }
            catch (Exception ex)
            {
                // Services and other non-interactive processes get no message, only the empty
                // result.
                if (System.Environment.UserInteractive)
                    MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error);
                result = string.Empty;
            }
            return result;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string Decode_String(string text, String PrivateKey) {
            string result;
            EncryptionAlgorithm encryptionAlgorithm;
            string inputString = String.Empty;
            byte[] inputBytes;

            // Unlike EncDec.decodeString there is no null check, so text must not be null.
            // Anything of 12 characters or fewer is returned unchanged.
            if (text.Length < 13) return text;

            encryptionAlgorithm = EncryptionAlgorithm.Rc2;
            try
            {
                // Splits the Base64 IV prefix from the ciphertext. Unlike EncDec.decodeString, the
                // decrypted result is not trimmed.
                inputString = text.Substring(0, 12);
                string restOf = text.Substring(12);
                inputBytes = System.Convert.FromBase64String(inputString);
                Decryptor deenc = new Decryptor(encryptionAlgorithm, inputBytes);
                result = deenc.Decrypt(restOf, PrivateKey);
            }
            catch (Exception ex)
            {
                // Any failure in Base64 decoding or decrypting ends here with an empty string, so
                // callers cannot tell it from an empty plaintext.
                if (System.Environment.UserInteractive)
                    MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error);
                result = string.Empty;
            }
            return result;
        }
    }
}
