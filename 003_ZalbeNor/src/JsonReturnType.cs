// *****************************************************************************
// 
// FILE    : JsonReturnType.cs
// 
// DESCRIPTION
//  This file contains a Enum which is used by the ZalbeNor API to
//  describe errors.
//
// *****************************************************************************

namespace ZalbeNor
{
  /// <summary>
  /// Type of exception defined by the API to identify the respective
  /// error cause and type.
  /// </summary>
  public enum JsonReturnType
  {
    /// <summary>
    /// JSON reply denotes o.k.
    /// </summary>
    Ok = 0,
    /// <summary>
    /// The server did not like the client CmGatewayAPI or ZalbeNor version
    /// </summary>
    ClientError = 1,
    /// <summary>
    /// Values are fixed integers that may be compared against numeric codes, so existing numbers
    /// must not be renumbered; new members belong after UnknownError.
    /// </summary>
    TemporarilyUnreachable = 2,
    ServerError = 3,
    ServerNotFound = 4,
    ServerFormatError = 5,
    UnknownError = 6
  }
}
