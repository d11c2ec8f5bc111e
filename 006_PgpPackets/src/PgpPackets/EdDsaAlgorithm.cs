/*
 * Validates and stores an EdDSA variant number, accepting only 3, 4, 5 and 6 and throwing
 * PgpException 280 for anything else.
 */
using System.Security.Cryptography;
namespace PgpPackets
{
    sealed class EdDsaAlgorithm
    {
        int algorithm = 0;
        public EdDsaAlgorithm(int algorithmId)
        {
            if (algorithmId != 3 && algorithmId != 4 && algorithmId != 5 && algorithmId != 6)
            {
                throw new PgpException(280, "Invalid EdDSA algorithm.");
            }
            this.algorithm = algorithmId;
        }
        public int GetAlgorithm()
        {
            return algorithm;
        }
    }
}
