using System;
using System.Runtime.Serialization;

namespace DP5Engine
{
  /// <summary>
  /// Exception thrown when an error occurs when attempting to retrieve an
  /// registry key.
  /// </summary>
  [Serializable]
  public class AppConfigRegKeyException : Exception
  {
    public AppConfigRegKeyException(string message, Exception innerException) : base(message, innerException) { }

    public AppConfigRegKeyException(string message) : base(message) { }

    public AppConfigRegKeyException() : base() { }

    protected AppConfigRegKeyException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when attempting to retrieve an
  /// registry value.
  /// </summary>
  [Serializable]
  public class AppConfigRegValueException : Exception
  {
    public AppConfigRegValueException(string message, Exception innerException) : base(message, innerException) { }

    public AppConfigRegValueException(string message) : base(message) { }

    public AppConfigRegValueException() : base() { }

    protected AppConfigRegValueException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using COM.
  /// </summary>
  [Serializable]
  public class AppConfigComException : Exception
  {
    public AppConfigComException(string message, Exception innerException) : base(message, innerException) { }

    public AppConfigComException(string message) : base(message) { }

    public AppConfigComException() : base() { }

    protected AppConfigComException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using WMI.
  /// </summary>
  [Serializable]
  public class AppConfigWBException : Exception
  {
    public AppConfigWBException(string message, Exception innerException) : base(message, innerException) { }

    public AppConfigWBException(string message) : base(message) { }

    public AppConfigWBException() : base() { }

    protected AppConfigWBException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using the low-level Windows API.
  /// </summary>
  [Serializable]
  public class AppConfigC2Exception : Exception
  {
    public AppConfigC2Exception(string message, Exception innerException) : base(message, innerException) { }

    public AppConfigC2Exception(string message) : base(message) { }

    public AppConfigC2Exception() : base() { }

    protected AppConfigC2Exception(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when the C2 proxy code encounters a problem whilst
  /// searching for attached drives.
  /// </summary>
  [Serializable]
  public class AppConfigC2ProxyException : Exception
  {
    public AppConfigC2ProxyException(string message, Exception innerException) : base(message, innerException) { }

    public AppConfigC2ProxyException(string message) : base(message) { }

    public AppConfigC2ProxyException() : base() { }

    protected AppConfigC2ProxyException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using the BIOS.
  /// </summary>
  [Serializable]
  public class AppConfigBiosException : Exception
  {
    public AppConfigBiosException(string message, Exception innerException) : base(message, innerException) { }

    public AppConfigBiosException(string message) : base(message) { }

    public AppConfigBiosException() : base() { }

    protected AppConfigBiosException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using directly attached hard drive queries.
  /// </summary>
  [Serializable]
  public class AppConfigHDQueryException : Exception
  {
    public AppConfigHDQueryException(string message, Exception innerException) : base(message, innerException) { }

    public AppConfigHDQueryException(string message) : base(message) { }

    public AppConfigHDQueryException() : base() { }

    protected AppConfigHDQueryException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }
}
