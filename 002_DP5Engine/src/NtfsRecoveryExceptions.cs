/*
 * Declares two plain exception types, NtfsRecoveryException and FileParametersException, that add
 * no members of their own. Each offers the usual message, message plus inner exception,
 * parameterless and protected serialisation constructors, all passing straight to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace DP5Engine
{
  [Serializable]
  public class NtfsRecoveryException : Exception
  {
    public NtfsRecoveryException(string message, Exception innerException) : base(message, innerException) { }

    public NtfsRecoveryException(string message) : base(message) { }

    public NtfsRecoveryException() : base() { }

    protected NtfsRecoveryException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  [Serializable]
  public class FileParametersException : Exception
  {
    public FileParametersException(string message, Exception innerException) : base(message, innerException) { }

    public FileParametersException(string message) : base(message) { }

    public FileParametersException() : base() { }

    protected FileParametersException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }
}
