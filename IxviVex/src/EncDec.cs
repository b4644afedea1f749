/*
 * Converts text to RC2 ciphertext prefixed by its IV, and back. encodeString writes the Base64 of
 * the encryptor's IV followed by the encrypted text. decodeString splits off the 12-character IV
 * prefix and passes those IV bytes and the remaining text to a Decryptor. Both sides must use the
 * same PrivateKey.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;



namespace IxviVex
{
    public class EncDec
    {

        public static string decodeString(string inText, string PrivateKey)
        {
            EncryptionAlgorithm encryptionAlgorithm;
            string inputString = String.Empty;
            string outputString;

            if (string.IsNullOrEmpty(inText)) return inText;
            // Text of 12 characters or fewer cannot hold the IV prefix plus any ciphertext, so it
            // is returned unchanged.
            if (inText.Length < 13) return inText;

            encryptionAlgorithm = EncryptionAlgorithm.Rc2;

            // The first 12 characters are the Base64 IV written by encodeString, and the rest is
            // the ciphertext.
            inputString = inText.Substring(0, 12);
            string restOf = inText.Substring(12);

            // There is no try block, so failures from Base64 decoding or the Decryptor reach the
            // caller.
            byte[] inputBytes = System.Convert.FromBase64String(inputString);

            var deenc = new Decryptor(encryptionAlgorithm, inputBytes);
            // Trim also strips any leading or trailing spaces that were in the original plaintext.
            outputString = deenc.Decrypt(restOf, PrivateKey).Trim();

            return outputString;

        }

        public static string encodeString(string inText, string PrivateKey)
        {

            string outputString;
            string finalResult;
            EncryptionAlgorithm encryptionAlgorithm = EncryptionAlgorithm.Rc2;

            try
            {


                var enc = new Encryptor(encryptionAlgorithm, PrivateKey);
                outputString = enc.Encrypt(inText);

                finalResult = string.Format("{0}{1}", Convert.ToBase64String(enc.IV), outputString).Trim();
            }
            catch (Exception ex)
            {
                // The error box appears only in an interactive session; in every case the caller
                // gets an empty string instead of an exception.
                if (System.Environment.UserInteractive)
                    System.Windows.Forms.MessageBox.Show(ex.Message, "MD-15 [dec/enc]", MessageBoxButtons.OK, MessageBoxIcon.Error);
                finalResult = string.Empty;
            }

            return finalResult;
        }



    }
}
