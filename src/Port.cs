internal partial class Module1
{
	// The last error, read by Error_().
	internal static int ErrorKod;
	// -1 after an OpenPort that failed, 0 after one that worked.
	internal static int ErrorKodOpenPort;

	internal unsafe struct PORT_CONFIG_CHAR
	{
		public fixed char port[256];
		public int Flag_init, GeneralAddress, ControlPort, TimeForOperation;
	}

	// The open port, on which Write_Data, Read_Data and the others act.
	internal static PORT_CONFIG_CHAR CurrentPortData;

	// The address of register i of the open port (0 data, 1 status, 2 control), -1 when no port is open.
	internal static int Filtruj_Adresu(int i)
	{
		if (CurrentPortData.Flag_init != 1) return -1;
		return CurrentPortData.GeneralAddress + i;
	}
}
