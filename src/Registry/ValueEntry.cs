using System;
using System.Text;

namespace RenroNor.Registry
{
	/// <summary>A registry value: its name, its type and its data as the registry stores it.</summary>
	[Serializable]
	public class ValueEntry
	{
		private string name;
		private byte[] rawValue;
		private RegistryValueType type;

		public ValueEntry(string name, byte[] data, RegistryValueType type)
		{
			this.name = name;
			this.rawValue = data;
			this.type = type;
		}

		public string Name
		{
			get { return name; }
		}

		public byte[] RawValue
		{
			get { return rawValue; }
		}

		public RegistryValueType Type
		{
			get { return type; }
		}

		/// <summary>The data decoded for its type: a String for strings, an Int32 for a dword,
		/// a String array for a multi-string, and the raw bytes for any other type.</summary>
		public object Data
		{
			get
			{
				switch (type)
				{
					case RegistryValueType.String:
					case RegistryValueType.ExpandedString:
						return Encoding.Unicode.GetString(rawValue).Split('\0')[0];
					case RegistryValueType.Dword:
						return BitConverter.ToInt32(rawValue, 0);
					case RegistryValueType.MultiString:
						string[] strings = Encoding.Unicode.GetString(rawValue).Split('\0');
						int count = Array.FindIndex(strings, s => s.Length == 0);
						Array.Resize(ref strings, count < 0 ? strings.Length : count);
						return strings;
					default:
						return rawValue;
				}
			}
		}
	}
}
