using System;
using System.IO;
using System.Runtime.InteropServices;

internal partial class Module1
{
	// The giveio device; null until UnLock_ opens it, and again after Lock_.
	internal static unsafe void* hPametoveMisto;
	// The lock that keeps a second program off the driver.
	internal static unsafe void* hMutex;

	private const string NazevZamku = "wwio";
	private const string NazevOvladace = "giveio";
	private const uint SYNCHRONIZE = 0x00100000;
	private const uint SC_MANAGER_ALL_ACCESS = 0xF003F;
	private const uint SERVICE_ALL_ACCESS = 0xF01FF;
	private const uint SERVICE_KERNEL_DRIVER = 1;
	private const uint SERVICE_DEMAND_START = 3;
	private const uint SERVICE_ERROR_NORMAL = 1;
	private const uint SERVICE_CONTROL_STOP = 1;
	private const uint GENERIC_READ = 0x80000000;
	private const uint OPEN_EXISTING = 3;
	private const uint FILE_ATTRIBUTE_NORMAL = 0x80;
	private const int ERROR_FILE_NOT_FOUND = 2;
	private const int ERROR_PATH_NOT_FOUND = 3;
	private const int ERROR_SERVICE_ALREADY_RUNNING = 1056;
	private const int ERROR_SERVICE_MARKED_FOR_DELETE = 1072;
	private const int ERROR_SERVICE_EXISTS = 1073;
	private static readonly unsafe void* INVALID_HANDLE_VALUE = (void*)-1;
	private static readonly unsafe void* HKEY_LOCAL_MACHINE = (void*)0x80000002u;

	private struct EXISTING_DRIVER
	{
		public uint DriverInstall, DriverStart;
	}

	// What CreateService and StartService left in GetLastError during UnLock_, 0 when they worked.
	private static uint DriverInstall, DriverStart;
	// Lock_ was called since the last UnLock_.
	private static bool LockProveden;

	// Returns 1 while the lock exists, else 0.
	internal static unsafe int Kontrola_list_reg()
	{
		void* h = OpenMutex(SYNCHRONIZE, 0, NazevZamku);
		if (h == null) return 0;
		CloseHandle(h);
		return 1;
	}

