/*
 * Maps one-based port numbers onto a single zero-based index space: relays 0–3, digital outputs
 * 4–7, LEDs 8–11 and the antenna 12. Both lookups accept only ports 1–4 and return -1 otherwise,
 * so callers must check for -1.
 */
using System.Windows.Forms;



namespace daltaRa.Common
{
	public class HardwareConst
	{
		public const int K_RELAY_1 = 0;
		public const int K_RELAY_2 = 1;
		public const int K_RELAY_3 = 2;
		public const int K_RELAY_4 = 3;

		public const int K_DOUT_1 = 4;
		public const int K_DOUT_2 = 5;
		public const int K_DOUT_3 = 6;
		public const int K_DOUT_4 = 7;

		public const int K_LED_1 = 8;
		public const int K_LED_2 = 9;
		public const int K_LED_3 = 10;
		public const int K_LED_4 = 11;

		public const  int K_ANTENNA = 12;

		public static int ReturnIOConstant(int port)
		{
			// For example, port 3 gives 6 here but gives 2 from the relay lookup.
			switch (port)
			{
				case 1:
					return HardwareConst.K_DOUT_1;
				case 2:
					return HardwareConst.K_DOUT_2;
				case 3:
					return HardwareConst.K_DOUT_3;
				case 4:
					return HardwareConst.K_DOUT_4;
				// Port 0, port 5 and negative ports all land here.
				default:
					return -1;

			}

		}

		public static int ReturnRelayConstant(int port)
		{
			switch (port)
			{
				case 1:
					return HardwareConst.K_RELAY_1;
				case 2:
					return HardwareConst.K_RELAY_2;
				case 3:
					return HardwareConst.K_RELAY_3;
				case 4:
					return HardwareConst.K_RELAY_4;
				default:
					return -1;

			}

		}

	}

}
