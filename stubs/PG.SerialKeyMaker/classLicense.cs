// Stand-in for PG.SerialKeyMaker's classLicense (the licence-key validator), which can't be had.
// It knows no key scheme, so it accepts no key: every key, null included, comes back not valid.
using System;
using System.Security.Cryptography;
using System.Text;

namespace PG.SerialKeyMaker.Utility.API
{
    public class classLicense
    {
        public classLicense(string privateKey, string publicKey)
        {
        }

        /// <summary>A five-digit code computed from this machine's name and processor count.</summary>
        public int LocalMachineCode
        {
            get
            {
                using (MD5 md5 = MD5.Create())
                {
                    byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName + "|" + Environment.ProcessorCount));
                    return (int)(BitConverter.ToUInt32(hash, 0) % 100000);
                }
            }
        }

        public ValidatedKey ValidateKey(string key, int machineCode)
        {
            return new ValidatedKey();
        }
    }

    /// <summary>The result of ValidateKey; the stand-in's keys are never valid.</summary>
    public class ValidatedKey
    {
        public bool IsCurrentlyValid { get; }
        public bool Expires { get; }
    }
}