	// Hands the caller's structure to a call in its native C layout, as P/Invoke did, and copies it back.
	private static int NativniStruktura<T>(ref T struktura, Func<IntPtr, int> volani) where T : struct
	{
		IntPtr p = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(T)));
		Marshal.StructureToPtr(struktura, p, false);
		int rnt = volani(p);
		struktura = (T)Marshal.PtrToStructure(p, typeof(T));
		Marshal.DestroyStructure(p, typeof(T));
		Marshal.FreeHGlobal(p);
		return rnt;
	}

	//-----------------------------------------------------------------------------
	// Installs and starts giveio.sys and opens it, so that the ports can be used. Returns 0, else -1;
	// Error_() tells why, or gives the warning 1073 or 1056 after a 0.
	internal static unsafe int UnLock_()
	{
		ErrorKod = 0;
		string cesta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "giveio.sys");
		if (!File.Exists(cesta))
		{
			ErrorKod = 1;
			return -1;
		}
		if (Kontrola_list_reg() == 1)
		{
			ErrorKod = -1;
			return -1;
		}
		void* hSCManager = OpenSCManager(null, null, SC_MANAGER_ALL_ACCESS);
		if (hSCManager == null)
		{
			ErrorKod = 4;
			return -1;
		}
		void* hService = CreateService(hSCManager, NazevOvladace, NazevOvladace, SERVICE_ALL_ACCESS, SERVICE_KERNEL_DRIVER,
			SERVICE_DEMAND_START, SERVICE_ERROR_NORMAL, cesta, null, null, null, null, null);
		DriverInstall = hService == null ? (uint)GetLastError() : 0;
		if (DriverInstall == ERROR_SERVICE_EXISTS)
		{
			ErrorKod = ERROR_SERVICE_EXISTS;
			hService = OpenService(hSCManager, NazevOvladace, SERVICE_ALL_ACCESS);
		}
		else if (hService == null)
		{
			ErrorKod = DriverInstall == ERROR_SERVICE_MARKED_FOR_DELETE ? ERROR_SERVICE_MARKED_FOR_DELETE : 2;
			CloseServiceHandle(hSCManager);
			return -1;
		}
		DriverStart = StartService(hService, 0, null) != 0 ? 0 : (uint)GetLastError();
		CloseServiceHandle(hService);
		CloseServiceHandle(hSCManager);
		switch (DriverStart)
		{
		case 0:
			break;
		case ERROR_SERVICE_ALREADY_RUNNING:
			ErrorKod = ERROR_SERVICE_ALREADY_RUNNING;
			break;
		case ERROR_FILE_NOT_FOUND:
			ErrorKod = 12;
			return -1;
		case ERROR_PATH_NOT_FOUND:
			ErrorKod = 13;
			return -1;
		default:
			ErrorKod = 3;
			return -1;
		}
		hPametoveMisto = CreateFile(@"\\.\giveio", GENERIC_READ, 0, null, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, null);
		if (hPametoveMisto == INVALID_HANDLE_VALUE)
		{
			hPametoveMisto = null;
			ErrorKod = -1;
			return -1;
		}
		hMutex = CreateMutex(null, 1, NazevZamku);
		LockProveden = false;
		return 0;
	}

	// Returns 1 when the giveio service exists, else 0, and hands on what CreateService and StartService
	// left during UnLock_.
	internal static unsafe int Existing_Driver<T>(ref T ExistingDriver) where T : struct
	{
		return NativniStruktura(ref ExistingDriver, p => Existing_Driver((EXISTING_DRIVER*)p));
	}

	private static unsafe int Existing_Driver(EXISTING_DRIVER* ExistingDriver)
	{
		ExistingDriver->DriverInstall = DriverInstall;
		ExistingDriver->DriverStart = DriverStart;
		void* hSCManager = OpenSCManager(null, null, SC_MANAGER_ALL_ACCESS);
		if (hSCManager == null) return 0;
		void* hService = OpenService(hSCManager, NazevOvladace, SERVICE_ALL_ACCESS);
		CloseServiceHandle(hSCManager);
		if (hService == null) return 0;
		CloseServiceHandle(hService);
		return 1;
	}

	// Stops and removes giveio.sys and frees the lock. Returns the bits of RETURN_CODE (0 to 6 in the order
	// of Lock_Hlaseni) and sets them in the caller's structure too.
	internal static unsafe uint Lock_<T>(ref T ReturnCode) where T : struct
	{
		return (uint)NativniStruktura(ref ReturnCode, p => (int)Lock_((int*)p));
	}

	private static unsafe uint Lock_(int* ReturnCode)
	{
		uint rnt = 0;
		if (hPametoveMisto == null) rnt |= 32;
		if (LockProveden) rnt |= 64;
		if (rnt == 0)
		{
			LockProveden = true;
			CloseHandle(hPametoveMisto);
			hPametoveMisto = null;
			void* hSCManager = OpenSCManager(null, null, SC_MANAGER_ALL_ACCESS);
			if (hSCManager == null) rnt |= 1;
			else
			{
				EXISTING_DRIVER driver;
				if (Existing_Driver(&driver) != 1) rnt |= 16;
				void* hService = OpenService(hSCManager, NazevOvladace, SERVICE_ALL_ACCESS);
				uint* status = stackalloc uint[7]; // SERVICE_STATUS
				if (ControlService(hService, SERVICE_CONTROL_STOP, status) == 0) rnt |= 2;
				if (DeleteService(hService) == 0) rnt |= 4;
				CloseServiceHandle(hService);
				CloseServiceHandle(hSCManager);
			}
			if (RegDeleteKey(HKEY_LOCAL_MACHINE, @"SYSTEM\CurrentControlSet\Services\giveio") != 0) rnt |= 8;
			Delete_list_reg();
			fixed (PORT_CONFIG_CHAR* port = &CurrentPortData) CopyStrucNull(port);
		}
		for (int i = 0; i < 7; i++) ReturnCode[i] = (int)(rnt >> i) & 1;
		return rnt;
	}
}
