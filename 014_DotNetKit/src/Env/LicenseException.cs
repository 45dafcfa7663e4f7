/*
 * An exception type for license errors, with the four usual constructors, one of them for
 * serialization.
 */
using System;
using System.Runtime.Serialization;

namespace DotNetKit.Env
{
    public class LicenseException : Exception
    {
        public LicenseException()
        {
        }

        public LicenseException(string message) : base(message)
        {
        }

        public LicenseException(string message, Exception innerException) : base(message, innerException)
        {
        }

        protected LicenseException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
