/*
 * Signals a connection string that could not be decrypted. DecryptConnectionString throws it both
 * when the decrypted content fails its check and, with the original error as inner exception, for
 * any other failure.
 */
using System;
using System.Runtime.Serialization;

namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
    [Serializable]
    public class ObfuscatedConnectionStringException : Exception
    {
        public ObfuscatedConnectionStringException() { }

        public ObfuscatedConnectionStringException(string message)
            : base(message) { }

        public ObfuscatedConnectionStringException(string message, Exception inner)
            : base(message, inner) { }

        /// <summary>
        /// Lets the exception be rebuilt during deserialization, as the Serializable attribute
        /// requires.
        /// </summary>
        protected ObfuscatedConnectionStringException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }
}
