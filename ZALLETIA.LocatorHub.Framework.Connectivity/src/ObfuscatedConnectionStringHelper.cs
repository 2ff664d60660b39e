using System;
using System.IO;
using System.Text;
using System.Security.Cryptography;

namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
    public static class ObfuscatedConnectionStringHelper 
    {

        private const string magicNumber = "01296745673";
        private const string IV = "28668301B60E43D8";
        private const string SALT = "{EDD866FF-B569-4647-8C61-9100A7029784}";


        public static string EncryptConnectionString(string connectionString, ObfuscateLevel option)
        {

            string retVal = connectionString;

            //split connection string, so that we  know the server type and credentails
            string[] conSplit = connectionString.Split(new char[] { ':' }, 2);

            string keyword = GetKeyword(option);

            //encrypy only the connection details
            string encyrpConSplit = Encrypt(string.Format("{0}{1}{0}", magicNumber, conSplit[1]), keyword);

            //put the encrypted string back together and return it.
            retVal = string.Format("{0}:Obfuscate.{1}:{2}", conSplit[0],option, encyrpConSplit);

            return retVal;
        }

        private static string GetKeyword(ObfuscateLevel option)
        {
            //Default Keyword
            string keyWord = "LOCATORHUB";

            switch (option)
            {
                case ObfuscateLevel.User:
                    //Create the Keyword from the Users Login Name and LOCATORHUB
                    keyWord = string.Format("{0}{1}", Environment.UserName, keyWord);
                    break;
                case ObfuscateLevel.Machine:
                    //Create the Keyword from the Machine Name and LOCATORHUB
                    keyWord = string.Format("{0}{1}", Environment.MachineName, keyWord);
                    break;
                default:
                    //Default Keyword
                    break;
               
            }
            return keyWord;
        }

        public static string DecryptConnectionString(string encryptedConnectionString)
        {

            string retVal = null;

            try
            {
                ObfuscateLevel loadOption = GetObfuscateOption(encryptedConnectionString);

                //Split the connectionstring so we know the server type
                string[] conSplit = encryptedConnectionString.Split(new char[] { ':' }, 3);

                //Get the keyword to decrypt the connection string
                string keyWord = GetKeyword(loadOption);
 
                string decryptedConnectionString = Decrypt(conSplit[2], keyWord);

                if (decryptedConnectionString.StartsWith(magicNumber) && decryptedConnectionString.EndsWith(magicNumber))
                {

                    //success
                    decryptedConnectionString = decryptedConnectionString.Replace(magicNumber, "");
                    retVal = string.Format("{0}:{1}", conSplit[0], decryptedConnectionString);
                }
                else
                {
                    throw new ObfuscatedConnectionStringException("Unable to decrypt connection string");
                }
            }
            catch (Exception ex)
            {
                if (ex is ObfuscatedConnectionStringException)
                {
                    throw ex;
                }
                else
                {
                    throw new ObfuscatedConnectionStringException("Unable to decrypt connection string", ex);
                }
            }


            return retVal;
        }

        internal static ObfuscateLevel GetObfuscateOption(string encryptedConnectionString)
        {
            //No hard coded username and passwords, no encrypted connection strings..
            ObfuscateLevel retVal = ObfuscateLevel.None;

            try
            {
                //Split the connectionstring so we know the server type
                string[] conSplit = encryptedConnectionString.Split(new char[] { ':' }, 3);

                //Get the obfusication section and remove the xml name identifier
                string opt = conSplit[1].Replace("Obfuscate.", "").Replace("Global", "Basic");
    
                retVal = (ObfuscateLevel) Enum.Parse(typeof(ObfuscateLevel), opt);

            }
            catch (Exception)
            {
                //Swallow Error
            }
            return retVal;
        }

        public static bool IsEncrypted(string connectionString)
        {
            //Assume not encrypted        
            bool retVal = false;

            if ((connectionString != null) && (connectionString.Contains(":Obfuscate.")))
            {
                retVal = true;
            }

            return retVal;
        }


        internal static string Encrypt(string connectionString, string key)
        {
            string retVal = null;

            byte[] utf8 = Encoding.ASCII.GetBytes(IV);
            byte[] salt = Encoding.ASCII.GetBytes(SALT);
            PasswordDeriveBytes passdb = new PasswordDeriveBytes(key, salt, "MD5", 2);

            //Derive a 256-bit key from the passphrase
            byte[] passkey = passdb.GetBytes(32);

            byte[] encryptedToken = EncryptTokenToBytes(connectionString, passkey,utf8);

            retVal = Convert.ToBase64String(encryptedToken);
            return retVal;
        }

        internal static string Decrypt(string encyptedConnection, string key)
        {

            string retVal = null;

            byte[] utf8 = Encoding.ASCII.GetBytes(IV);
            byte[] salt = Encoding.ASCII.GetBytes(SALT);
            PasswordDeriveBytes passdb = new PasswordDeriveBytes(key, salt, "MD5", 2);

            //Derive a 256-bit key from the passphrase
            byte[] passkey = passdb.GetBytes(32);


            byte[] encryptedToken = Convert.FromBase64String(encyptedConnection);

            retVal = DecryptTokenFromBytes(encryptedToken, passkey, utf8);

            return retVal;
        }
        private static byte[] EncryptTokenToBytes(string token, byte[] Key, byte[] IV)
        {
            // Check arguments.
            if ((token == null || token.Length <= 0))
            {
                throw new ArgumentNullException("token");
            }
            if ((Key == null || Key.Length <= 0))
            {
                throw new ArgumentNullException("Key");
            }
            if ((IV == null || IV.Length <= 0))
            {
                throw new ArgumentNullException("IV");
            }

            // Declare the stream used to encrypt to an in memory byte array.
            MemoryStream msEncrypt = null;

            // Declare the RijndaelManaged object used to encrypt the data.
            RijndaelManaged aesAlg = null;

            try
            {

                aesAlg = new RijndaelManaged();

                //May Error if Rijndael doesn't support key size
                aesAlg.Key = Key;
                aesAlg.IV = IV;
                aesAlg.Mode = CipherMode.CBC;

                // Create an encryptor to perform the stream transform.
                ICryptoTransform encryptor = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV);

                // Create the streams used for encryption.
                msEncrypt = new MemoryStream();
                using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
                {
                    using (StreamWriter swEncrypt = new StreamWriter(csEncrypt))
                    {
                        //Write all data to the stream.
                        swEncrypt.Write(token);
                    }
                }
            }
            finally
            {
                // Clear the RijndaelManaged object.
                if (aesAlg != null)
                {
                    aesAlg.Clear();
                }
            }

            // Return the encrypted bytes from the memory stream.
            return msEncrypt.ToArray();
        }


        private static string DecryptTokenFromBytes(byte[] token, byte[] Key, byte[] IV)
        {
            // Check arguments.
            if ((token == null || token.Length <= 0))
            {
                throw new ArgumentNullException("cipherText");
            }
            if ((Key == null || Key.Length <= 0))
            {
                throw new ArgumentNullException("Key");
            }
            if ((IV == null || IV.Length <= 0))
            {
                throw new ArgumentNullException("IV");
            }

            // Declare the RijndaelManaged object used to decrypt the data.
            RijndaelManaged aesAlg = null;

            // Declare the string used to hold the decrypted text.
            string token2 = null;

            try
            {
                aesAlg = new RijndaelManaged();
                aesAlg.Key = Key;
                aesAlg.IV = IV;

                // Create a decrytor to perform the stream transform.
                ICryptoTransform decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV);

                // Create the streams used for decryption.
                using (MemoryStream msDecrypt = new MemoryStream(token))
                {
                    using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
                    {
                        using (StreamReader srDecrypt = new StreamReader(csDecrypt))
                        {
                            // Read the decrypted bytes from the decrypting stream and place them in a string.
                            token2 = srDecrypt.ReadToEnd();
                        }
                    }
                }
            }
            finally
            {
                // Clear the RijndaelManaged object.
                if (aesAlg != null)
                {
                    aesAlg.Clear();
                }
            }
            return token2;
        }


        public static bool CanDecrypt(string encryptedConnectionString)
        {
            bool retVal = false;  

            try
            {
                ObfuscateLevel loadOption = GetObfuscateOption(encryptedConnectionString);

                //Split the connectionstring so we know the server type
                string[] conSplit = encryptedConnectionString.Split(new char[] { ':' }, 3);

                 //Get the keyword to decrypt the connection string
                string keyWord = GetKeyword(loadOption);

                string decryptedConnectionString = Decrypt(conSplit[2], keyWord);

                if (decryptedConnectionString.StartsWith(magicNumber) && decryptedConnectionString.EndsWith(magicNumber))
                {
                    //success
                    retVal = true;
                }
            }
            catch (Exception)
            {
                //Swallow Error
            }


            return retVal;
        }

    }
}
