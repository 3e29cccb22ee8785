using System.Diagnostics;
using System.Text.RegularExpressions;
using System.Threading;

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

	private unsafe struct PORT_CONFIG
	{
		public int DMA, IRQ, Type_Port, adress, range;
		public sbyte* port;
	}

	// The open port, on which Write_Data, Read_Data and the others act.
	internal static PORT_CONFIG_CHAR CurrentPortData;

	// The address of register i of the open port (0 data, 1 status, 2 control), -1 when no port is open.
	internal static int Filtruj_Adresu(int i)
	{
		if (CurrentPortData.Flag_init != 1) return -1;
		return CurrentPortData.GeneralAddress + i;
	}

	//-----------------------------------------------------------------------------
	// Opens the port that Port_Config names (lptN or comN) for the reads and writes, and fills in its
	// address (base + range), IRQ, DMA and type. Returns 0, else the code that OpenPort_hlaseni explains.
	internal static unsafe int OpenPort<T>(ref T Port_Config) where T : struct
	{
		return NativniStruktura(ref Port_Config, p => OpenPort((PORT_CONFIG*)p));
	}

	private static unsafe int OpenPort(PORT_CONFIG* Port_Config)
	{
		if (hPametoveMisto == null) return 5;
		if (ErrorKodOpenPort == -1)
		{
			ErrorKodOpenPort = 0;
			return 4;
		}
		int rnt = 0;
		int[] zdroje = null;
		fixed (PORT_CONFIG_CHAR* port = &CurrentPortData)
		fixed (char* nazev = new string(Port_Config->port))
		{
			string sNazev = CopyString(port->port, nazev) == 1 ? ConvertWchS(port->port) : null;
			if (sNazev == null || !Regex.IsMatch(sNazev, @"^(lpt|com)[1-9]\z")) rnt = 3;
			else if ((zdroje = PortResources(sNazev)) == null) rnt = 2;
			else if (Port_Config->range < 0 || Port_Config->range > 7) rnt = 1;
			if (rnt != 0)
			{
				Port_Config->DMA = Port_Config->IRQ = Port_Config->Type_Port = -1;
				Port_Config->adress = 0;
				CopyStrucNull(port);
				ErrorKodOpenPort = -1;
				return rnt;
			}
			Port_Config->adress = zdroje[0] + Port_Config->range;
			Port_Config->range = 0;
			Port_Config->IRQ = zdroje[1];
			Port_Config->DMA = zdroje[2];
			Port_Config->Type_Port = zdroje[3];
			port->Flag_init = 1;
			port->GeneralAddress = Port_Config->adress;
			port->ControlPort = Port_Config->adress + 2;
		}
		ErrorKodOpenPort = 0;
		return 0;
	}

	//-----------------------------------------------------------------------------
	// Writes the text for the last error into text, no longer than text already is, and returns the error.
	internal static int ErrorEx(ref string text)
	{
		string popis = PopisChyby(ErrorKod);
		if (text != null) text = popis.Length > text.Length ? popis.Substring(0, text.Length) : popis;
		return ErrorKod;
	}

	private static string PopisChyby(int kod)
	{
		switch (kod)
		{
		case 0: return "Bez chyby";
		case -1: return "Funkce UnLock selhala";
		case 1: return "Nelze najít soubor GiveIo.sys, nebo nelze otevřít ovladač giveio.sys";
		case 2: return "Nejde nainstalovat GiveIo.sys, nebo je špatná adresa";
		case 3: return "Nejde spustit GiveIo.sys, nebo je indikována chyba z předchozí činnosti funkce OpenPort";
		case 4: return "Nejde otevřít OpenSCManager";
		case 12: return "Funkce DriverStart hlásí: ERROR_FILE_NOT_FOUND";
		case 13: return "Funkce DriverStart hlásí: ERROR_PATH_NOT_FOUND";
		case 1056: return "Instance této služby je již spuštěna";
		case 1072: return "Zadané zařízení je určeno na odstranění";
		case 1073: return "Zadaná služba již existuje";
		default: return "Neznámá chyba";
		}
	}

	// Waits delka milliseconds.
	internal static int Wait(short delka)
	{
		Thread.Sleep(delka);
		return 0;
	}

	// Waits delka microseconds.
	internal static int WaitEx(short delka)
	{
		Stopwatch hodiny = Stopwatch.StartNew();
		while (hodiny.Elapsed.TotalMilliseconds * 1000 < delka) { }
		return 0;
	}
}
