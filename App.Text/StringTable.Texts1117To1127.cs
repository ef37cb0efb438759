/*
 * Returns text entries 1117 to 1127 through the shared StringCache array and DecodeString helper.
 * Each getter reads the cache slot matching its own number and calls DecodeString only when that
 * slot holds null.
 */
namespace App.Text
{
	internal partial class StringTable
	{
		public static string GetText1117()
		{
			// An empty string in the slot still counts as present, so it is returned without
			// decoding. DecodeString gets the entry number followed by two numbers.
			string result = StringCache[1117] ?? DecodeString(1117, 24475, 30);
			return result;
		}

		public static string GetText1118()
		{
			// The second argument continues where the previous call ends: 24475 + 30 = 24505.
			string result = StringCache[1118] ?? DecodeString(1118, 24505, 31);
			return result;
		}

		public static string GetText1119()
		{
			string result = StringCache[1119] ?? DecodeString(1119, 24536, 28);
			return result;
		}

		public static string GetText1120()
		{
			string result = StringCache[1120] ?? DecodeString(1120, 24564, 28);
			return result;
		}

		public static string GetText1121()
		{
			string result = StringCache[1121] ?? DecodeString(1121, 24592, 22);
			return result;
		}

		public static string GetText1122()
		{
			string result = StringCache[1122] ?? DecodeString(1122, 24614, 27);
			return result;
		}

		public static string GetText1123()
		{
			string result = StringCache[1123] ?? DecodeString(1123, 24641, 27);
			return result;
		}

		public static string GetText1124()
		{
			string result = StringCache[1124] ?? DecodeString(1124, 24668, 29);
			return result;
		}

		public static string GetText1125()
		{
			string result = StringCache[1125] ?? DecodeString(1125, 24697, 27);
			return result;
		}

		public static string GetText1126()
		{
			string result = StringCache[1126] ?? DecodeString(1126, 24724, 28);
			return result;
		}

		public static string GetText1127()
		{
			// Following that chain, this range ends at 24752 + 24 = 24776.
			string result = StringCache[1127] ?? DecodeString(1127, 24752, 24);
			return result;
		}
	}
}
