internal partial class Module1
{
	// The giveio device; null until UnLock_ opens it, and again after Lock_.
	internal static unsafe void* hPametoveMisto;
	// The lock that keeps a second program off the driver.
	internal static unsafe void* hMutex;

	private const string NazevZamku = "wwio";
	private const uint SYNCHRONIZE = 0x00100000;

	// Returns 1 while the lock exists, else 0.
	internal static unsafe int Kontrola_list_reg()
	{
		void* h = OpenMutex(SYNCHRONIZE, 0, NazevZamku);
		if (h == null) return 0;
		CloseHandle(h);
		return 1;
	}
}
