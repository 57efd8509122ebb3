/*
 * Declares SecureEraseException, a plain Exception subtype whose four usual constructors pass
 * their arguments straight to the base class.
 */
using System;
using System.Runtime.Serialization;

namespace DP5Engine
{
  [Serializable]
  public class SecureEraseException : Exception
  {
    public SecureEraseException(string message, Exception innerException) : base(message, innerException) { }

    public SecureEraseException(string message) : base(message) { }

    public SecureEraseException() : base() { }

    protected SecureEraseException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }
}
