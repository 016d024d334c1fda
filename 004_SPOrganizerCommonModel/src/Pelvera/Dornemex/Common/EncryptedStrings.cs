/*
 * Builds one in-memory table of UTF-16 text when the class is first touched, and hands out fixed
 * slices of it as strings. The static constructor passes an embedded byte array to Decrypt.
 * Decrypt XORs it in place with bytes of the running assembly's public key, then sizes and fills
 * the output through GetUnpackedSize and Unpack. Unpack reads a small header and either copies the
 * payload or expands it with Decompress, an LZ-style decoder built on ReadUInt and CopyBytes. Each
 * StringNNN accessor then decodes one (offset, byte count) slice of Data, so every accessor
 * depends on the constructor having filled Data first.
 */
using System.Text;
using System.Reflection;
namespace Pelvera.Dornemex.Common {
	/// <summary>
	/// Static-only holder: nothing creates instances, and the type initializer runs before the
	/// first accessor or field is used, so Data is always filled by then.
	/// </summary>
	internal sealed class EncryptedStrings{
		/// <summary>
		/// Decoded table shared by all accessors, assigned once in the static constructor; the
		/// largest slice requested ends at byte 6486 + 16 = 6502, so the unpacked table must be at
		/// least that long.
		/// </summary>
		internal static readonly byte[] Data;
		/// <summary>
		/// UTF-16 little-endian, two bytes per code unit, which is why the offsets and lengths
		/// passed to GetString below are even: String001 reads 2 bytes at 4200, one character.
		/// </summary>
		internal static readonly Encoding TextEncoding;
		/// <summary>
		/// Like every accessor here, this decodes a fresh string on each call from a fixed byte
		/// range; nothing is cached and Data is never changed after construction.
		/// </summary>
		internal static string String001() {
			return TextEncoding.GetString (Data, 4200, 2);
		} 
		internal static string String002() {
			return TextEncoding.GetString (Data, 366, 6);
		} 
		internal static string String003() {
			return TextEncoding.GetString (Data, 4146, 54);
		} 
		internal static string String004() {
			return TextEncoding.GetString (Data, 5636, 12);
		} 
		internal static string String005() {
			return TextEncoding.GetString (Data, 980, 2);
		} 
		internal static string String006() {
			return TextEncoding.GetString (Data, 4104, 16);
		} 
		internal static string String007() {
			return TextEncoding.GetString (Data, 5526, 44);
		} 
		internal static string String008() {
			return TextEncoding.GetString (Data, 4576, 34);
		} 
		internal static string String009() {
			return TextEncoding.GetString (Data, 5684, 6);
		} 
		internal static string String010() {
			return TextEncoding.GetString (Data, 5024, 24);
		} 
		internal static string String011() {
			return TextEncoding.GetString (Data, 5658, 4);
		} 
		internal static string String012() {
			return TextEncoding.GetString (Data, 116, 46);
		} 
		internal static string String013() {
			return TextEncoding.GetString (Data, 1942, 44);
		} 
		internal static string String014() {
			return TextEncoding.GetString (Data, 12, 2);
		} 
		internal static string String015() {
			return TextEncoding.GetString (Data, 414, 2);
		} 
		internal static string String016() {
			return TextEncoding.GetString (Data, 6060, 30);
		} 
		internal static string String017() {
			return TextEncoding.GetString (Data, 5784, 8);
		} 
		internal static string String018() {
			return TextEncoding.GetString (Data, 5712, 8);
		} 
		internal static string String019() {
			return TextEncoding.GetString (Data, 5626, 8);
		} 
		internal static string String020() {
			return TextEncoding.GetString (Data, 3092, 8);
		} 
		internal static string String021() {
			return TextEncoding.GetString (Data, 5082, 10);
		} 
		internal static string String022() {
			return TextEncoding.GetString (Data, 5002, 10);
		} 
		internal static string String023() {
			return TextEncoding.GetString (Data, 4930, 8);
		} 
		internal static string String024() {
			return TextEncoding.GetString (Data, 4506, 8);
		} 
		/// <summary>
		/// Starts at the same offset as String024 but reads 10 bytes instead of 8, so String024's
		/// text is a prefix of this one; changing the table at 4506 affects both.
		/// </summary>
		internal static string String025() {
			return TextEncoding.GetString (Data, 4506, 10);
		} 
		internal static string String026() {
			return TextEncoding.GetString (Data, 4350, 8);
		} 
		internal static string String027() {
			return TextEncoding.GetString (Data, 4302, 10);
		} 
		internal static string String028() {
			return TextEncoding.GetString (Data, 4130, 16);
		} 
		internal static string String029() {
			return TextEncoding.GetString (Data, 4000, 20);
		} 
		internal static string String030() {
			return TextEncoding.GetString (Data, 3628, 30);
		} 
		internal static string String031() {
			return TextEncoding.GetString (Data, 3062, 18);
		} 
		internal static string String032() {
			return TextEncoding.GetString (Data, 2726, 20);
		} 
		internal static string String033() {
			return TextEncoding.GetString (Data, 2038, 20);
		} 
		internal static string String034() {
			return TextEncoding.GetString (Data, 1834, 30);
		} 
		internal static string String035() {
			return TextEncoding.GetString (Data, 1524, 26);
		} 
		internal static string String036() {
			return TextEncoding.GetString (Data, 842, 48);
		} 
		internal static string String037() {
			return TextEncoding.GetString (Data, 364, 16);
		} 
		internal static string String038() {
			return TextEncoding.GetString (Data, 380, 12);
		} 
		/// <summary>
		/// Covers bytes 364 to 392, which contains String037 (364, 16 bytes) and String038 (380, 12
		/// bytes) back to back, so these three accessors share storage.
		/// </summary>
		internal static string String039() {
			return TextEncoding.GetString (Data, 364, 28);
		} 
		internal static string String040() {
			return TextEncoding.GetString (Data, 688, 10);
		} 
		internal static string String041() {
			return TextEncoding.GetString (Data, 2774, 64);
		} 
		internal static string String042() {
			return TextEncoding.GetString (Data, 1828, 6);
		} 
		internal static string String043() {
			return TextEncoding.GetString (Data, 1758, 14);
		} 
		internal static string String044() {
			return TextEncoding.GetString (Data, 1986, 38);
		} 
		internal static string String045() {
			return TextEncoding.GetString (Data, 1550, 20);
		} 
		internal static string String046() {
			return TextEncoding.GetString (Data, 956, 22);
		} 
		internal static string String047() {
			return TextEncoding.GetString (Data, 570, 20);
		} 
		internal static string String048() {
			return TextEncoding.GetString (Data, 474, 54);
		} 
		internal static string String049() {
			return TextEncoding.GetString (Data, 834, 2);
		} 
		internal static string String050() {
			return TextEncoding.GetString (Data, 5970, 32);
		} 
		internal static string String051() {
			return TextEncoding.GetString (Data, 5662, 22);
		} 
		internal static string String052() {
			return TextEncoding.GetString (Data, 5182, 48);
		} 
		internal static string String053() {
			return TextEncoding.GetString (Data, 4378, 128);
		} 
		internal static string String054() {
			return TextEncoding.GetString (Data, 2540, 90);
		} 
		internal static string String055() {
			return TextEncoding.GetString (Data, 2892, 44);
		} 
		internal static string String056() {
			return TextEncoding.GetString (Data, 2116, 2);
		} 
		internal static string String057() {
			return TextEncoding.GetString (Data, 1908, 10);
		} 
		internal static string String058() {
			return TextEncoding.GetString (Data, 3584, 32);
		} 
		internal static string String059() {
			return TextEncoding.GetString (Data, 382, 2);
		} 
		/// <summary>
		/// Longest slice in the table: 386 bytes, or 193 UTF-16 code units.
		/// </summary>
		internal static string String060() {
			return TextEncoding.GetString (Data, 2086, 386);
		} 
		internal static string String061() {
			return TextEncoding.GetString (Data, 3116, 70);
		} 
		internal static string String062() {
			return TextEncoding.GetString (Data, 1812, 22);
		} 
		internal static string String063() {
			return TextEncoding.GetString (Data, 264, 12);
		} 
		internal static string String064() {
			return TextEncoding.GetString (Data, 1062, 20);
		} 
		internal static string String065() {
			return TextEncoding.GetString (Data, 616, 16);
		} 
		internal static string String066() {
			return TextEncoding.GetString (Data, 834, 8);
		} 
		internal static string String067() {
			return TextEncoding.GetString (Data, 264, 24);
		} 
		internal static string String068() {
			return TextEncoding.GetString (Data, 2070, 8);
		} 
		internal static string String069() {
			return TextEncoding.GetString (Data, 2024, 14);
		} 
		internal static string String070() {
			return TextEncoding.GetString (Data, 6424, 28);
		} 
		internal static string String071() {
			return TextEncoding.GetString (Data, 464, 10);
		} 
		internal static string String072() {
			return TextEncoding.GetString (Data, 616, 14);
		} 
		internal static string String073() {
			return TextEncoding.GetString (Data, 5792, 24);
		} 
		internal static string String074() {
			return TextEncoding.GetString (Data, 5618, 8);
		} 
		internal static string String075() {
			return TextEncoding.GetString (Data, 5278, 26);
		} 
		internal static string String076() {
			return TextEncoding.GetString (Data, 4938, 32);
		} 
		internal static string String077() {
			return TextEncoding.GetString (Data, 4328, 22);
		} 
		/// <summary>
		/// Shares its first 16 bytes with String006, which reads 4104 for 16 bytes, so String006 is
		/// a prefix of this string.
		/// </summary>
		internal static string String078() {
			return TextEncoding.GetString (Data, 4104, 26);
		} 
		internal static string String079() {
			return TextEncoding.GetString (Data, 3772, 14);
		} 
		internal static string String080() {
			return TextEncoding.GetString (Data, 360, 4);
		} 
		internal static string String081() {
			return TextEncoding.GetString (Data, 362, 2);
		} 
		internal static string String082() {
			return TextEncoding.GetString (Data, 2838, 12);
		} 
		internal static string String083() {
			return TextEncoding.GetString (Data, 4654, 40);
		} 
		internal static string String084() {
			return TextEncoding.GetString (Data, 4040, 18);
		} 
		internal static string String085() {
			return TextEncoding.GetString (Data, 3730, 12);
		} 
		internal static string String086() {
			return TextEncoding.GetString (Data, 3418, 14);
		} 
		internal static string String087() {
			return TextEncoding.GetString (Data, 3080, 20);
		} 
		internal static string String088() {
			return TextEncoding.GetString (Data, 5048, 34);
		} 
		internal static string String089() {
			return TextEncoding.GetString (Data, 4528, 48);
		} 
		internal static string String090() {
			return TextEncoding.GetString (Data, 1772, 12);
		} 
		internal static string String091() {
			return TextEncoding.GetString (Data, 2078, 8);
		} 
		internal static string String092() {
			return TextEncoding.GetString (Data, 1166, 14);
		} 
		internal static string String093() {
			return TextEncoding.GetString (Data, 890, 22);
		} 
		internal static string String094() {
			return TextEncoding.GetString (Data, 556, 14);
		} 
		internal static string String095() {
			return TextEncoding.GetString (Data, 288, 2);
		} 
		internal static string String096() {
			return TextEncoding.GetString (Data, 224, 2);
		} 
		internal static string String097() {
			return TextEncoding.GetString (Data, 114, 2);
		} 
		internal static string String098() {
			return TextEncoding.GetString (Data, 78, 2);
		} 
		internal static string String099() {
			return TextEncoding.GetString (Data, 76, 2);
		} 
		internal static string String100() {
			return TextEncoding.GetString (Data, 6486, 16);
		} 
		internal static string String101() {
			return TextEncoding.GetString (Data, 452, 12);
		} 
		internal static string String102() {
			return TextEncoding.GetString (Data, 290, 14);
		} 
		internal static string String103() {
			return TextEncoding.GetString (Data, 5870, 10);
		} 
		internal static string String104() {
			return TextEncoding.GetString (Data, 5738, 18);
		} 
		internal static string String105() {
			return TextEncoding.GetString (Data, 5610, 8);
		} 
		internal static string String106() {
			return TextEncoding.GetString (Data, 6054, 6);
		} 
		internal static string String107() {
			return TextEncoding.GetString (Data, 5268, 10);
		} 
		internal static string String108() {
			return TextEncoding.GetString (Data, 392, 4);
		} 
		internal static string String109() {
			return TextEncoding.GetString (Data, 1894, 14);
		} 
		internal static string String110() {
			return TextEncoding.GetString (Data, 6214, 210);
		} 
		internal static string String111() {
			return TextEncoding.GetString (Data, 3432, 152);
		} 
		internal static string String112() {
			return TextEncoding.GetString (Data, 660, 174);
		} 
		internal static string String113() {
			return TextEncoding.GetString (Data, 4240, 62);
		} 
		internal static string String114() {
			return TextEncoding.GetString (Data, 3268, 70);
		} 
		internal static string String115() {
			return TextEncoding.GetString (Data, 1248, 16);
		} 
		internal static string String116() {
			return TextEncoding.GetString (Data, 912, 28);
		} 
		internal static string String117() {
			return TextEncoding.GetString (Data, 332, 28);
		} 
		internal static string String118() {
			return TextEncoding.GetString (Data, 2746, 8);
		} 
		internal static string String119() {
			return TextEncoding.GetString (Data, 352, 8);
		} 
		internal static string String120() {
			return TextEncoding.GetString (Data, 5880, 24);
		} 
		internal static string String121() {
			return TextEncoding.GetString (Data, 5634, 28);
		} 
		internal static string String122() {
			return TextEncoding.GetString (Data, 4610, 18);
		} 
		internal static string String123() {
			return TextEncoding.GetString (Data, 4358, 20);
		} 
		internal static string String124() {
			return TextEncoding.GetString (Data, 3338, 54);
		} 
		internal static string String125() {
			return TextEncoding.GetString (Data, 2884, 8);
		} 
		internal static string String126() {
			return TextEncoding.GetString (Data, 2708, 18);
		} 
		internal static string String127() {
			return TextEncoding.GetString (Data, 2058, 12);
		} 
		internal static string String128() {
			return TextEncoding.GetString (Data, 3860, 20);
		} 
		internal static string String129() {
			return TextEncoding.GetString (Data, 1784, 28);
		} 
		internal static string String130() {
			return TextEncoding.GetString (Data, 1142, 24);
		} 
		internal static string String131() {
			return TextEncoding.GetString (Data, 632, 28);
		} 
		internal static string String132() {
			return TextEncoding.GetString (Data, 304, 28);
		} 
		internal static string String133() {
			return TextEncoding.GetString (Data, 4312, 16);
		} 
		internal static string String134() {
			return TextEncoding.GetString (Data, 5690, 14);
		} 
		internal static string String135() {
			return TextEncoding.GetString (Data, 4058, 16);
		} 
		internal static string String136() {
			return TextEncoding.GetString (Data, 3742, 30);
		} 
		internal static string String137() {
			return TextEncoding.GetString (Data, 3100, 16);
		} 
		internal static string String138() {
			return TextEncoding.GetString (Data, 4628, 26);
		} 
		internal static string String139() {
			return TextEncoding.GetString (Data, 528, 16);
		} 
		internal static string String140() {
			return TextEncoding.GetString (Data, 5586, 24);
		} 
		internal static string String141() {
			return TextEncoding.GetString (Data, 1358, 166);
		} 
		internal static string String142() {
			return TextEncoding.GetString (Data, 1918, 24);
		} 
		internal static string String143() {
			return TextEncoding.GetString (Data, 5956, 14);
		} 
		internal static string String144() {
			return TextEncoding.GetString (Data, 4074, 30);
		} 
		internal static string String145() {
			return TextEncoding.GetString (Data, 3658, 18);
		} 
		internal static string String146() {
			return TextEncoding.GetString (Data, 4970, 32);
		} 
		internal static string String147() {
			return TextEncoding.GetString (Data, 2746, 28);
		} 
		internal static string String148() {
			return TextEncoding.GetString (Data, 1572, 26);
		} 
		internal static string String149() {
			return TextEncoding.GetString (Data, 978, 84);
		} 
		internal static string String150() {
			return TextEncoding.GetString (Data, 6090, 22);
		} 
		internal static string String151() {
			return TextEncoding.GetString (Data, 5756, 28);
		} 
		internal static string String152() {
			return TextEncoding.GetString (Data, 3880, 28);
		} 
		internal static string String153() {
			return TextEncoding.GetString (Data, 6458, 28);
		} 
		internal static string String154() {
			return TextEncoding.GetString (Data, 5816, 54);
		} 
		internal static string String155() {
			return TextEncoding.GetString (Data, 2632, 64);
		} 
		internal static string String156() {
			return TextEncoding.GetString (Data, 2630, 66);
		} 
		internal static string String157() {
			return TextEncoding.GetString (Data, 2940, 8);
		} 
		internal static string String158() {
			return TextEncoding.GetString (Data, 2940, 12);
		} 
		internal static string String159() {
			return TextEncoding.GetString (Data, 4516, 12);
		} 
		internal static string String160() {
			return TextEncoding.GetString (Data, 2696, 12);
		} 
		internal static string String161() {
			return TextEncoding.GetString (Data, 3392, 26);
		} 
		internal static string String162() {
			return TextEncoding.GetString (Data, 1864, 30);
		} 
		internal static string String163() {
			return TextEncoding.GetString (Data, 226, 38);
		} 
		internal static string String164() {
			return TextEncoding.GetString (Data, 528, 28);
		} 
		internal static string String165() {
			return TextEncoding.GetString (Data, 648, 10);
		} 
		internal static string String166() {
			return TextEncoding.GetString (Data, 590, 26);
		} 
		internal static string String167() {
			return TextEncoding.GetString (Data, 162, 62);
		} 
		internal static string String168() {
			return TextEncoding.GetString (Data, 5092, 90);
		} 
		internal static string String169() {
			return TextEncoding.GetString (Data, 1570, 2);
		} 
		internal static string String170() {
			return TextEncoding.GetString (Data, 3920, 80);
		} 
		internal static string String171() {
			return TextEncoding.GetString (Data, 0, 76);
		} 
		internal static string String172() {
			return TextEncoding.GetString (Data, 74, 2);
		} 
		internal static string String173() {
			return TextEncoding.GetString (Data, 1082, 60);
		} 
		internal static string String174() {
			return TextEncoding.GetString (Data, 3218, 44);
		} 
		internal static string String175() {
			return TextEncoding.GetString (Data, 6002, 52);
		} 
		internal static string String176() {
			return TextEncoding.GetString (Data, 5414, 112);
		} 
		internal static string String177() {
			return TextEncoding.GetString (Data, 3786, 74);
		} 
		internal static string String178() {
			return TextEncoding.GetString (Data, 2472, 68);
		} 
		internal static string String179() {
			return TextEncoding.GetString (Data, 1180, 68);
		} 
		internal static string String180() {
			return TextEncoding.GetString (Data, 5904, 52);
		} 
		internal static string String181() {
			return TextEncoding.GetString (Data, 6452, 6);
		} 
		internal static string String182() {
			return TextEncoding.GetString (Data, 234, 4);
		} 
		internal static string String183() {
			return TextEncoding.GetString (Data, 590, 22);
		} 
		internal static string String184() {
			return TextEncoding.GetString (Data, 416, 36);
		} 
		internal static string String185() {
			return TextEncoding.GetString (Data, 80, 34);
		} 
		internal static string String186() {
			return TextEncoding.GetString (Data, 2138, 22);
		} 
		internal static string String187() {
			return TextEncoding.GetString (Data, 5012, 12);
		} 
		internal static string String188() {
			return TextEncoding.GetString (Data, 5720, 18);
		} 
		internal static string String189() {
			return TextEncoding.GetString (Data, 5570, 16);
		} 
		internal static string String190() {
			return TextEncoding.GetString (Data, 4770, 14);
		} 
		internal static string String191() {
			return TextEncoding.GetString (Data, 3186, 32);
		} 
		internal static string String192() {
			return TextEncoding.GetString (Data, 3676, 36);
		} 
		internal static string String193() {
			return TextEncoding.GetString (Data, 4020, 20);
		} 
		internal static string String194() {
			return TextEncoding.GetString (Data, 396, 18);
		} 
		internal static string String195() {
			return TextEncoding.GetString (Data, 5704, 8);
		} 
		internal static string String196() {
			return TextEncoding.GetString (Data, 66, 2);
		} 
		internal static string String197() {
			return TextEncoding.GetString (Data, 1598, 58);
		} 
		internal static string String198() {
			return TextEncoding.GetString (Data, 144, 16);
		} 
		internal static string String199() {
			return TextEncoding.GetString (Data, 2952, 110);
		} 
		internal static string String200() {
			return TextEncoding.GetString (Data, 5304, 110);
		} 
		internal static string String201() {
			return TextEncoding.GetString (Data, 5230, 38);
		} 
		internal static string String202() {
			return TextEncoding.GetString (Data, 4202, 38);
		} 
		internal static string String203() {
			return TextEncoding.GetString (Data, 2018, 4);
		} 
		internal static string String204() {
			return TextEncoding.GetString (Data, 1264, 94);
		} 
		internal static string String205() {
			return TextEncoding.GetString (Data, 6112, 102);
		} 
		internal static string String206() {
			return TextEncoding.GetString (Data, 4694, 236);
		} 
		internal static string String207() {
			return TextEncoding.GetString (Data, 1656, 102);
		} 
		internal static string String208() {
			return TextEncoding.GetString (Data, 940, 16);
		} 
		internal static string String209() {
			return TextEncoding.GetString (Data, 1286, 8);
		} 
		internal static string String210() {
			return TextEncoding.GetString (Data, 3908, 12);
		} 
		internal static string String211() {
			return TextEncoding.GetString (Data, 3712, 18);
		} 
		internal static string String212() {
			return TextEncoding.GetString (Data, 2936, 4);
		} 
		internal static string String213() {
			return TextEncoding.GetString (Data, 3616, 12);
		} 
		internal static string String214() {
			return TextEncoding.GetString (Data, 3262, 6);
		} 
		internal static string String215() {
			return TextEncoding.GetString (Data, 702, 18);
		} 
		internal static string String216() {
			return TextEncoding.GetString (Data, 2850, 34);
		} 
		/// <summary>
		/// Runs once per application domain, before any member is used; Data must be assigned
		/// before any accessor runs, and TextEncoding only needs to be set before the first
		/// GetString call.
		/// </summary>
		static EncryptedStrings(){
			// The array literal is handed straight to Decrypt, which overwrites its bytes in place
			// during the XOR pass, so only the returned unpacked array is kept.
			Data = Decrypt (new byte[]{
				3, 206, 12, 0, 4, 230, 25, 0, 148, 0, 0, 10, 220, 87, 0, 110, 0, 69, 0, 98, 82, 63, 65, 84, 0, 36, 0, 116, 1, 111, 25, 114,
				48, 80, 0, 114, 4, 233, 32, 118, 132, 6, 6, 104, 12, 0, 160, 160, 128, 142, 76, 0, 29, 83, 3, 163, 8, 103, 176, 114, 1, 100, 1, 115,
				35, 213, 141, 104, 154, 185, 64, 242, 100, 39, 25, 10, 2, 85, 251, 228, 106, 42, 205, 96, 161, 205, 130, 100, 77, 48, 38, 69, 108, 185, 211, 232,
				98, 149, 181, 1, 154, 222, 64, 145, 100, 45, 193, 2, 147, 38, 158, 232, 11, 42, 36, 53, 158, 132, 231, 112, 76, 59, 38, 159, 51, 242, 6, 46,
				72, 74, 72, 122, 188, 242, 184, 6, 132, 99, 64, 102, 22, 103, 201, 1, 32, 36, 118, 136, 62, 83, 52, 177, 32, 84, 134, 32, 110, 56, 7, 28,
				111, 36, 42, 106, 209, 40, 102, 217, 149, 114, 128, 110, 39, 3, 101, 0, 49, 28, 105, 10, 123, 61, 248, 48, 134, 12, 117, 65, 3, 100, 129, 116,
				155, 156, 229, 61, 167, 200, 64, 185, 4, 11, 152, 103, 87, 248, 51, 212, 222, 94, 210, 44, 247, 216, 183, 17, 125, 248, 36, 51, 85, 210, 60, 72,
				229, 236, 207, 235, 252, 157, 70, 136, 10, 100, 34, 76, 101, 60, 251, 132, 110, 58, 60, 54, 153, 173, 198, 119, 75, 25, 99, 52, 38, 7, 44, 72,
				105, 101, 3, 116, 4, 204, 120, 115, 213, 4, 59, 0, 37, 2, 60, 0, 123, 36, 48, 0, 47, 83, 127, 17, 49, 36, 60, 0, 46, 40, 143, 4,
				78, 71, 84, 171, 172, 72, 142, 7, 180, 0, 40, 88, 0, 10, 41, 0, 95, 247, 84, 0, 27, 50, 64, 84, 1, 1, 68, 25, 3, 6, 77, 101,
				18, 252, 216, 194, 152, 255, 113, 192, 22, 100, 108, 92, 66, 173, 155, 165, 192, 3, 246, 153, 137, 218, 139, 144, 133, 32, 94, 91, 135, 181, 27, 63,
				17, 113, 158, 37, 158, 3, 14, 140, 220, 16, 88, 103, 173, 28, 255, 133, 62, 7, 145, 58, 242, 169, 94, 249, 34, 185, 160, 191, 7, 199, 158, 29,
				236, 118, 21, 171, 4, 232, 10, 55, 2, 96, 97, 81, 7, 172, 127, 22, 127, 109, 41, 2, 14, 83, 231, 105, 92, 93, 5, 111, 240, 1, 114, 9,
				1, 70, 241, 4, 97, 128, 86, 209, 149, 142, 116, 115, 167, 6, 86, 96, 101, 96, 181, 70, 143, 83, 54, 152, 4, 56, 0, 81, 104, 7, 100, 89,
				96, 129, 23, 48, 205, 84, 65, 71, 103, 1, 203, 103, 106, 69, 159, 3, 37, 42, 149, 122, 105, 160, 238, 240, 115, 177, 184, 81, 232, 221, 189, 49,
				225, 82, 59, 157, 251, 44, 68, 164, 100, 89, 65, 67, 202, 93, 218, 157, 68, 84, 133, 27, 201, 191, 191, 158, 44, 77, 128, 37, 73, 182, 179, 83,
				47, 150, 33, 47, 197, 130, 134, 199, 18, 40, 46, 25, 14, 113, 213, 170, 170, 241, 138, 164, 34, 226, 69, 93, 233, 6, 99, 49, 2, 150, 181, 47,
				201, 32, 99, 121, 5, 229, 16, 45, 45, 2, 116, 41, 5, 103, 128, 109, 65, 38, 117, 193, 80, 85, 75, 82, 81, 7, 111, 10, 15, 101, 171, 73,
				136, 160, 201, 242, 172, 238, 86, 82, 35, 213, 66, 13, 114, 81, 144, 200, 237, 92, 181, 52, 164, 133, 193, 247, 94, 37, 47, 59, 92, 182, 193, 40,
				96, 150, 23, 65, 234, 61, 34, 129, 19, 100, 54, 100, 84, 165, 159, 208, 174, 233, 122, 178, 129, 184, 205, 245, 62, 112, 36, 105, 108, 132, 239, 56,
				2, 81, 81, 2, 104, 128, 68, 25, 150, 6, 176, 134, 42, 4, 195, 6, 57, 87, 184, 6, 36, 62, 56, 50, 6, 3, 6, 14, 135, 154, 135, 89,
				110, 61, 2, 134, 103, 246, 93, 85, 99, 32, 57, 3, 128, 58, 104, 185, 3, 34, 213, 174, 142, 50, 203, 118, 105, 189, 3, 43, 107, 4, 135, 172,
				5, 49, 156, 70, 202, 249, 81, 195, 5, 68, 52, 165, 33, 57, 148, 149, 109, 146, 19, 158, 164, 157, 196, 103, 65, 66, 162, 49, 203, 88, 195, 224,
				104, 100, 153, 92, 131, 143, 70, 37, 68, 247, 91, 103, 3, 5, 157, 236, 82, 93, 158, 248, 245, 215, 83, 245, 109, 192, 36, 179, 112, 160, 141, 26,
				153, 37, 134, 176, 130, 184, 134, 11, 225, 233, 2, 40, 55, 3, 105, 0, 11, 74, 4, 47, 147, 67, 113, 49, 80, 177, 190, 0, 53, 0, 57, 0,
				53, 36, 55, 0, 50, 128, 46, 193, 154, 41, 97, 11, 96, 136, 78, 109, 40, 101, 169, 2, 84, 25, 46, 187, 125, 36, 81, 5, 10, 26, 4, 6,
				37, 254, 115, 53, 208, 253, 27, 100, 30, 137, 144, 105, 40, 104, 155, 226, 50, 89, 158, 68, 245, 101, 31, 195, 108, 72, 23, 76, 114, 155, 157, 199,
				97, 204, 205, 101, 58, 236, 121, 194, 111, 76, 69, 226, 16, 82, 126, 241, 42, 95, 244, 133, 240, 202, 247, 162, 205, 207, 100, 227, 60, 204, 72, 44,
				137, 38, 11, 226, 0, 208, 96, 105, 30, 82, 11, 186, 2, 34, 19, 90, 4, 73, 193, 6, 212, 80, 37, 152, 2, 36, 0, 14, 38, 32, 11, 10,
				142, 59, 6, 14, 2, 167, 115, 217, 151, 114, 240, 101, 63, 6, 46, 10, 72, 222, 106, 45, 133, 43, 89, 30, 138, 14, 134, 159, 7, 17, 135, 4,
				197, 108, 219, 75, 245, 124, 65, 156, 29, 96, 58, 188, 39, 116, 31, 148, 75, 239, 152, 186, 253, 185, 70, 240, 109, 73, 48, 201, 224, 111, 134, 133,
				103, 223, 4, 62, 225, 220, 69, 143, 187, 58, 188, 25, 139, 82, 83, 147, 17, 96, 149, 178, 164, 173, 70, 246, 203, 194, 160, 182, 96, 211, 27, 104,
				84, 253, 1, 6, 2, 243, 121, 8, 146, 105, 27, 158, 2, 9, 66, 4, 32, 221, 14, 48, 203, 69, 97, 89, 6, 154, 6, 77, 143, 109, 42, 130,
				4, 137, 90, 156, 222, 171, 226, 5, 250, 209, 11, 11, 10, 6, 41, 185, 5, 10, 10, 1, 98, 210, 69, 1, 233, 2, 134, 191, 106, 120, 113, 0,
				46, 106, 140, 53, 0, 11, 250, 184, 100, 98, 245, 1, 179, 48, 95, 142, 77, 57, 201, 53, 245, 26, 50, 90, 183, 0, 71, 47, 96, 221, 237, 201,
				10, 17, 154, 181, 151, 3, 102, 238, 109, 99, 37, 119, 87, 82, 144, 56, 240, 0, 147, 186, 178, 199, 41, 244, 70, 145, 35, 23, 231, 161, 173, 72,
				24, 6, 153, 17, 87, 249, 1, 95, 69, 14, 11, 254, 0, 4, 64, 11, 60, 35, 109, 21, 231, 249, 74, 199, 5, 84, 138, 240, 122, 34, 6, 79,
				129, 32, 91, 32, 3, 213, 9, 1, 209, 169, 24, 67, 151, 0, 78, 0, 70, 196, 71, 56, 2, 106, 73, 55, 23, 83, 88, 82, 96, 15, 82, 217,
				96, 155, 116, 49, 255, 32, 26, 106, 191, 237, 77, 23, 250, 92, 149, 243, 108, 57, 76, 50, 222, 237, 207, 152, 76, 74, 64, 63, 71, 189, 31, 76,
				14, 161, 155, 119, 187, 131, 75, 129, 96, 17, 249, 1, 234, 85, 188, 244, 108, 88, 151, 178, 49, 159, 31, 247, 251, 7, 47, 48, 7, 13, 203, 242,
				11, 244, 7, 34, 4, 172, 0, 139, 180, 0, 134, 117, 117, 203, 1, 6, 195, 84, 138, 25, 84, 106, 207, 58, 76, 189, 1, 73, 88, 2, 143, 3,
				65, 77, 10, 97, 85, 130, 108, 73, 149, 27, 14, 6, 38, 75, 2, 134, 101, 34, 149, 97, 231, 9, 246, 134, 33, 27, 103, 120, 111, 32, 15, 12,
				55, 241, 159, 65, 243, 135, 96, 200, 101, 98, 117, 7, 170, 86, 247, 164, 109, 85, 149, 49, 215, 213, 162, 144, 76, 207, 82, 21, 111, 188, 27, 91,
				237, 200, 147, 34, 214, 156, 65, 202, 102, 99, 45, 185, 118, 235, 105, 172, 101, 108, 133, 34, 228, 114, 192, 194, 158, 87, 38, 179, 148, 13, 161, 73,
				53, 247, 60, 0, 50, 83, 30, 0, 163, 170, 7, 85, 95, 4, 107, 12, 5, 162, 246, 11, 2, 85, 74, 151, 5, 2, 51, 32, 16, 4, 10, 252,
				7, 47, 48, 9, 15, 84, 5, 121, 157, 1, 134, 89, 8, 233, 254, 239, 174, 209, 91, 19, 118, 85, 119, 32, 6, 75, 11, 144, 7, 6, 158, 171,
				73, 240, 150, 217, 147, 134, 190, 196, 98, 51, 74, 24, 38, 210, 225, 225, 42, 87, 158, 146, 245, 215, 249, 248, 109, 200, 32, 62, 10, 178, 11, 169,
				2, 25, 149, 64, 139, 132, 75, 119, 109, 5, 176, 99, 70, 181, 143, 142, 71, 91, 158, 168, 244, 182, 105, 167, 162, 33, 127, 55, 18, 199, 137, 207,
				15, 47, 46, 7, 15, 100, 4, 32, 148, 158, 223, 27, 220, 6, 134, 5, 84, 125, 1, 116, 155, 94, 36, 17, 30, 168, 106, 153, 2, 101, 48, 8,
				83, 124, 134, 45, 15, 244, 5, 134, 111, 101, 177, 9, 144, 130, 174, 127, 183, 143, 83, 129, 83, 72, 9, 52, 59, 142, 9, 32, 104, 12, 111, 18,
				245, 126, 142, 37, 145, 6, 52, 203, 106, 136, 106, 222, 39, 218, 157, 174, 221, 87, 238, 125, 224, 215, 23, 245, 91, 79, 118, 212, 108, 48, 169, 117,
				193, 201, 22, 73, 146, 131, 76, 230, 189, 67, 127, 157, 42, 37, 75, 218, 222, 165, 196, 44, 137, 220, 246, 251, 76, 29, 239, 55, 224, 242, 155, 119,
				134, 232, 134, 187, 130, 204, 11, 100, 157, 99, 112, 32, 7, 10, 101, 216, 100, 77, 5, 43, 158, 85, 35, 113, 11, 228, 6, 134, 63, 114, 184, 24,
				134, 253, 142, 90, 15, 2, 8, 239, 253, 219, 215, 11, 226, 11, 22, 100, 142, 46, 43, 24, 87, 125, 168, 53, 134, 68, 27, 0, 5, 6, 214, 102,
				99, 243, 247, 55, 246, 20, 70, 199, 173, 74, 56, 97, 40, 64, 154, 195, 42, 93, 131, 53, 193, 85, 197, 202, 245, 77, 160, 201, 232, 241, 155, 133,
				79, 185, 142, 1, 219, 158, 29, 170, 203, 147, 207, 97, 16, 124, 24, 128, 237, 85, 161, 38, 242, 224, 86, 225, 91, 72, 98, 63, 224, 195, 156, 70,
				14, 183, 84, 25, 7, 6, 151, 134, 107, 6, 116, 78, 134, 34, 120, 6, 142, 162, 62, 11, 114, 84, 38, 224, 8, 143, 124, 12, 10, 164, 5, 246,
				122, 155, 255, 113, 53, 151, 11, 124, 156, 97, 249, 2, 0, 15, 11, 136, 10, 50, 62, 101, 147, 75, 49, 112, 1, 130, 195, 142, 71, 6, 59, 114,
				90, 249, 155, 95, 156, 209, 222, 97, 47, 196, 75, 15, 89, 93, 179, 150, 5, 89, 147, 83, 234, 50, 195, 247, 194, 207, 78, 51, 219, 176, 181, 207,
				7, 37, 91, 197, 101, 134, 72, 201, 68, 221, 75, 111, 43, 82, 24, 77, 40, 7, 135, 162, 39, 168, 198, 237, 22, 27, 44, 112, 102, 199, 236, 85,
				151, 38, 25, 1, 56, 195, 40, 9, 159, 206, 4, 121, 12, 192, 11, 108, 7, 162, 80, 11, 236, 84, 250, 95, 7, 15, 106, 12, 151, 28, 90, 220,
				10, 170, 101, 142, 162, 142, 112, 251, 122, 255, 254, 27, 164, 4, 22, 117, 73, 229, 9, 43, 72, 88, 234, 51, 7, 130, 87, 11, 65, 6, 69, 10,
				161, 243, 255, 55, 145, 141, 68, 164, 245, 115, 74, 86, 39, 82, 235, 142, 189, 88, 139, 25, 250, 98, 205, 250, 173, 78, 32, 149, 224, 253, 19, 34,
				245, 95, 220, 90, 139, 11, 39, 202, 100, 98, 74, 102, 39, 95, 250, 131, 109, 4, 127, 202, 76, 19, 137, 80, 69, 62, 207, 51, 52, 247, 154, 207,
				175, 47, 242, 12, 106, 9, 23, 11, 192, 8, 11, 4, 13, 156, 208, 11, 0, 33, 11, 122, 86, 104, 113, 63, 134, 6, 108, 19, 137, 4, 7, 127,
				6, 57, 6, 212, 107, 200, 11, 78, 156, 11, 30, 13, 77, 156, 10, 27, 82, 32, 134, 168, 60, 178, 90, 155, 127, 95, 238, 121, 11, 90, 86, 249,
				98, 154, 204, 46, 234, 181, 70, 76, 226, 188, 199, 229, 165, 108, 152, 145, 253, 113, 174, 180, 252, 236, 102, 243, 75, 168, 86, 108, 98, 173, 245, 68,
				13, 153, 144, 19, 154, 11, 91, 202, 12, 99, 199, 251, 11, 94, 8, 158, 173, 87, 42, 233, 70, 39, 204, 243, 72, 95, 15, 62, 120, 191, 134, 137,
				10, 162, 79, 6, 115, 175, 10, 30, 159, 38, 7, 110, 12, 15, 6, 163, 46, 118, 99, 121, 83, 213, 149, 151, 239, 130, 237, 22, 0, 67, 184, 28,
				14, 236, 98, 73, 6, 139, 18, 10, 50, 168, 84, 80, 126, 136, 44, 11, 244, 45, 91, 55, 12, 175, 74, 11, 6, 130, 149, 114, 32, 14, 159, 32,
				27, 192, 241, 138, 187, 250, 66, 143, 96, 250, 2, 78, 178, 68, 149, 113, 99, 126, 149, 99, 123, 158, 204, 105, 75, 79, 137, 46, 32, 178, 186, 40,
				100, 183, 157, 97, 130, 59, 158, 202, 240, 98, 122, 254, 44, 191, 90, 134, 145, 5, 188, 194, 223, 13, 200, 157, 132, 67, 45, 109, 99, 160, 163, 71,
				2, 130, 247, 134, 166, 139, 232, 4, 249, 89, 40, 6, 114, 118, 121, 18, 66, 221, 16, 99, 82, 85, 32, 84, 17, 11, 100, 0, 59, 161, 2, 139,
				246, 46, 73, 33, 18, 155, 68, 4, 146, 161, 239, 246, 109, 249, 150, 128, 139, 96, 6, 11, 12, 95, 199, 40, 118, 189, 21, 11, 41, 16, 10, 36,
				100, 150, 236, 49, 145, 211, 79, 175, 213, 126, 71, 228, 165, 218, 0, 39, 32, 210, 146, 63, 35, 199, 163, 176, 75, 42, 111, 54, 109, 64, 151, 121,
				114, 219, 150, 15, 150, 194, 202, 6, 98, 243, 26, 140, 51, 218, 137, 235, 212, 235, 32, 20, 32, 193, 204, 117, 64, 66, 130, 63, 3, 7, 156, 207,
				58, 69, 9, 1, 130, 41, 14, 118, 10, 56, 43, 174, 13, 180, 237, 58, 34, 188, 107, 238, 86, 0, 160, 51, 111, 45, 10, 11, 75, 15, 35, 193,
				6, 47, 122, 6, 113, 33, 19, 115, 5, 3, 11, 130, 14, 67, 85, 91, 247, 204, 241, 4, 62, 106, 105, 98, 33, 63, 76, 16, 66, 1, 12, 6,
				33, 141, 116, 59, 97, 235, 77, 135, 45, 101, 14, 93, 52, 127, 84, 137, 112, 116, 147, 98, 48, 196, 201, 33, 203, 120, 45, 63, 98, 225, 157, 1,
				18, 249, 207, 35, 129, 143, 74, 118, 30, 149, 191, 115, 32, 74, 152, 142, 89, 90, 158, 38, 249, 130, 22, 248, 203, 111, 99, 236, 101, 243, 100, 77,
				84, 100, 14, 7, 159, 14, 0, 54, 180, 40, 10, 145, 98, 2, 102, 169, 3, 138, 90, 6, 13, 85, 193, 92, 41, 13, 11, 160, 7, 107, 177, 8,
				158, 251, 27, 74, 8, 139, 152, 13, 73, 237, 79, 255, 13, 116, 7, 102, 113, 96, 27, 188, 90, 88, 119, 52, 66, 197, 7, 134, 86, 11, 235, 6,
				16, 177, 154, 165, 241, 216, 112, 71, 115, 98, 63, 98, 6, 79, 218, 128, 64, 0, 145, 178, 193, 226, 199, 218, 103, 64, 99, 188, 96, 189, 133, 67,
				104, 4, 153, 53, 203, 134, 104, 203, 226, 124, 79, 114, 220, 155, 225, 112, 96, 2, 146, 111, 101, 200, 204, 241, 72, 66, 180, 50, 96, 191, 27, 225,
				6, 41, 6, 142, 127, 30, 4, 6, 122, 11, 30, 18, 13, 50, 4, 101, 0, 178, 17, 11, 52, 87, 79, 4, 134, 30, 134, 41, 135, 3, 135, 180,
				27, 76, 6, 59, 0, 132, 100, 81, 163, 39, 105, 16, 55, 163, 32, 6, 19, 63, 4, 4, 188, 189, 254, 206, 70, 53, 18, 134, 240, 91, 15, 17,
				55, 242, 31, 165, 201, 182, 174, 196, 16, 29, 66, 111, 167, 83, 152, 183, 28, 247, 177, 50, 78, 199, 163, 251, 203, 5, 45, 5, 98, 48, 218, 82,
				197, 242, 134, 53, 147, 134, 100, 196, 7, 180, 74, 188, 38, 95, 66, 129, 96, 220, 155, 63, 63, 201, 204, 93, 72, 223, 119, 187, 108, 67, 66, 54,
				215, 15, 212, 5, 42, 145, 53, 98, 173, 5, 134, 187, 13, 216, 7, 11, 120, 47, 91, 4, 70, 77, 176, 58, 88, 1, 6, 9, 143, 28, 96, 185,
				16, 162, 104, 54, 250, 139, 236, 15, 159, 122, 6, 6, 27, 41, 216, 8, 6, 2, 11, 80, 86, 39, 104, 22, 107, 138, 5, 134, 94, 101, 112, 13,
				7, 97, 148, 134, 47, 230, 181, 199, 74, 1, 216, 104, 86, 20, 152, 137, 57, 63, 145, 63, 13, 196, 136, 64, 76, 37, 214, 59, 63, 234, 15, 28,
				88, 234, 152, 56, 192, 130, 53, 113, 74, 205, 2, 111, 13, 89, 176, 148, 111, 42, 116, 62, 221, 37, 204, 202, 85, 70, 184, 47, 8, 3, 203, 156,
				58, 13, 12, 6, 97, 142, 43, 121, 165, 18, 134, 250, 38, 243, 76, 66, 25, 52, 115, 177, 94, 72, 59, 54, 98, 37, 1, 105, 184, 1, 10, 222,
				5, 126, 57, 12, 112, 65, 17, 116, 190, 177, 87, 217, 7, 96, 25, 12, 99, 93, 6, 94, 253, 166, 190, 84, 161, 17, 134, 46, 7, 2, 15, 6,
				34, 185, 140, 67, 163, 140, 198, 148, 250, 234, 71, 74, 78, 221, 157, 217, 3, 85, 47, 48, 129, 85, 198, 148, 156, 66, 32, 109, 109, 20, 146, 87,
				227, 131, 115, 52, 145, 61, 76, 199, 171, 234, 21, 111, 191, 93, 144, 200, 96, 112, 145, 161, 10, 187, 19, 250, 87, 95, 64, 212, 121, 250, 220, 74,
				111, 36, 27, 12, 20, 171, 88, 19, 18, 60, 69, 25, 3, 132, 133, 134, 35, 162, 134, 22, 231, 40, 239, 52, 142, 2, 134, 218, 46, 97, 3, 11,
				218, 40, 6, 40, 43, 128, 89, 105, 149, 117, 241, 4, 103, 136, 44, 215, 119, 121, 187, 11, 248, 86, 199, 72, 150, 205, 39, 162, 111, 112, 128, 3,
				101, 238, 11, 179, 156, 144, 70, 238, 22, 245, 69, 226, 142, 95, 246, 131, 30, 31, 151, 80, 160, 205, 193, 230, 230, 201, 47, 79, 159, 163, 237, 200,
				102, 131, 45, 53, 183, 222, 40, 208, 111, 230, 69, 111, 197, 70, 190, 58, 254, 244, 79, 77, 243, 202, 49, 111, 224, 223, 156, 59, 195, 176, 163, 13,
				209, 34, 251, 88, 1, 189, 89, 48, 236, 57, 1, 60, 6, 181, 4, 111, 5, 109, 217, 3, 49, 42, 69, 68, 41, 0, 101, 209, 10, 105, 0, 25,
				101, 103, 0, 11, 15, 186, 8, 70, 173, 38, 250, 167, 126, 129, 76, 217, 3, 97, 73, 10, 89, 63, 68, 63, 121, 130, 6, 27, 37, 5, 31, 14,
				116, 251, 17, 54, 44, 109, 96, 193, 95, 114, 89, 29, 82, 80, 237, 133, 62, 191, 159, 178, 132, 74, 76, 154, 251, 65, 103, 69, 224, 26, 242, 73,
				21, 248, 248, 51, 154, 141, 192, 193, 0, 100
			});
			// Encoding.Unicode decodes little-endian UTF-16, matching the two-byte units the
			// accessors slice out of Data.
			TextEncoding = Encoding.Unicode;
		} 
		/// <summary>
		/// Undoes the XOR layer on the whole input in place, then reads the header at offset 0 to
		/// learn the output size, allocates that many bytes and unpacks into them. The result
		/// depends on the signing key of the executing assembly, so the same byte literal gives a
		/// different table if the assembly is signed with another key.
		/// </summary>
		internal static byte[] Decrypt(byte[] data){
			// GetPublicKey returns the full public key blob of the assembly's strong name; its
			// bytes serve as the XOR key stream.
			byte[] array = Assembly.GetExecutingAssembly().GetName().GetPublicKey();
			// Only the low 8 bits of the key length are kept; they are complemented below to build
			// an index mask.
			byte keyLength = (byte)array.Length;
			for (int i = 0; i < data.Length; i++){
				// The key index is the low byte of i ANDed with the complement of the length byte.
				// Example with a 160-byte key: 160 is 0xA0, the complement's low byte is 0x5F, and
				// for i = 300 the low byte 0x2C masked with 0x5F gives 0x0C, so data[300] is XORed
				// with key byte 12. With that length every index stays at or below 95.
				data[i] = (byte)(data[i] ^ array[(int)((byte)((int)(~(int)keyLength & (int)((byte)i))))]);
			}
			// The unpacked size comes from the header fields of the now XOR-decoded buffer; if the
			// header reports 0, this is an empty array.
			byte[] array2 = new byte[EncryptedStrings.GetUnpackedSize(data, 0)];
			// Unpack's returned count is not used; if Unpack finds a header with unknown flag bits
			// it returns 0 and writes nothing, leaving the array zero-filled.
			EncryptedStrings.Unpack(data, 0, array2, 0);
			return array2;
		} 
		/// <summary>
		/// Little-endian read of 1 to 4 bytes starting at offset, lowest-addressed byte lowest.
		/// Example: bytes 0x34, 0x12 with count 2 give 0x1234 = 4660.
		/// </summary>
		internal static uint ReadUInt(byte[] buffer, int offset, int count) {
			switch (count){
			case 1:
				return (uint)buffer[offset];
			case 2:
				return (uint)((int)buffer[offset] + ((int)buffer[offset + 1] << 8));
			case 3:
				return (uint)((int)buffer[offset] + ((int)buffer[offset + 1] << 8) + ((int)buffer[offset + 2] << 16));
			case 4:
				// The fourth byte shifted by 24 can set the sign bit of the int sum; in C#'s
				// default unchecked context the cast to uint keeps the same 32 bits, so 0xFF,
				// 0xFF, 0xFF, 0xFF yields 4294967295.
				return (uint)((int)buffer[offset] + ((int)buffer[offset + 1] << 8) + ((int)buffer[offset + 2] << 16) + ((int)buffer[offset + 3] << 24));
		}
			// Any count other than 1 to 4, including 0, reads nothing and yields 0.
			return 0U;
		} 
		/// <summary>
		/// Copies strictly front to back one byte at a time. When source and target overlap with
		/// the source behind the target, already-written bytes are read again. The decoder relies
		/// on this: offset 1 with count 5 repeats the previous byte five times. Array.Copy would
		/// not do that, because it copies overlapping ranges as if through a temporary buffer.
		/// </summary>
		internal static void CopyBytes(byte[] source, int sourceIndex, byte[] target, int targetIndex, int count){
			for (int i = 0; i < count; i++){
				target[targetIndex + i] = source[sourceIndex + i];
			}
		} 
		/// <summary>
		/// Returns the decoded length from either header layout: a long form that starts with a
		/// fixed 32-bit marker value, or a short form whose first byte carries flags.
		/// </summary>
		internal static int GetUnpackedSize(byte[] buffer, int offset){
			// If the first four bytes, read little-endian, are not the marker, the short form is
			// assumed.
			if (EncryptedStrings.ReadUInt(buffer, offset, 4) != 961696590U){
				int num;
				// Flag bit 1 (value 2) selects 4-byte size fields; otherwise each size field is
				// one byte.
				if ((buffer[offset] & 2) == 2){
					num = 4;
				}
				else {
					num = 1;
				}
				// The short header is the flag byte, then the packed size, then the unpacked size,
				// each num bytes wide. With 1-byte fields the unpacked size sits at offset 2; with
				// 4-byte fields it sits at offset 5.
				uint num2 = EncryptedStrings.ReadUInt(buffer, offset + 1 + num, num);
				// The mask keeps the low num bytes: for num = 1 it is uint.MaxValue >> 24 = 0xFF,
				// and for num = 4 it is the full value.
				return (int)(num2 & (uint.MaxValue >> ((4 - num) * 8)));
			}
			// In the long form the unpacked size is the little-endian uint at offset 12.
			return (int)EncryptedStrings.ReadUInt(buffer, offset + 12, 4);
		} 
		/// <summary>
		/// Same header parsing as GetUnpackedSize, but it returns the packed-size field; Decompress
		/// only tests this value for zero.
		/// </summary>
		internal static int GetPackedSize(byte[] buffer, int offset){
			if (EncryptedStrings.ReadUInt(buffer, offset, 4) != 961696590U){
				int num;
				if ((buffer[offset] & 2) == 2){
					num = 4;
				}
				else {
					num = 1;
				}
				// The packed size directly follows the flag byte, at offset + 1, with the same 1-
				// or 4-byte width.
				uint num2 = EncryptedStrings.ReadUInt(buffer, offset + 1, num);
				return (int)(num2 & (uint.MaxValue >> ((4 - num) * 8)));
			}
			// In the long form the packed size is the uint at offset 8.
			return (int)EncryptedStrings.ReadUInt(buffer, offset + 8, 4);
		} 
		/// <summary>
		/// Expands an LZ-style stream into target[targetOffset .. targetOffset + length). A 32-bit
		/// control word supplies one flag per item, lowest bit first. A 0 flag means a literal byte
		/// is copied from the source, and a 1 flag means a token either copies earlier output or
		/// fills a run. The main loop writes 4 literal bytes at a time, so it stops three bytes
		/// before the end and a plain byte loop finishes the tail.
		/// </summary>
		internal static void Decompress(byte[] source, int sourceOffset, int packedSize, byte[] target, int targetOffset, int length){
			int num = sourceOffset;
			int i = targetOffset;
			int num2 = targetOffset + length;
			// The 4-byte literal write at position i touches i .. i + 3; stopping the main loop
			// once i reaches end - 3 keeps that write inside the output range.
			int num3 = num2 - 3;
			// A value of 1 means "no flags left" and forces a control word to be read first. It
			// works as a sentinel because each stored control word carries a high marker bit that
			// is the last bit still set after the real flags have been shifted out.
			uint num4 = 1U;
			// An empty payload or empty output writes nothing; apart from this check, packedSize
			// plays no part in decoding.
			if (packedSize == 0 || length == 0){
				return;
			}
			// Outputs of 3 bytes or fewer skip the control word (4 bytes) and are stored as raw
			// bytes, copied one at a time up to the end.
			if (i >= num3){
				num += 4;
				while (i < num2){
					target[i++] = source[num++];
				}
				return;
			}
			for (;;){
				// A control word is consumed only when the previous one is exhausted, so control
				// words are interleaved with the data they describe.
				if (num4 == 1U){
					num4 = EncryptedStrings.ReadUInt(source, num, 4);
					num += 4;
				}
				// Reads up to four bytes ahead without consuming them. The low bits select the
				// token kind, and only the bytes that kind actually uses are skipped afterwards.
				uint num5 = EncryptedStrings.ReadUInt(source, num, 4);
				// Flag 1 is a back-reference or run token. Its flag is consumed by one right
				// shift, whereas literal flags are consumed in batches below.
				if ((num4 & 1U) == 1U){
					num4 >>= 1;
					// Low bits 00 form a 1-byte token: distance = byte >> 2, so 0 to 63, and the
					// copy length is always 3. Example: token byte 0x14 gives distance 5, copying
					// the 3 bytes that start 5 positions back.
					if ((num5 & 3U) == 0U){
						uint num6 = (num5 & 255U) >> 2;
						EncryptedStrings.CopyBytes(target, i - (int)num6, target, i, 3);
						i += 3;
						num++;
					}
					else if ((num5 & 2U) == 0U){
						uint num7 = (num5 & 65535U) >> 2;
						EncryptedStrings.CopyBytes(target, i - (int)num7, target, i, 3);
						i += 3;
						num += 2;
					}
					else if ((num5 & 1U) == 0U){
						uint num8 = (num5 & 65535U) >> 6;
						uint num9 = ((num5 >> 2) & 15U) + 3U;
						EncryptedStrings.CopyBytes(target, i - (int)num8, target, i, (int)num9);
						i += (int)num9;
						num += 2;
					}
					else if ((num5 & 4U) == 0U){
						uint num8 = (num5 & 16777215U) >> 8;
						uint num9 = ((num5 >> 3) & 31U) + 3U;
						EncryptedStrings.CopyBytes(target, i - (int)num8, target, i, (int)num9);
						i += (int)num9;
						num += 3;
					}
					else if ((num5 & 8U) == 0U){
						uint num8 = num5 >> 15;
						uint num9;
						if (num8 != 0U){
							num9 = ((num5 >> 4) & 2047U) + 3U;
							num += 4;
						}
						else {
							num9 = EncryptedStrings.ReadUInt(source, num + 4, 4);
							num8 = EncryptedStrings.ReadUInt(source, num + 8, 4);
							num += 12;
						}
						EncryptedStrings.CopyBytes(target, i - (int)num8, target, i, (int)num9);
						i += (int)num9;
					}
					else {
						byte b2 = (byte)(num5 >> 16);
						uint num9 = ((num5 >> 4) & 4095U);
						if (num9 != 0U){
							num += 3;
						}
						else {
							num9 = EncryptedStrings.ReadUInt(source, num + 3, 4);
							num += 7;
						}
						// The run writes its byte count times with no bound check against the
						// output end, so the count in the stream must fit the remaining space.
						for (int j = 0; j < (long)num9; j++){
							target[i++] = b2;
						}
					}
				}
				else {
					// Flag 0: four source bytes are copied at once even if fewer are literals.
					// Bytes past the literal count are overwritten by later output, and the end -
					// 3 limit keeps this write in range.
					EncryptedStrings.CopyBytes(source, num, target, i, 4);
					// Counts the consecutive 0 flags at the bottom of the control word, capped at
					// 4, to get how many literals to take now. Example: low bits 0100 give 2
					// literals, 1000 gives 3 and 0000 gives 4. Bit 0 is always 0 in this branch.
					int num10 = (int)num4 & 15;
					int num11 = 0;
					if (num10 % 2 == 0){
						num10 >>= 1;
						if (num10 % 2 > 0){
							num11 = 1;
						}
						else {
							num10 >>= 1;
							if (num10 % 2 > 0){
								num11 = 2;
							}
							else {
								num11 = ((num10 == 0) ? 4 : 3);
							}
						}
					}
					// Output, input and flags advance together by the literal count, so one flag
					// is consumed per literal byte.
					i += num11;
					num += num11;
					num4 >>= num11;
					// The end check comes only after literal batches; after any token the loop
					// reads the next flag directly.
					if (i >= num3){
						break;
					}
				}
			}
			// Tail loop: the remaining few bytes are literals copied one by one. Their flags are
			// not read, but the flag word is still shifted to track where a control word sits in
			// the input.
			while (i < num2){
				// When the flag word runs out, the 4-byte control word in the input is skipped.
				// The word is reset to 2^31, which reaches 1 again after 31 literal bytes, at the
				// point where the next control word would sit.
				if (num4 == 1U){
					num += 4;
					num4 = 2147483648U;
				}
				// This compares the bytes still to write with 1 and returns at the end; the while
				// condition already stops the loop at the same point.
				bool flag = 1 > targetOffset + length - i;
				if (flag){
					return;
				}
				target[i++] = source[num++];
				num4 >>= 1;
			}
		} 
		/// <summary>
		/// Reads the header at source[offset], writes the payload to target and returns the number
		/// of bytes produced. It returns 0 for an empty result or for an unrecognized short header,
		/// and in those cases writes nothing.
		/// </summary>
		internal static int Unpack(byte[] source, int offset, byte[] target, int targetOffset){
			int num = EncryptedStrings.GetPackedSize(source, offset);
			int num2 = EncryptedStrings.GetUnpackedSize(source, offset);
			// A zero unpacked size ends here, before any header flags are examined.
			if (num2 == 0){
				return 0;
			}
			bool flag;
			// Long form: the header is 32 bytes and the payload starts at offset + 32.
			if (EncryptedStrings.ReadUInt(source, offset, 4) == 961696590U){
				// The uint at offset 16 marks compression: exactly 1 means compressed, and any
				// other value means the payload is stored as is.
				bool flag2 = EncryptedStrings.ReadUInt(source, offset + 16, 4) != 1U;
				if (flag2){
					EncryptedStrings.CopyBytes(source, offset + 32, target, targetOffset, num2);
				} else {
					EncryptedStrings.Decompress(source, offset + 32, num, target, targetOffset, num2);
				}
				return num2;
			}
			else {
				// A short header is accepted only when the upper six bits of the flag byte are
				// zero, meaning only bit 0 (compressed) and bit 1 (wide sizes) may be set.
				flag = ((source[offset] & 252) == 0);
			}
			bool flag3 = flag;
			if (flag3){
				// Field width is 4 bytes when bit 1 is set, otherwise 1 byte, matching
				// GetPackedSize and GetUnpackedSize.
				byte b2 = (source[offset] & 2) == 2 ? (byte)4 : (byte)1;
				// The header is one flag byte plus two size fields: 3 bytes for 1-byte fields, 9
				// bytes for 4-byte fields. Example: a flag byte of 0x03 means wide sizes and
				// compressed data, with the payload starting 9 bytes in.
				int num3 = 2 * (int)b2 + 1;
				// Bit 0 set sends the payload through Decompress; otherwise it is copied verbatim
				// with exactly the unpacked size.
				bool flag4 = (source[offset] & 1) == 1;
				if (flag4){
					EncryptedStrings.Decompress(source, offset + num3, num, target, targetOffset, num2);
				} else {
					EncryptedStrings.CopyBytes(source, offset + num3, target, targetOffset, num2);
				}
				return num2;
			}
			// Reached only when the flag byte has bits above bit 1 set; nothing is written and 0
			// is returned.
			return 0;
		} 
	}
}
