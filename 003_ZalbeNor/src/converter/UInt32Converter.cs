// *****************************************************************************
// 
// FILE    : UInt32Converter.cs
// 
// DESCRIPTION
//  This file provides a Json Converter to translate and serialize the (C) UInt32
//  datatype used in various data classes.
//
// *****************************************************************************

using System;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace ZalbeNor.converter
{
  /// <summary>
  /// UInt32 Json converter which supports error-free handling of UInt32 values
  /// with different representation of the values in a Json data string.
  /// </summary>
  public class UInt32Converter : JsonConverter<UInt32>
  {
    /// <summary>
    /// Json reader with UInt32 handling
    /// </summary>
    /// <param name="reader">Json string walker</param>
    /// <param name="typeToConvert">data type, we auto convert here, unused</param>
    /// <param name="options">Extra settings for the converter</param>
    public override UInt32 Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
      // Reading as text first lets quoted decimal and "0x"-prefixed hex arrive in the same field
      // as plain numbers; any failure falls back to numeric reading.
      try
      {
        string? value = reader.GetString();
        // A JSON null token reads as a null string, which maps to 0 instead of throwing.
        if (value == null)
          return 0;
        // Only a lowercase "0x" prefix selects hex, e.g. "0x1F" gives 31; "0X1F" goes to decimal
        // parsing, fails, and then fails again in the numeric fallback.
        return value.StartsWith("0x") ? Convert.ToUInt32(value, 16) : Convert.ToUInt32(value);
      }
      catch
      {
        // Reached when the token is a number or the text does not parse; non-numeric tokens or
        // values outside 0..4294967295 throw here.
        return reader.GetUInt32();
      }
    }

    /// <summary>
    /// UInt32 writer to serialize into a Json string.
    /// </summary>
    /// <param name="writer">Jason string writer.</param>
    /// <param name="value">value to write</param>
    /// <param name="options">options for the seriality.</param>
    public override void Write(Utf8JsonWriter writer, UInt32 value, JsonSerializerOptions options)
    {
      // Always writes decimal text, so hex input does not round-trip in its original form.
      writer.WriteStringValue(value.ToString());
    }
  }
}
