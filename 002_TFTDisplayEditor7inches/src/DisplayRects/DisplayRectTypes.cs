/*
 * Shared value types for display settings: enums whose numbers follow declaration order unless set
 * explicitly, and two small parameter structs that pair related settings.
 */
namespace TFTDisplayEditor_7_inches.DisplayRects
{
	/// <summary>
	/// The values are set explicitly, so NormallyOpened is always 0 and NormallyClosed is always 1,
	/// whatever the order.
	/// </summary>
	public enum ContactTypes { NormallyOpened = 0, NormallyClosed = 1 };

	/// <summary>
	/// Groups the backlight auto-off delay, in seconds as the field name says, with the light
	/// level.
	/// </summary>
	public struct DisplayLightParams
	{
		public int AutoTurnOff_Seconds;
		public int Light_Level;
	}

	public struct GongParams
	{
		/// <summary>
		/// Pairs one of the five GongTypes with a short volume value.
		/// </summary>
		public GongTypes GongType;
		public short     GongVolume;
	}

	public enum GongTypes { TYPE0, TYPE1, TYPE2, TYPE3, TYPE4 };

	public enum LAYOUT_STYLE { Style0, Style1, Style2, Style3 };

	/// <summary>
	/// Only LEFT is set explicitly, so TOP, WIDTH and HEIGHT take 1, 2 and 3.
	/// </summary>
	public enum READ_ONLY_FIELDS { LEFT = 0, TOP, WIDTH, HEIGHT };

	/// <summary>
	/// Off comes after the eight languages, so it has the value 8.
	/// </summary>
	public enum TargetLanguages { En, It, Fr, De, Ru, Es, Pt, Cz, Off };

	/// <summary>
	/// No member has an explicit value, so PROTOCOL_DEMO is 0 and each later member is one higher;
	/// adding a member in the middle shifts the number of every member after it.
	/// </summary>
	public enum WorkingModes 
	{
		PROTOCOL_DEMO,
		OP_MODE_1P,
		OP_MODE_1P_S,
		OP_MODE_BIN,
		OP_MODE_BIN_S,
		OP_MODE_BNG,
		OP_MODE_BNG_S,
		OP_MODE_BCD,
		OP_MODE_BCD_S,
		PROTOCOL_BINARY_O,
		PROTOCOL_GRAY_VEGA,
		PROTOCOL_GRAY_VEGA_S,
		PROTOCOL_GRAY_4_BITS,
		PROTOCOL_GRAY_5_BITS,
		PROTOCOL_GRAY,
		PROTOCOL_GRAY_S,
		PROTOCOL_GRAY_5S,
		PROTOCOL_RS232,
		PROTOCOL_RS485,
		PROTOCOL_RS485_1,
		PROTOCOL_RS485_2,
		PROTOCOL_VEGA,
		PROTOCOL_CAN_BUS,
		PROTOCOL_CAN_W,
		PROTOCOL_CAN_N,
		PROTOCOL_CAN_MV,
		PROTOCOL_CAN_VG,
		PROTOCOL_CAN_IG,
		PROTOCOL_SERIAL_VEGA,
		PROTOCOL_SERIAL_V,
		PROTOCOL_SERIAL_K,
		PROTOCOL_SERIAL_O,
		PROTOCOL_SERIAL_N,
		PROTOCOL_SENSORS_V,
		PROTOCOL_SERIAL_KWA,
		PROTOCOL_SERIAL_VS,
		PROTOCOL_SERIAL_M,
		PROTOCOL_SERIAL_E,
		PROTOCOL_CAN_S,
		PROTOCOL_CAN_A,
		PROTOCOL_CAN_AC,
		PROTOCOL_CAN_OPEN,
		PROTOCOL_7_SEGS,
		PROTOCOL_CAN_1,
		PROTOCOL_CAN_2,
		PROTOCOL_CAN_3,
		PROTOCOL_CAN_4,
		AUTONOMO_NO,
		AUTONOMO_NC,
		PROTOCOL_AUT_NO,
		PROTOCOL_AUT_NC
	};
}
