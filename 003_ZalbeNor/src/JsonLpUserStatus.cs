// *****************************************************************************
// 
// FILE    : JsonLpUserStatus.cs
// 
// DESCRIPTION
//  This file encapsulate a Enum used by the AxBroker Gateway to express the
//  state of a login page user.
//
// *****************************************************************************

namespace ZalbeNor
{
  /// <summary>
  /// The Gateway API can provide a list of user signed on to a Gateway's
  /// Login Page. The status of that user is represented here.
  /// </summary>
  public enum JsonLpUserStatus
  {
    /// <summary>
    /// User is confirmed and active.
    /// </summary>
    CONFIRMED = 0,
    /// <summary>
    /// User successfully registered was yet to be confirmed.
    /// </summary>
    PENDING = 1,
    /// <summary>
    /// Confirmation took too long, user fell off.
    /// </summary>
    EXPIRED = 2
  }
}
