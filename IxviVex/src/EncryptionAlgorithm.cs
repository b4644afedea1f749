/*
 * Lists four symmetric cipher names, with DES as zero and the others following by one.
 */
using System.Security;

namespace IxviVex
{
    public enum EncryptionAlgorithm
    {
        DES = 0,
        Rc2,
        Rijndael,
        TripleDes,
    }
}
