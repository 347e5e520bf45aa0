// *****************************************************************************
// 
// FILE    : JsonComponent.cs
// 
// DESCRIPTION
//  This file provides a simple class holding the relevant data of an component
//  in the Gateway service as required by AxProtector.
//
// *****************************************************************************

namespace ZalbeNor.data
{
  /// <summary>
  /// Class, holding the relevant meta data of a license component retrieved from
  /// a Gatway server over the ZalbeNor.
  /// </summary>
  /// <remarks>
  /// Each component has an id that is unique on the machine the container was
  /// retrieved from. When running the license component in other sessions the id
  /// will be different. This is considered normal and, moreover an intended
  /// behaviour of the Component Container API.
  /// </remarks>
  public class JsonComponent
  {
    /// <summary>
    /// Local session-local, unqiue ID of the component.
    /// </summary>
    public uint Id { get; set; }
    /// <summary>
    /// Name of the component
    /// </summary>
    public string Name { get; set; }
    /// <summary>
    /// Unique component ID 
    /// </summary>
    /// <remarks>
    /// The component ID is what identifies a component regardless of the
    /// session it is running in.
    /// </remarks>
    public string ItemId { get; set; }
  }
}
