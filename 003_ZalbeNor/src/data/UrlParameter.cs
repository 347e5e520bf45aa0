// *****************************************************************************
// 
// FILE    : UrlParameter.cs
// 
// DESCRIPTION
//  This file provides a simple Class, holding a name/value pair which is used
//  a CmGatewayAPI (ZalbeNor) URL parameter.
//
// *****************************************************************************

namespace ZalbeNor.data
{
  /// <summary>
  /// Class, holding a name/value pair which is used a CmGatewayAPI (ZalbeNor) URL
  /// parameter.
  /// </summary>
  public class UrlParameter
  {
    /// <summary>
    /// Name of the URL parameter, e.g. ServerId
    /// </summary>
    public string name;
    /// <summary>
    /// Value of the URL parameter, e.g. the serverId of the respective server
    /// the API call is directed at.
    /// </summary>
    public string value;
  }
}
