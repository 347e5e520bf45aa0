// *****************************************************************************
// 
// FILE    : JsonLpTicket.cs
// 
// DESCRIPTION
//  This file contains a Class that holds all relevant data of a login page
//  ticket as retrieved from the Gatrway over the CmGatewayAPI (and REST).
//
// *****************************************************************************

namespace ZalbeNor.data
{
  /// <summary>
  /// Class, contains the relevant data of a login page ticket retrieved from
  /// the Gateway.
  /// </summary>
  public class JsonLpTicket
  {
    /// <summary>
    /// Ticket description
    /// </summary>
    public string Description { get; set; }
    /// <summary>
    /// If the ticket is for an administrator only.
    /// </summary>
    public bool AdminOnly { get; set; }
    /// <summary>
    /// Id of the userGroup of the user authenticated with this ticket.
    /// </summary>
    public long GroupId { get; set; }
    /// <summary>
    /// The ticket's id, e.g. the creadential of the user allowed to 
    /// authenticate against the Gateway with this ticket.
    /// </summary>
    public string Ticket { get; set; }
    /// <summary>
    /// The tickete's specific 'data', e.g. the machine id for which this
    /// ticket was issued to.
    /// </summary>
    public string TicketData { get; set; }
    /// <summary>
    /// The user ID of the user allowed to use this ticket.
    /// </summary>
    public long UserId { get; set; }
  }
}
