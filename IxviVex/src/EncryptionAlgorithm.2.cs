/*
 * Names four symmetric cipher choices, with fixed integer values zero through three.
 */
namespace IxviVex
{
    public enum EncryptionAlgorithm
    {
        DES = 0,
        Rc2 = 1,
        Rijndael = 2,
        TripleDes = 3
    }
}
