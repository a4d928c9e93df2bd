using System;
using System.Linq;
using System.Text;
using System.Reflection;
using System.IO;
using System.Security.Cryptography;
namespace EvroLor.Common
{
    public class Cryptor
    {
        private String key;
        
        private String salt;

        private SymmetricAlgorithm algorithm;

        public Cryptor()
        {
            //get the key after SHA512 hashing the company name
            key    = HashSHA512(((AssemblyCompanyAttribute)Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(),typeof(AssemblyCompanyAttribute), false)).Company);
            //get the salt after hashing the trademark
            salt   = HashSHA512(((AssemblyTrademarkAttribute)Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(System.Reflection.AssemblyTrademarkAttribute), false)).Trademark);
            //initialize cryptographic service provider
            algorithm = new TripleDESCryptoServiceProvider();
        }
        
        public static String HashSHA512(String unhashedValue)
        {
            //initiate our crypto hasher manager
            SHA512Managed shaHasher = new SHA512Managed();
            //hash the input and put it in the array of bytes
            Byte[] resultingArray   = shaHasher.ComputeHash(Encoding.ASCII.GetBytes(unhashedValue));
            StringBuilder sb        = new StringBuilder();
            //convert byte array to hex formatting and print it to the string value
            foreach (byte b in resultingArray)
                sb.AppendFormat("{0:x2}", b);
            //return string
            return sb.ToString();
        }

        public static bool CertificateValidationCallBack(
        object sender,
        System.Security.Cryptography.X509Certificates.X509Certificate certificate,
        System.Security.Cryptography.X509Certificates.X509Chain chain,
        System.Net.Security.SslPolicyErrors sslPolicyErrors)
        {
            // If the certificate is a valid, signed certificate, return true.
            if (sslPolicyErrors == System.Net.Security.SslPolicyErrors.None)
            {
                return true;
            }

            // If there are errors in the certificate chain, look at each error to determine the cause.
            if ((sslPolicyErrors & System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors) != 0)
            {
                if (chain != null && chain.ChainStatus != null)
                {
                    foreach (System.Security.Cryptography.X509Certificates.X509ChainStatus status in chain.ChainStatus)
                    {
                        if ((certificate.Subject == certificate.Issuer) &&
                           (status.Status == System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.UntrustedRoot))
                        {
                            // Self-signed certificates with an untrusted root are valid. 
                            continue;
                        }
                        else
                        {
                            if (status.Status != System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.NoError)
                            {
                                // If there are any other errors in the certificate chain, the certificate is invalid,
                                // so the method returns false.
                                return false;
                            }
                        }
                    }
                }

                // When processing reaches this line, the only errors in the certificate chain are 
                // untrusted root errors for self-signed certificates, so return true unless the
                // certificate name does not match.
                return (sslPolicyErrors & System.Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch) == 0;
            }
            else
            {
                // In all other cases, return false.
                return false;
            }
        }
        public static bool FakeCertificateValidationCallBack(
        object sender,
        System.Security.Cryptography.X509Certificates.X509Certificate certificate,
        System.Security.Cryptography.X509Certificates.X509Chain chain,
        System.Net.Security.SslPolicyErrors sslPolicyErrors)
        {
            return CertificateValidationCallBack(sender, certificate, chain, sslPolicyErrors);
        }

        public String Encrypt(String value)
        {
            var result = String.Empty;
            //derive the bytes from the given key and salt
            var basicKey = new Rfc2898DeriveBytes(key, Encoding.Unicode.GetBytes(salt));
            //init key and salt bytes
            var keyBytes = basicKey.GetBytes(algorithm.KeySize >> 3);
            var saltBytes = basicKey.GetBytes(algorithm.BlockSize >> 3);
            //prepare transformation
            var transform = algorithm.CreateEncryptor(keyBytes, saltBytes);

            using (var stream = new MemoryStream())
            {
                using (var encrypt = new CryptoStream(stream, transform, CryptoStreamMode.Write))
                {
                    using (var writer = new StreamWriter(encrypt, Encoding.Unicode))
                    {
                        //write value
                        writer.Write(value);
                    }
                }
                result = Convert.ToBase64String(stream.ToArray());
            }

            return result;
        }

        public String Decrypt(String value)
        {
            if (value == string.Empty)
                return value;

            string result;

            try
            {
                //derive the bytes from the given key and salt
                var basicKey = new Rfc2898DeriveBytes(key, Encoding.Unicode.GetBytes(salt));
                //init key and salt bytes
                var keyBytes = basicKey.GetBytes(algorithm.KeySize >> 3);
                var saltBytes = basicKey.GetBytes(algorithm.BlockSize >> 3);
                //prepare transformation
                var transform = algorithm.CreateDecryptor(keyBytes, saltBytes);

                using (var stream = new MemoryStream(Convert.FromBase64String(value)))
                {
                    using (var decrypt = new CryptoStream(stream, transform, CryptoStreamMode.Read))
                    {
                        using (var reader = new StreamReader(decrypt, Encoding.Unicode))
                        {
                            result = reader.ReadToEnd();
                        }
                    }
                }
                return result;

            }
            catch (Exception)
            {
                return value;
            }
        }
    }
}
