using System;
using System.Text;
using System.Xml;

namespace RenroNor.Registry
{
	/// <summary>Writes one registry value as a line of a .reg file or as an XML element.</summary>
	internal static class RegistryExporter
	{
		/// <summary>Appends the .reg line of a value: "name"="text", dword:, hex: or hex(7):.</summary>
		internal static void ToText(string name, object data, ref StringBuilder text)
		{
			text.Append(string.IsNullOrEmpty(name) ? "@" : Quote(name)).Append('=');
			if (data is string)
			{
				text.Append(Quote((string)data));
			}
			else if (data is int)
			{
				text.Append("dword:").Append(((int)data).ToString("x8"));
			}
			else if (data is string[])
			{
				text.Append("hex(7):").Append(Hex(Encoding.Unicode.GetBytes(string.Join("\0", (string[])data) + "\0\0")));
			}
			else
			{
				text.Append("hex:").Append(Hex((byte[])data));
			}
		}

		/// <summary>Appends the .reg line of a value in the notation of its type: as above for
		/// strings, dwords and binary data, hex(type): for every other type.</summary>
		internal static void ToText(string name, ValueEntry value, ref StringBuilder text)
		{
			switch (value.Type)
			{
				case RegistryValueType.String:
				case RegistryValueType.Dword:
				case RegistryValueType.Binary:
					ToText(name, value.Data, ref text);
					break;
				default:
					text.Append(string.IsNullOrEmpty(name) ? "@" : Quote(name)).Append("=hex(").Append(((int)value.Type).ToString("x")).Append("):").Append(Hex(value.RawValue));
					break;
			}
		}

		/// <summary>Writes a value element with its name, its kind and its data.</summary>
		internal static void ToXml(string name, object data, ref XmlTextWriter writer)
		{
			writer.WriteStartElement("value");
			writer.WriteAttributeString("name", name);
			if (data is string[])
			{
				writer.WriteAttributeString("type", "multi");
				foreach (string item in (string[])data)
				{
					writer.WriteElementString("string", item);
				}
			}
			else
			{
				writer.WriteAttributeString("type", data is string ? "string" : data is int ? "dword" : "binary");
				writer.WriteString(data is byte[] ? Hex((byte[])data) : data.ToString());
			}
			writer.WriteEndElement();
		}

		private static string Quote(string text)
		{
			return "\"" + text.Replace(@"\", @"\\").Replace("\"", "\\\"") + "\"";
		}

		private static string Hex(byte[] bytes)
		{
			return BitConverter.ToString(bytes).Replace('-', ',').ToLowerInvariant();
		}
	}
}
