/*
 * Returns fixed pieces of text by index from one shared UTF-8 byte buffer, decoding each piece
 * only on its first request and keeping the result for later calls. EncodedData holds the raw
 * bytes, and StringCache holds one slot per index that stays null until that index is decoded.
 * Each GetTextN method passes its own index, byte offset and byte length to DecodeString, which
 * decodes that range, stores the string in the slot and returns it. Both arrays must be assigned
 * before any getter runs: the buffer must reach at least byte 7222 and the cache must have at
 * least 375 slots for GetText374 to succeed.
 */
using System.Runtime.InteropServices;
using System.Text;
namespace App.Text
{
	[StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
	internal partial class StringTable
	{
		/// <summary>
		/// Getters address this buffer only by hard-coded byte offset and byte count, so its
		/// contents and those numbers must change together. If it is null when a slot is still
		/// empty, Encoding.GetString throws ArgumentNullException and nothing is cached. Its length
		/// must cover the highest end used here: GetText374 reads 11 bytes from offset 7211, so the
		/// buffer needs 7211 + 11 = 7222 bytes.
		/// </summary>
		internal static byte[] EncodedData;

		/// <summary>
		/// A null slot means that index has not been decoded yet, which is the only signal the
		/// getters test before decoding. The array needs at least 375 slots, indices 0 to 374, or
		/// the read in a high-numbered getter throws IndexOutOfRangeException. If the array itself
		/// is null, the first getter throws NullReferenceException before any decoding. Putting
		/// null back into a slot, or assigning a new array, makes the next call for that index
		/// decode again.
		/// </summary>
		internal static string[] StringCache;

		/// <summary>
		/// Runs only after a getter has found a null slot, so it performs no cache check of its
		/// own. The three arguments are independent of each other: the slot to fill is chosen by
		/// index alone, and the bytes read are chosen by offset and length alone.
		/// </summary>
		private static string DecodeString(int index, int offset, int length)
		{
			// The length counts bytes, not characters. A range that holds multi-byte UTF-8
			// sequences gives a shorter string, and a range that cuts a sequence in half decodes
			// the partial bytes to the replacement character under Encoding.UTF8's default
			// fallback. If offset plus length runs past the end of the buffer, GetString throws
			// ArgumentOutOfRangeException before the store below, so the slot stays null and the
			// next call tries again.
			string text = Encoding.UTF8.GetString(EncodedData, offset, length);
			// This store makes later calls cheap: afterwards the getter's ?? test finds a non-null
			// slot and returns this same string object without decoding. Without it, every call
			// would decode again. If two threads miss on the same slot together, both decode, and
			// both write equal strings; the later write is the one that stays.
			StringCache[index] = text;
			return text;
		}

		/// <summary>
		/// Index 0 covers the first 15 bytes of the buffer, bytes 0 to 14.
		/// </summary>
		public static string GetText0()
		{
			// The ?? operator returns the cached string when slot 0 is non-null and calls
			// DecodeString only otherwise. Every getter below repeats this pattern with its own
			// index, offset and byte length.
			return StringCache[0] ?? StringTable.DecodeString(0, 0, 15);
		}

		public static string GetText1()
		{
			// Offset 15 is index 0's offset plus its length, 0 + 15, so this range covers bytes 15
			// to 18 and index 2 starts at byte 19. Changing one range's length therefore shifts
			// the start of every range after it, and those offsets would have to be updated
			// together with the buffer.
			return StringCache[1] ?? StringTable.DecodeString(1, 15, 4);
		}

		public static string GetText2()
		{
			// The index literal appears twice, once in the cache read and once in the DecodeString
			// call. A copied getter that updates only one of the two would read one slot and fill
			// another, so it would decode on every call.
			return StringCache[2] ?? StringTable.DecodeString(2, 19, 4);
		}

		public static string GetText3()
		{
			// This 40-byte range gives at most 40 characters, and fewer if some bytes belong to
			// multi-byte sequences. It covers bytes 23 to 62, which is why index 4 starts at 63.
			return StringCache[3] ?? StringTable.DecodeString(3, 23, 40);
		}

		public static string GetText4()
		{
			return StringCache[4] ?? StringTable.DecodeString(4, 63, 19);
		}

		public static string GetText5()
		{
			// Decoding is per index: this call fills only slot 5 and leaves every other slot
			// untouched. The first call for an index costs time in proportion to its byte length,
			// and later calls cost one array read.
			return StringCache[5] ?? StringTable.DecodeString(5, 82, 17);
		}

		public static string GetText6()
		{
			return StringCache[6] ?? StringTable.DecodeString(6, 99, 11);
		}

		public static string GetText7()
		{
			return StringCache[7] ?? StringTable.DecodeString(7, 110, 9);
		}

		public static string GetText8()
		{
			return StringCache[8] ?? StringTable.DecodeString(8, 119, 12);
		}

		public static string GetText9()
		{
			return StringCache[9] ?? StringTable.DecodeString(9, 131, 8);
		}

		public static string GetText10()
		{
			return StringCache[10] ?? StringTable.DecodeString(10, 139, 10);
		}

		public static string GetText11()
		{
			return StringCache[11] ?? StringTable.DecodeString(11, 149, 16);
		}

		public static string GetText12()
		{
			// The range covers bytes 165 to 219; index 13's offset, 220, equals 165 + 55.
			return StringCache[12] ?? StringTable.DecodeString(12, 165, 55);
		}

		public static string GetText13()
		{
			return StringCache[13] ?? StringTable.DecodeString(13, 220, 10);
		}

		public static string GetText14()
		{
			return StringCache[14] ?? StringTable.DecodeString(14, 230, 18);
		}

		public static string GetText15()
		{
			return StringCache[15] ?? StringTable.DecodeString(15, 248, 12);
		}

		public static string GetText16()
		{
			return StringCache[16] ?? StringTable.DecodeString(16, 260, 9);
		}

		public static string GetText17()
		{
			return StringCache[17] ?? StringTable.DecodeString(17, 269, 13);
		}

		public static string GetText18()
		{
			return StringCache[18] ?? StringTable.DecodeString(18, 282, 17);
		}

		public static string GetText19()
		{
			return StringCache[19] ?? StringTable.DecodeString(19, 299, 20);
		}

		public static string GetText20()
		{
			// A 2-byte range can decode to two single-byte characters or to one two-byte
			// character, depending on the bytes stored there.
			return StringCache[20] ?? StringTable.DecodeString(20, 319, 2);
		}

		public static string GetText21()
		{
			return StringCache[21] ?? StringTable.DecodeString(21, 321, 9);
		}

		public static string GetText22()
		{
			return StringCache[22] ?? StringTable.DecodeString(22, 330, 3);
		}

		public static string GetText23()
		{
			return StringCache[23] ?? StringTable.DecodeString(23, 333, 11);
		}

		public static string GetText24()
		{
			return StringCache[24] ?? StringTable.DecodeString(24, 344, 12);
		}

		public static string GetText25()
		{
			return StringCache[25] ?? StringTable.DecodeString(25, 356, 13);
		}

		public static string GetText26()
		{
			return StringCache[26] ?? StringTable.DecodeString(26, 369, 12);
		}

		public static string GetText27()
		{
			// Index 27 and index 28 are each 5 bytes long: 381 + 5 = 386 is index 28's offset, and
			// 386 + 5 = 391 is index 29's offset.
			return StringCache[27] ?? StringTable.DecodeString(27, 381, 5);
		}

		public static string GetText28()
		{
			return StringCache[28] ?? StringTable.DecodeString(28, 386, 5);
		}

		public static string GetText29()
		{
			return StringCache[29] ?? StringTable.DecodeString(29, 391, 10);
		}

		public static string GetText30()
		{
			return StringCache[30] ?? StringTable.DecodeString(30, 401, 10);
		}

		public static string GetText31()
		{
			return StringCache[31] ?? StringTable.DecodeString(31, 411, 7);
		}

		public static string GetText32()
		{
			return StringCache[32] ?? StringTable.DecodeString(32, 418, 26);
		}

		public static string GetText33()
		{
			return StringCache[33] ?? StringTable.DecodeString(33, 444, 18);
		}

		public static string GetText34()
		{
			return StringCache[34] ?? StringTable.DecodeString(34, 462, 13);
		}

		public static string GetText35()
		{
			return StringCache[35] ?? StringTable.DecodeString(35, 475, 7);
		}

		public static string GetText36()
		{
			return StringCache[36] ?? StringTable.DecodeString(36, 482, 14);
		}

		public static string GetText37()
		{
			return StringCache[37] ?? StringTable.DecodeString(37, 496, 15);
		}

		public static string GetText38()
		{
			return StringCache[38] ?? StringTable.DecodeString(38, 511, 20);
		}

		public static string GetText39()
		{
			return StringCache[39] ?? StringTable.DecodeString(39, 531, 13);
		}

		public static string GetText40()
		{
			return StringCache[40] ?? StringTable.DecodeString(40, 544, 16);
		}

		public static string GetText41()
		{
			return StringCache[41] ?? StringTable.DecodeString(41, 560, 15);
		}

		public static string GetText42()
		{
			return StringCache[42] ?? StringTable.DecodeString(42, 575, 5);
		}

		public static string GetText43()
		{
			return StringCache[43] ?? StringTable.DecodeString(43, 580, 22);
		}

		public static string GetText44()
		{
			return StringCache[44] ?? StringTable.DecodeString(44, 602, 5);
		}

		public static string GetText45()
		{
			return StringCache[45] ?? StringTable.DecodeString(45, 607, 18);
		}

		public static string GetText46()
		{
			return StringCache[46] ?? StringTable.DecodeString(46, 625, 8);
		}

		public static string GetText47()
		{
			return StringCache[47] ?? StringTable.DecodeString(47, 633, 7);
		}

		public static string GetText48()
		{
			return StringCache[48] ?? StringTable.DecodeString(48, 640, 25);
		}

		public static string GetText49()
		{
			return StringCache[49] ?? StringTable.DecodeString(49, 665, 16);
		}

		public static string GetText50()
		{
			// A length of 0 decodes no bytes and gives an empty string, which is not null, so it
			// is cached and later calls return it without decoding. The offset is still checked
			// against the buffer, which must therefore be at least 681 bytes long even for this
			// index.
			return StringCache[50] ?? StringTable.DecodeString(50, 681, 0);
		}

		public static string GetText51()
		{
			// Index 51 starts at the same offset, 681, as index 50 because index 50 takes up no
			// bytes. Moving either offset without the other would make the ranges overlap or leave
			// a gap. Index 51 ends at 681 + 9 = 690, where index 52 begins.
			return StringCache[51] ?? StringTable.DecodeString(51, 681, 9);
		}

		public static string GetText52()
		{
			return StringCache[52] ?? StringTable.DecodeString(52, 690, 13);
		}

		public static string GetText53()
		{
			return StringCache[53] ?? StringTable.DecodeString(53, 703, 15);
		}

		public static string GetText54()
		{
			return StringCache[54] ?? StringTable.DecodeString(54, 718, 30);
		}

		public static string GetText55()
		{
			return StringCache[55] ?? StringTable.DecodeString(55, 748, 6);
		}

		public static string GetText56()
		{
			return StringCache[56] ?? StringTable.DecodeString(56, 754, 6);
		}

		public static string GetText57()
		{
			return StringCache[57] ?? StringTable.DecodeString(57, 760, 8);
		}

		public static string GetText58()
		{
			return StringCache[58] ?? StringTable.DecodeString(58, 768, 36);
		}

		public static string GetText59()
		{
			return StringCache[59] ?? StringTable.DecodeString(59, 804, 13);
		}

		public static string GetText60()
		{
			return StringCache[60] ?? StringTable.DecodeString(60, 817, 9);
		}

		public static string GetText61()
		{
			return StringCache[61] ?? StringTable.DecodeString(61, 826, 37);
		}

		public static string GetText62()
		{
			return StringCache[62] ?? StringTable.DecodeString(62, 863, 8);
		}

		public static string GetText63()
		{
			// This 74-byte range covers bytes 871 to 944, and index 64 starts at 871 + 74 = 945.
			return StringCache[63] ?? StringTable.DecodeString(63, 871, 74);
		}

		public static string GetText64()
		{
			return StringCache[64] ?? StringTable.DecodeString(64, 945, 8);
		}

		public static string GetText65()
		{
			return StringCache[65] ?? StringTable.DecodeString(65, 953, 15);
		}

		public static string GetText66()
		{
			return StringCache[66] ?? StringTable.DecodeString(66, 968, 52);
		}

		public static string GetText67()
		{
			// The 3 bytes at 1020 to 1022 end exactly where index 68 starts, at 1023.
			return StringCache[67] ?? StringTable.DecodeString(67, 1020, 3);
		}

		public static string GetText68()
		{
			return StringCache[68] ?? StringTable.DecodeString(68, 1023, 9);
		}

		public static string GetText69()
		{
			return StringCache[69] ?? StringTable.DecodeString(69, 1032, 38);
		}

		public static string GetText70()
		{
			return StringCache[70] ?? StringTable.DecodeString(70, 1070, 11);
		}

		public static string GetText71()
		{
			return StringCache[71] ?? StringTable.DecodeString(71, 1081, 4);
		}

		public static string GetText72()
		{
			return StringCache[72] ?? StringTable.DecodeString(72, 1085, 26);
		}

		public static string GetText73()
		{
			return StringCache[73] ?? StringTable.DecodeString(73, 1111, 28);
		}

		public static string GetText74()
		{
			// At 170 bytes, this is the longest range in the table. It covers bytes 1139 to 1308,
			// and index 75 starts at 1139 + 170 = 1309. Its first call is the most expensive
			// decode here.
			return StringCache[74] ?? StringTable.DecodeString(74, 1139, 170);
		}

		public static string GetText75()
		{
			return StringCache[75] ?? StringTable.DecodeString(75, 1309, 67);
		}

		public static string GetText76()
		{
			return StringCache[76] ?? StringTable.DecodeString(76, 1376, 5);
		}

		public static string GetText77()
		{
			return StringCache[77] ?? StringTable.DecodeString(77, 1381, 51);
		}

		public static string GetText78()
		{
			return StringCache[78] ?? StringTable.DecodeString(78, 1432, 14);
		}

		public static string GetText79()
		{
			return StringCache[79] ?? StringTable.DecodeString(79, 1446, 9);
		}

		public static string GetText80()
		{
			return StringCache[80] ?? StringTable.DecodeString(80, 1455, 9);
		}

		public static string GetText81()
		{
			return StringCache[81] ?? StringTable.DecodeString(81, 1464, 21);
		}

		public static string GetText82()
		{
			// The 82 bytes from 1485 run through byte 1566, and index 83 starts at 1567.
			return StringCache[82] ?? StringTable.DecodeString(82, 1485, 82);
		}

		public static string GetText83()
		{
			return StringCache[83] ?? StringTable.DecodeString(83, 1567, 71);
		}

		public static string GetText84()
		{
			return StringCache[84] ?? StringTable.DecodeString(84, 1638, 72);
		}

		public static string GetText85()
		{
			return StringCache[85] ?? StringTable.DecodeString(85, 1710, 61);
		}

		public static string GetText86()
		{
			return StringCache[86] ?? StringTable.DecodeString(86, 1771, 20);
		}

		public static string GetText87()
		{
			return StringCache[87] ?? StringTable.DecodeString(87, 1791, 56);
		}

		public static string GetText88()
		{
			return StringCache[88] ?? StringTable.DecodeString(88, 1847, 18);
		}

		public static string GetText89()
		{
			return StringCache[89] ?? StringTable.DecodeString(89, 1865, 70);
		}

		public static string GetText90()
		{
			return StringCache[90] ?? StringTable.DecodeString(90, 1935, 18);
		}

		public static string GetText91()
		{
			return StringCache[91] ?? StringTable.DecodeString(91, 1953, 79);
		}

		public static string GetText92()
		{
			// 2032 + 68 = 2100, which is index 93's offset.
			return StringCache[92] ?? StringTable.DecodeString(92, 2032, 68);
		}

		public static string GetText93()
		{
			return StringCache[93] ?? StringTable.DecodeString(93, 2100, 9);
		}

		public static string GetText94()
		{
			return StringCache[94] ?? StringTable.DecodeString(94, 2109, 5);
		}

		public static string GetText95()
		{
			return StringCache[95] ?? StringTable.DecodeString(95, 2114, 27);
		}

		public static string GetText96()
		{
			return StringCache[96] ?? StringTable.DecodeString(96, 2141, 19);
		}

		public static string GetText97()
		{
			return StringCache[97] ?? StringTable.DecodeString(97, 2160, 8);
		}

		public static string GetText98()
		{
			return StringCache[98] ?? StringTable.DecodeString(98, 2168, 4);
		}

		public static string GetText99()
		{
			return StringCache[99] ?? StringTable.DecodeString(99, 2172, 49);
		}

		public static string GetText100()
		{
			return StringCache[100] ?? StringTable.DecodeString(100, 2221, 12);
		}

		public static string GetText101()
		{
			return StringCache[101] ?? StringTable.DecodeString(101, 2233, 55);
		}

		public static string GetText102()
		{
			return StringCache[102] ?? StringTable.DecodeString(102, 2288, 15);
		}

		public static string GetText103()
		{
			return StringCache[103] ?? StringTable.DecodeString(103, 2303, 7);
		}

		public static string GetText104()
		{
			return StringCache[104] ?? StringTable.DecodeString(104, 2310, 41);
		}

		public static string GetText105()
		{
			return StringCache[105] ?? StringTable.DecodeString(105, 2351, 13);
		}

		public static string GetText106()
		{
			return StringCache[106] ?? StringTable.DecodeString(106, 2364, 7);
		}

		public static string GetText107()
		{
			return StringCache[107] ?? StringTable.DecodeString(107, 2371, 16);
		}

		public static string GetText108()
		{
			return StringCache[108] ?? StringTable.DecodeString(108, 2387, 5);
		}

		public static string GetText109()
		{
			return StringCache[109] ?? StringTable.DecodeString(109, 2392, 4);
		}

		public static string GetText110()
		{
			// This 2-byte range covers bytes 2396 and 2397, so index 111 starts at 2398.
			return StringCache[110] ?? StringTable.DecodeString(110, 2396, 2);
		}

		public static string GetText111()
		{
			return StringCache[111] ?? StringTable.DecodeString(111, 2398, 14);
		}

		public static string GetText112()
		{
			return StringCache[112] ?? StringTable.DecodeString(112, 2412, 13);
		}

		public static string GetText113()
		{
			return StringCache[113] ?? StringTable.DecodeString(113, 2425, 16);
		}

		public static string GetText114()
		{
			return StringCache[114] ?? StringTable.DecodeString(114, 2441, 4);
		}

		public static string GetText115()
		{
			return StringCache[115] ?? StringTable.DecodeString(115, 2445, 10);
		}

		public static string GetText116()
		{
			return StringCache[116] ?? StringTable.DecodeString(116, 2455, 8);
		}

		public static string GetText117()
		{
			return StringCache[117] ?? StringTable.DecodeString(117, 2463, 9);
		}

		public static string GetText118()
		{
			return StringCache[118] ?? StringTable.DecodeString(118, 2472, 10);
		}

		public static string GetText119()
		{
			return StringCache[119] ?? StringTable.DecodeString(119, 2482, 7);
		}

		public static string GetText120()
		{
			// The 77 bytes from 2489 end at 2565, and index 121 starts at 2566.
			return StringCache[120] ?? StringTable.DecodeString(120, 2489, 77);
		}

		public static string GetText121()
		{
			return StringCache[121] ?? StringTable.DecodeString(121, 2566, 5);
		}

		public static string GetText122()
		{
			return StringCache[122] ?? StringTable.DecodeString(122, 2571, 14);
		}

		public static string GetText123()
		{
			return StringCache[123] ?? StringTable.DecodeString(123, 2585, 7);
		}

		public static string GetText124()
		{
			return StringCache[124] ?? StringTable.DecodeString(124, 2592, 33);
		}

		public static string GetText125()
		{
			return StringCache[125] ?? StringTable.DecodeString(125, 2625, 21);
		}

		public static string GetText126()
		{
			return StringCache[126] ?? StringTable.DecodeString(126, 2646, 9);
		}

		public static string GetText127()
		{
			// Index 127's 2 bytes, 2655 and 2656, sit right before index 128 at 2657.
			return StringCache[127] ?? StringTable.DecodeString(127, 2655, 2);
		}

		public static string GetText128()
		{
			return StringCache[128] ?? StringTable.DecodeString(128, 2657, 7);
		}

		public static string GetText129()
		{
			return StringCache[129] ?? StringTable.DecodeString(129, 2664, 7);
		}

		public static string GetText130()
		{
			return StringCache[130] ?? StringTable.DecodeString(130, 2671, 7);
		}

		public static string GetText131()
		{
			return StringCache[131] ?? StringTable.DecodeString(131, 2678, 17);
		}

		public static string GetText132()
		{
			return StringCache[132] ?? StringTable.DecodeString(132, 2695, 11);
		}

		public static string GetText133()
		{
			return StringCache[133] ?? StringTable.DecodeString(133, 2706, 23);
		}

		public static string GetText134()
		{
			return StringCache[134] ?? StringTable.DecodeString(134, 2729, 20);
		}

		public static string GetText135()
		{
			return StringCache[135] ?? StringTable.DecodeString(135, 2749, 11);
		}

		public static string GetText136()
		{
			return StringCache[136] ?? StringTable.DecodeString(136, 2760, 13);
		}

		public static string GetText137()
		{
			return StringCache[137] ?? StringTable.DecodeString(137, 2773, 4);
		}

		public static string GetText138()
		{
			return StringCache[138] ?? StringTable.DecodeString(138, 2777, 12);
		}

		public static string GetText139()
		{
			return StringCache[139] ?? StringTable.DecodeString(139, 2789, 7);
		}

		public static string GetText140()
		{
			return StringCache[140] ?? StringTable.DecodeString(140, 2796, 67);
		}

		public static string GetText141()
		{
			return StringCache[141] ?? StringTable.DecodeString(141, 2863, 10);
		}

		public static string GetText142()
		{
			return StringCache[142] ?? StringTable.DecodeString(142, 2873, 13);
		}

		public static string GetText143()
		{
			return StringCache[143] ?? StringTable.DecodeString(143, 2886, 12);
		}

		public static string GetText144()
		{
			return StringCache[144] ?? StringTable.DecodeString(144, 2898, 5);
		}

		public static string GetText145()
		{
			return StringCache[145] ?? StringTable.DecodeString(145, 2903, 10);
		}

		public static string GetText146()
		{
			return StringCache[146] ?? StringTable.DecodeString(146, 2913, 14);
		}

		public static string GetText147()
		{
			return StringCache[147] ?? StringTable.DecodeString(147, 2927, 27);
		}

		public static string GetText148()
		{
			return StringCache[148] ?? StringTable.DecodeString(148, 2954, 14);
		}

		public static string GetText149()
		{
			return StringCache[149] ?? StringTable.DecodeString(149, 2968, 10);
		}

		public static string GetText150()
		{
			return StringCache[150] ?? StringTable.DecodeString(150, 2978, 7);
		}

		public static string GetText151()
		{
			return StringCache[151] ?? StringTable.DecodeString(151, 2985, 9);
		}

		public static string GetText152()
		{
			// This 93-byte range is the second longest. Index 153 starts at 2994 + 93 = 3087.
			return StringCache[152] ?? StringTable.DecodeString(152, 2994, 93);
		}

		public static string GetText153()
		{
			return StringCache[153] ?? StringTable.DecodeString(153, 3087, 2);
		}

		public static string GetText154()
		{
			return StringCache[154] ?? StringTable.DecodeString(154, 3089, 18);
		}

		public static string GetText155()
		{
			return StringCache[155] ?? StringTable.DecodeString(155, 3107, 43);
		}

		public static string GetText156()
		{
			return StringCache[156] ?? StringTable.DecodeString(156, 3150, 11);
		}

		public static string GetText157()
		{
			return StringCache[157] ?? StringTable.DecodeString(157, 3161, 4);
		}

		public static string GetText158()
		{
			return StringCache[158] ?? StringTable.DecodeString(158, 3165, 39);
		}

		public static string GetText159()
		{
			return StringCache[159] ?? StringTable.DecodeString(159, 3204, 54);
		}

		public static string GetText160()
		{
			// A single byte decodes to one character. A lone byte at 0x80 or above is not a
			// complete UTF-8 sequence, so it would decode to the replacement character. Index 161
			// starts at the next byte, 3259.
			return StringCache[160] ?? StringTable.DecodeString(160, 3258, 1);
		}

		public static string GetText161()
		{
			return StringCache[161] ?? StringTable.DecodeString(161, 3259, 51);
		}

		public static string GetText162()
		{
			return StringCache[162] ?? StringTable.DecodeString(162, 3310, 22);
		}

		public static string GetText163()
		{
			return StringCache[163] ?? StringTable.DecodeString(163, 3332, 7);
		}

		public static string GetText164()
		{
			return StringCache[164] ?? StringTable.DecodeString(164, 3339, 19);
		}

		public static string GetText165()
		{
			return StringCache[165] ?? StringTable.DecodeString(165, 3358, 61);
		}

		public static string GetText166()
		{
			return StringCache[166] ?? StringTable.DecodeString(166, 3419, 6);
		}

		public static string GetText167()
		{
			return StringCache[167] ?? StringTable.DecodeString(167, 3425, 23);
		}

		public static string GetText168()
		{
			return StringCache[168] ?? StringTable.DecodeString(168, 3448, 18);
		}

		public static string GetText169()
		{
			return StringCache[169] ?? StringTable.DecodeString(169, 3466, 18);
		}

		public static string GetText170()
		{
			return StringCache[170] ?? StringTable.DecodeString(170, 3484, 9);
		}

		public static string GetText171()
		{
			return StringCache[171] ?? StringTable.DecodeString(171, 3493, 14);
		}

		public static string GetText172()
		{
			return StringCache[172] ?? StringTable.DecodeString(172, 3507, 7);
		}

		public static string GetText173()
		{
			return StringCache[173] ?? StringTable.DecodeString(173, 3514, 11);
		}

		public static string GetText174()
		{
			return StringCache[174] ?? StringTable.DecodeString(174, 3525, 28);
		}

		public static string GetText175()
		{
			return StringCache[175] ?? StringTable.DecodeString(175, 3553, 2);
		}

		public static string GetText176()
		{
			return StringCache[176] ?? StringTable.DecodeString(176, 3555, 17);
		}

		public static string GetText177()
		{
			return StringCache[177] ?? StringTable.DecodeString(177, 3572, 17);
		}

		public static string GetText178()
		{
			return StringCache[178] ?? StringTable.DecodeString(178, 3589, 6);
		}

		public static string GetText179()
		{
			return StringCache[179] ?? StringTable.DecodeString(179, 3595, 4);
		}

		public static string GetText180()
		{
			return StringCache[180] ?? StringTable.DecodeString(180, 3599, 8);
		}

		public static string GetText181()
		{
			return StringCache[181] ?? StringTable.DecodeString(181, 3607, 11);
		}

		public static string GetText182()
		{
			return StringCache[182] ?? StringTable.DecodeString(182, 3618, 11);
		}

		public static string GetText183()
		{
			return StringCache[183] ?? StringTable.DecodeString(183, 3629, 6);
		}

		public static string GetText184()
		{
			return StringCache[184] ?? StringTable.DecodeString(184, 3635, 9);
		}

		public static string GetText185()
		{
			return StringCache[185] ?? StringTable.DecodeString(185, 3644, 12);
		}

		public static string GetText186()
		{
			return StringCache[186] ?? StringTable.DecodeString(186, 3656, 7);
		}

		public static string GetText187()
		{
			return StringCache[187] ?? StringTable.DecodeString(187, 3663, 9);
		}

		public static string GetText188()
		{
			return StringCache[188] ?? StringTable.DecodeString(188, 3672, 7);
		}

		public static string GetText189()
		{
			return StringCache[189] ?? StringTable.DecodeString(189, 3679, 17);
		}

		public static string GetText190()
		{
			return StringCache[190] ?? StringTable.DecodeString(190, 3696, 14);
		}

		public static string GetText191()
		{
			// This is another 1-byte range: byte 3710 alone, with index 192 at 3711.
			return StringCache[191] ?? StringTable.DecodeString(191, 3710, 1);
		}

		public static string GetText192()
		{
			return StringCache[192] ?? StringTable.DecodeString(192, 3711, 51);
		}

		public static string GetText193()
		{
			return StringCache[193] ?? StringTable.DecodeString(193, 3762, 14);
		}

		public static string GetText194()
		{
			return StringCache[194] ?? StringTable.DecodeString(194, 3776, 12);
		}

		public static string GetText195()
		{
			return StringCache[195] ?? StringTable.DecodeString(195, 3788, 7);
		}

		public static string GetText196()
		{
			return StringCache[196] ?? StringTable.DecodeString(196, 3795, 8);
		}

		public static string GetText197()
		{
			return StringCache[197] ?? StringTable.DecodeString(197, 3803, 57);
		}

		public static string GetText198()
		{
			return StringCache[198] ?? StringTable.DecodeString(198, 3860, 10);
		}

		public static string GetText199()
		{
			return StringCache[199] ?? StringTable.DecodeString(199, 3870, 11);
		}

		public static string GetText200()
		{
			return StringCache[200] ?? StringTable.DecodeString(200, 3881, 30);
		}

		public static string GetText201()
		{
			return StringCache[201] ?? StringTable.DecodeString(201, 3911, 29);
		}

		public static string GetText202()
		{
			return StringCache[202] ?? StringTable.DecodeString(202, 3940, 26);
		}

		public static string GetText203()
		{
			return StringCache[203] ?? StringTable.DecodeString(203, 3966, 32);
		}

		public static string GetText204()
		{
			return StringCache[204] ?? StringTable.DecodeString(204, 3998, 21);
		}

		public static string GetText205()
		{
			return StringCache[205] ?? StringTable.DecodeString(205, 4019, 8);
		}

		public static string GetText206()
		{
			return StringCache[206] ?? StringTable.DecodeString(206, 4027, 14);
		}

		public static string GetText207()
		{
			return StringCache[207] ?? StringTable.DecodeString(207, 4041, 5);
		}

		public static string GetText208()
		{
			return StringCache[208] ?? StringTable.DecodeString(208, 4046, 16);
		}

		public static string GetText209()
		{
			return StringCache[209] ?? StringTable.DecodeString(209, 4062, 41);
		}

		public static string GetText210()
		{
			return StringCache[210] ?? StringTable.DecodeString(210, 4103, 39);
		}

		public static string GetText211()
		{
			return StringCache[211] ?? StringTable.DecodeString(211, 4142, 7);
		}

		public static string GetText212()
		{
			return StringCache[212] ?? StringTable.DecodeString(212, 4149, 30);
		}

		public static string GetText213()
		{
			return StringCache[213] ?? StringTable.DecodeString(213, 4179, 4);
		}

		public static string GetText214()
		{
			return StringCache[214] ?? StringTable.DecodeString(214, 4183, 12);
		}

		public static string GetText215()
		{
			return StringCache[215] ?? StringTable.DecodeString(215, 4195, 5);
		}

		public static string GetText216()
		{
			// The 85 bytes from 4200 end at 4284, and index 217 starts at 4285.
			return StringCache[216] ?? StringTable.DecodeString(216, 4200, 85);
		}

		public static string GetText217()
		{
			return StringCache[217] ?? StringTable.DecodeString(217, 4285, 30);
		}

		public static string GetText218()
		{
			return StringCache[218] ?? StringTable.DecodeString(218, 4315, 27);
		}

		public static string GetText219()
		{
			// The 87 bytes from 4342 end at 4428, and index 220 starts at 4429.
			return StringCache[219] ?? StringTable.DecodeString(219, 4342, 87);
		}

		public static string GetText220()
		{
			return StringCache[220] ?? StringTable.DecodeString(220, 4429, 13);
		}

		public static string GetText221()
		{
			return StringCache[221] ?? StringTable.DecodeString(221, 4442, 22);
		}

		public static string GetText222()
		{
			return StringCache[222] ?? StringTable.DecodeString(222, 4464, 5);
		}

		public static string GetText223()
		{
			return StringCache[223] ?? StringTable.DecodeString(223, 4469, 26);
		}

		public static string GetText224()
		{
			return StringCache[224] ?? StringTable.DecodeString(224, 4495, 7);
		}

		public static string GetText225()
		{
			return StringCache[225] ?? StringTable.DecodeString(225, 4502, 25);
		}

		public static string GetText226()
		{
			// Index 226 reads only byte 4527, and index 227 starts at 4528.
			return StringCache[226] ?? StringTable.DecodeString(226, 4527, 1);
		}

		public static string GetText227()
		{
			return StringCache[227] ?? StringTable.DecodeString(227, 4528, 14);
		}

		public static string GetText228()
		{
			return StringCache[228] ?? StringTable.DecodeString(228, 4542, 18);
		}

		public static string GetText229()
		{
			return StringCache[229] ?? StringTable.DecodeString(229, 4560, 30);
		}

		public static string GetText230()
		{
			return StringCache[230] ?? StringTable.DecodeString(230, 4590, 14);
		}

		public static string GetText231()
		{
			return StringCache[231] ?? StringTable.DecodeString(231, 4604, 18);
		}

		public static string GetText232()
		{
			return StringCache[232] ?? StringTable.DecodeString(232, 4622, 62);
		}

		public static string GetText233()
		{
			// Index 233 is 1 byte at 4684, and index 239 is likewise 1 byte at 4729. Each is
			// followed directly by the next offset, 4685 and 4730.
			return StringCache[233] ?? StringTable.DecodeString(233, 4684, 1);
		}

		public static string GetText234()
		{
			return StringCache[234] ?? StringTable.DecodeString(234, 4685, 6);
		}

		public static string GetText235()
		{
			return StringCache[235] ?? StringTable.DecodeString(235, 4691, 10);
		}

		public static string GetText236()
		{
			return StringCache[236] ?? StringTable.DecodeString(236, 4701, 6);
		}

		public static string GetText237()
		{
			return StringCache[237] ?? StringTable.DecodeString(237, 4707, 7);
		}

		public static string GetText238()
		{
			return StringCache[238] ?? StringTable.DecodeString(238, 4714, 15);
		}

		public static string GetText239()
		{
			return StringCache[239] ?? StringTable.DecodeString(239, 4729, 1);
		}

		public static string GetText240()
		{
			return StringCache[240] ?? StringTable.DecodeString(240, 4730, 8);
		}

		public static string GetText241()
		{
			return StringCache[241] ?? StringTable.DecodeString(241, 4738, 4);
		}

		public static string GetText242()
		{
			return StringCache[242] ?? StringTable.DecodeString(242, 4742, 33);
		}

		public static string GetText243()
		{
			return StringCache[243] ?? StringTable.DecodeString(243, 4775, 16);
		}

		public static string GetText244()
		{
			return StringCache[244] ?? StringTable.DecodeString(244, 4791, 20);
		}

		public static string GetText245()
		{
			return StringCache[245] ?? StringTable.DecodeString(245, 4811, 34);
		}

		public static string GetText246()
		{
			return StringCache[246] ?? StringTable.DecodeString(246, 4845, 10);
		}

		public static string GetText247()
		{
			return StringCache[247] ?? StringTable.DecodeString(247, 4855, 31);
		}

		public static string GetText248()
		{
			return StringCache[248] ?? StringTable.DecodeString(248, 4886, 6);
		}

		public static string GetText249()
		{
			return StringCache[249] ?? StringTable.DecodeString(249, 4892, 6);
		}

		public static string GetText250()
		{
			return StringCache[250] ?? StringTable.DecodeString(250, 4898, 35);
		}

		public static string GetText251()
		{
			return StringCache[251] ?? StringTable.DecodeString(251, 4933, 25);
		}

		public static string GetText252()
		{
			return StringCache[252] ?? StringTable.DecodeString(252, 4958, 24);
		}

		public static string GetText253()
		{
			return StringCache[253] ?? StringTable.DecodeString(253, 4982, 2);
		}

		public static string GetText254()
		{
			return StringCache[254] ?? StringTable.DecodeString(254, 4984, 9);
		}

		public static string GetText255()
		{
			return StringCache[255] ?? StringTable.DecodeString(255, 4993, 29);
		}

		public static string GetText256()
		{
			return StringCache[256] ?? StringTable.DecodeString(256, 5022, 34);
		}

		public static string GetText257()
		{
			return StringCache[257] ?? StringTable.DecodeString(257, 5056, 37);
		}

		public static string GetText258()
		{
			return StringCache[258] ?? StringTable.DecodeString(258, 5093, 27);
		}

		public static string GetText259()
		{
			// Index 258 ends at 5093 + 27 = 5120, where this range starts. This range ends at 5120
			// + 34 = 5154, where index 260 starts.
			return StringCache[259] ?? StringTable.DecodeString(259, 5120, 34);
		}

		public static string GetText260()
		{
			return StringCache[260] ?? StringTable.DecodeString(260, 5154, 37);
		}

		public static string GetText261()
		{
			return StringCache[261] ?? StringTable.DecodeString(261, 5191, 34);
		}

		public static string GetText262()
		{
			return StringCache[262] ?? StringTable.DecodeString(262, 5225, 27);
		}

		public static string GetText263()
		{
			return StringCache[263] ?? StringTable.DecodeString(263, 5252, 32);
		}

		public static string GetText264()
		{
			// This 54-byte range covers bytes 5284 to 5337, and index 265 starts at 5338.
			return StringCache[264] ?? StringTable.DecodeString(264, 5284, 54);
		}

		public static string GetText265()
		{
			return StringCache[265] ?? StringTable.DecodeString(265, 5338, 11);
		}

		public static string GetText266()
		{
			return StringCache[266] ?? StringTable.DecodeString(266, 5349, 45);
		}

		public static string GetText267()
		{
			return StringCache[267] ?? StringTable.DecodeString(267, 5394, 37);
		}

		public static string GetText268()
		{
			return StringCache[268] ?? StringTable.DecodeString(268, 5431, 44);
		}

		public static string GetText269()
		{
			return StringCache[269] ?? StringTable.DecodeString(269, 5475, 8);
		}

		public static string GetText270()
		{
			return StringCache[270] ?? StringTable.DecodeString(270, 5483, 32);
		}

		public static string GetText271()
		{
			return StringCache[271] ?? StringTable.DecodeString(271, 5515, 19);
		}

		public static string GetText272()
		{
			return StringCache[272] ?? StringTable.DecodeString(272, 5534, 38);
		}

		public static string GetText273()
		{
			return StringCache[273] ?? StringTable.DecodeString(273, 5572, 18);
		}

		public static string GetText274()
		{
			return StringCache[274] ?? StringTable.DecodeString(274, 5590, 15);
		}

		public static string GetText275()
		{
			return StringCache[275] ?? StringTable.DecodeString(275, 5605, 33);
		}

		public static string GetText276()
		{
			return StringCache[276] ?? StringTable.DecodeString(276, 5638, 4);
		}

		public static string GetText277()
		{
			return StringCache[277] ?? StringTable.DecodeString(277, 5642, 13);
		}

		public static string GetText278()
		{
			return StringCache[278] ?? StringTable.DecodeString(278, 5655, 7);
		}

		public static string GetText279()
		{
			return StringCache[279] ?? StringTable.DecodeString(279, 5662, 8);
		}

		public static string GetText280()
		{
			return StringCache[280] ?? StringTable.DecodeString(280, 5670, 23);
		}

		public static string GetText281()
		{
			return StringCache[281] ?? StringTable.DecodeString(281, 5693, 7);
		}

		public static string GetText282()
		{
			return StringCache[282] ?? StringTable.DecodeString(282, 5700, 36);
		}

		public static string GetText283()
		{
			return StringCache[283] ?? StringTable.DecodeString(283, 5736, 29);
		}

		public static string GetText284()
		{
			return StringCache[284] ?? StringTable.DecodeString(284, 5765, 28);
		}

		public static string GetText285()
		{
			return StringCache[285] ?? StringTable.DecodeString(285, 5793, 8);
		}

		public static string GetText286()
		{
			return StringCache[286] ?? StringTable.DecodeString(286, 5801, 30);
		}

		public static string GetText287()
		{
			return StringCache[287] ?? StringTable.DecodeString(287, 5831, 20);
		}

		public static string GetText288()
		{
			return StringCache[288] ?? StringTable.DecodeString(288, 5851, 36);
		}

		public static string GetText289()
		{
			return StringCache[289] ?? StringTable.DecodeString(289, 5887, 38);
		}

		public static string GetText290()
		{
			return StringCache[290] ?? StringTable.DecodeString(290, 5925, 31);
		}

		public static string GetText291()
		{
			return StringCache[291] ?? StringTable.DecodeString(291, 5956, 34);
		}

		public static string GetText292()
		{
			return StringCache[292] ?? StringTable.DecodeString(292, 5990, 37);
		}

		public static string GetText293()
		{
			// Index 293 takes 3 bytes from 6027, and index 294 takes 2 bytes from 6030. That puts
			// index 295 at 6032.
			return StringCache[293] ?? StringTable.DecodeString(293, 6027, 3);
		}

		public static string GetText294()
		{
			return StringCache[294] ?? StringTable.DecodeString(294, 6030, 2);
		}

		public static string GetText295()
		{
			return StringCache[295] ?? StringTable.DecodeString(295, 6032, 6);
		}

		public static string GetText296()
		{
			return StringCache[296] ?? StringTable.DecodeString(296, 6038, 39);
		}

		public static string GetText297()
		{
			return StringCache[297] ?? StringTable.DecodeString(297, 6077, 7);
		}

		public static string GetText298()
		{
			return StringCache[298] ?? StringTable.DecodeString(298, 6084, 6);
		}

		public static string GetText299()
		{
			return StringCache[299] ?? StringTable.DecodeString(299, 6090, 4);
		}

		public static string GetText300()
		{
			return StringCache[300] ?? StringTable.DecodeString(300, 6094, 5);
		}

		public static string GetText301()
		{
			return StringCache[301] ?? StringTable.DecodeString(301, 6099, 7);
		}

		public static string GetText302()
		{
			return StringCache[302] ?? StringTable.DecodeString(302, 6106, 6);
		}

		public static string GetText303()
		{
			return StringCache[303] ?? StringTable.DecodeString(303, 6112, 20);
		}

		public static string GetText304()
		{
			return StringCache[304] ?? StringTable.DecodeString(304, 6132, 20);
		}

		public static string GetText305()
		{
			return StringCache[305] ?? StringTable.DecodeString(305, 6152, 8);
		}

		public static string GetText306()
		{
			return StringCache[306] ?? StringTable.DecodeString(306, 6160, 11);
		}

		public static string GetText307()
		{
			return StringCache[307] ?? StringTable.DecodeString(307, 6171, 19);
		}

		public static string GetText308()
		{
			return StringCache[308] ?? StringTable.DecodeString(308, 6190, 5);
		}

		public static string GetText309()
		{
			return StringCache[309] ?? StringTable.DecodeString(309, 6195, 4);
		}

		public static string GetText310()
		{
			return StringCache[310] ?? StringTable.DecodeString(310, 6199, 21);
		}

		public static string GetText311()
		{
			return StringCache[311] ?? StringTable.DecodeString(311, 6220, 7);
		}

		public static string GetText312()
		{
			return StringCache[312] ?? StringTable.DecodeString(312, 6227, 7);
		}

		public static string GetText313()
		{
			return StringCache[313] ?? StringTable.DecodeString(313, 6234, 31);
		}

		public static string GetText314()
		{
			return StringCache[314] ?? StringTable.DecodeString(314, 6265, 8);
		}

		public static string GetText315()
		{
			return StringCache[315] ?? StringTable.DecodeString(315, 6273, 6);
		}

		public static string GetText316()
		{
			return StringCache[316] ?? StringTable.DecodeString(316, 6279, 6);
		}

		public static string GetText317()
		{
			return StringCache[317] ?? StringTable.DecodeString(317, 6285, 5);
		}

		public static string GetText318()
		{
			return StringCache[318] ?? StringTable.DecodeString(318, 6290, 6);
		}

		public static string GetText319()
		{
			return StringCache[319] ?? StringTable.DecodeString(319, 6296, 10);
		}

		public static string GetText320()
		{
			return StringCache[320] ?? StringTable.DecodeString(320, 6306, 12);
		}

		public static string GetText321()
		{
			return StringCache[321] ?? StringTable.DecodeString(321, 6318, 6);
		}

		public static string GetText322()
		{
			// 6324 + 58 = 6382 is index 323's offset.
			return StringCache[322] ?? StringTable.DecodeString(322, 6324, 58);
		}

		public static string GetText323()
		{
			return StringCache[323] ?? StringTable.DecodeString(323, 6382, 24);
		}

		public static string GetText324()
		{
			return StringCache[324] ?? StringTable.DecodeString(324, 6406, 19);
		}

		public static string GetText325()
		{
			return StringCache[325] ?? StringTable.DecodeString(325, 6425, 9);
		}

		public static string GetText326()
		{
			return StringCache[326] ?? StringTable.DecodeString(326, 6434, 9);
		}

		public static string GetText327()
		{
			return StringCache[327] ?? StringTable.DecodeString(327, 6443, 17);
		}

		public static string GetText328()
		{
			return StringCache[328] ?? StringTable.DecodeString(328, 6460, 20);
		}

		public static string GetText329()
		{
			return StringCache[329] ?? StringTable.DecodeString(329, 6480, 43);
		}

		public static string GetText330()
		{
			return StringCache[330] ?? StringTable.DecodeString(330, 6523, 4);
		}

		public static string GetText331()
		{
			// Indices 331 to 333 are short ranges packed together: 1 byte at 6527, 2 bytes at 6528
			// and 1 byte at 6530. Index 334 then starts at 6531.
			return StringCache[331] ?? StringTable.DecodeString(331, 6527, 1);
		}

		public static string GetText332()
		{
			return StringCache[332] ?? StringTable.DecodeString(332, 6528, 2);
		}

		public static string GetText333()
		{
			return StringCache[333] ?? StringTable.DecodeString(333, 6530, 1);
		}

		public static string GetText334()
		{
			// This 66-byte range covers bytes 6531 to 6596, and index 335 starts at 6597.
			return StringCache[334] ?? StringTable.DecodeString(334, 6531, 66);
		}

		public static string GetText335()
		{
			return StringCache[335] ?? StringTable.DecodeString(335, 6597, 44);
		}

		public static string GetText336()
		{
			return StringCache[336] ?? StringTable.DecodeString(336, 6641, 7);
		}

		public static string GetText337()
		{
			return StringCache[337] ?? StringTable.DecodeString(337, 6648, 10);
		}

		public static string GetText338()
		{
			return StringCache[338] ?? StringTable.DecodeString(338, 6658, 5);
		}

		public static string GetText339()
		{
			return StringCache[339] ?? StringTable.DecodeString(339, 6663, 10);
		}

		public static string GetText340()
		{
			return StringCache[340] ?? StringTable.DecodeString(340, 6673, 24);
		}

		public static string GetText341()
		{
			return StringCache[341] ?? StringTable.DecodeString(341, 6697, 16);
		}

		public static string GetText342()
		{
			return StringCache[342] ?? StringTable.DecodeString(342, 6713, 2);
		}

		public static string GetText343()
		{
			return StringCache[343] ?? StringTable.DecodeString(343, 6715, 6);
		}

		public static string GetText344()
		{
			// Index 344 is 1 byte at 6721. Indices 345, 346 and 347 then take 4 bytes each, at
			// 6722, 6726 and 6730, so index 348 starts at 6734.
			return StringCache[344] ?? StringTable.DecodeString(344, 6721, 1);
		}

		public static string GetText345()
		{
			return StringCache[345] ?? StringTable.DecodeString(345, 6722, 4);
		}

		public static string GetText346()
		{
			return StringCache[346] ?? StringTable.DecodeString(346, 6726, 4);
		}

		public static string GetText347()
		{
			return StringCache[347] ?? StringTable.DecodeString(347, 6730, 4);
		}

		public static string GetText348()
		{
			return StringCache[348] ?? StringTable.DecodeString(348, 6734, 14);
		}

		public static string GetText349()
		{
			return StringCache[349] ?? StringTable.DecodeString(349, 6748, 51);
		}

		public static string GetText350()
		{
			// A 1-byte range at 6799, followed by index 351 at 6800.
			return StringCache[350] ?? StringTable.DecodeString(350, 6799, 1);
		}

		public static string GetText351()
		{
			return StringCache[351] ?? StringTable.DecodeString(351, 6800, 19);
		}

		public static string GetText352()
		{
			return StringCache[352] ?? StringTable.DecodeString(352, 6819, 17);
		}

		public static string GetText353()
		{
			// A 1-byte range at 6836, followed by index 354 at 6837.
			return StringCache[353] ?? StringTable.DecodeString(353, 6836, 1);
		}

		public static string GetText354()
		{
			return StringCache[354] ?? StringTable.DecodeString(354, 6837, 21);
		}

		public static string GetText355()
		{
			return StringCache[355] ?? StringTable.DecodeString(355, 6858, 8);
		}

		public static string GetText356()
		{
			return StringCache[356] ?? StringTable.DecodeString(356, 6866, 17);
		}

		public static string GetText357()
		{
			return StringCache[357] ?? StringTable.DecodeString(357, 6883, 9);
		}

		public static string GetText358()
		{
			return StringCache[358] ?? StringTable.DecodeString(358, 6892, 29);
		}

		public static string GetText359()
		{
			return StringCache[359] ?? StringTable.DecodeString(359, 6921, 13);
		}

		public static string GetText360()
		{
			return StringCache[360] ?? StringTable.DecodeString(360, 6934, 27);
		}

		public static string GetText361()
		{
			return StringCache[361] ?? StringTable.DecodeString(361, 6961, 11);
		}

		public static string GetText362()
		{
			return StringCache[362] ?? StringTable.DecodeString(362, 6972, 40);
		}

		public static string GetText363()
		{
			return StringCache[363] ?? StringTable.DecodeString(363, 7012, 14);
		}

		public static string GetText364()
		{
			return StringCache[364] ?? StringTable.DecodeString(364, 7026, 4);
		}

		public static string GetText365()
		{
			return StringCache[365] ?? StringTable.DecodeString(365, 7030, 5);
		}

		public static string GetText366()
		{
			return StringCache[366] ?? StringTable.DecodeString(366, 7035, 6);
		}

		public static string GetText367()
		{
			return StringCache[367] ?? StringTable.DecodeString(367, 7041, 4);
		}

		public static string GetText368()
		{
			return StringCache[368] ?? StringTable.DecodeString(368, 7045, 7);
		}

		public static string GetText369()
		{
			return StringCache[369] ?? StringTable.DecodeString(369, 7052, 23);
		}

		public static string GetText370()
		{
			// The 72 bytes from 7075 end at 7146, and index 371 starts at 7147.
			return StringCache[370] ?? StringTable.DecodeString(370, 7075, 72);
		}

		public static string GetText371()
		{
			return StringCache[371] ?? StringTable.DecodeString(371, 7147, 29);
		}

		public static string GetText372()
		{
			return StringCache[372] ?? StringTable.DecodeString(372, 7176, 19);
		}

		public static string GetText373()
		{
			return StringCache[373] ?? StringTable.DecodeString(373, 7195, 16);
		}

		/// <summary>
		/// This is the highest index. A new entry would take index 375 and offset 7211 + 11 = 7222,
		/// with its own byte length appended to the buffer, and StringCache would need at least 376
		/// slots.
		/// </summary>
		public static string GetText374()
		{
			// This range ends at byte 7221. It sets the minimum buffer length of 7222 bytes that
			// the rest of the table relies on.
			return StringCache[374] ?? StringTable.DecodeString(374, 7211, 11);
		}
	}
}
