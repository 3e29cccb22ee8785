// Stand-in for the Windows and C run-time calls that wwio.dll made, which these machines don't have.
// A handle is a GCHandle of the object behind it; named mutexes are .NET's Mutex.
using System;
using System.Runtime.InteropServices;
using System.Threading;

internal partial class Module1
{
	private const int ERROR_INVALID_HANDLE = 6;
	private static int lastError;

	private static unsafe void* NewHandle(object target)
	{
		return (void*)GCHandle.ToIntPtr(GCHandle.Alloc(target));
	}

	private static unsafe object HandleTarget(void* h)
	{
		if (h == null || h == (void*)-1) return null;
		return GCHandle.FromIntPtr((IntPtr)h).Target;
	}

	internal static unsafe int CloseHandle(void* hObject)
	{
		object target = HandleTarget(hObject);
		if (target == null)
		{
			lastError = ERROR_INVALID_HANDLE;
			return 0;
		}
		(target as IDisposable)?.Dispose();
		GCHandle.FromIntPtr((IntPtr)hObject).Free();
		return 1;
	}

	/// <summary>
	/// Returns one value shared by all threads, unlike Windows' GetLastError, which keeps the last
	/// error for each thread.
	/// </summary>
	internal static int GetLastError()
	{
		return lastError;
	}

	internal static unsafe void* CreateMutex(void* lpMutexAttributes, int bInitialOwner, string lpName)
	{
		bool createdNew;
		Mutex mutex = new Mutex(bInitialOwner != 0, lpName, out createdNew);
		lastError = createdNew ? 0 : 183; // ERROR_ALREADY_EXISTS
		return NewHandle(mutex);
	}

	internal static unsafe void* OpenMutex(uint dwDesiredAccess, int bInheritHandle, string lpName)
	{
		Mutex mutex;
		if (!Mutex.TryOpenExisting(lpName, out mutex))
		{
			lastError = ERROR_FILE_NOT_FOUND;
			return null;
		}
		return NewHandle(mutex);
	}

	internal static unsafe int ReleaseMutex(void* hMutex)
	{
		try
		{
			((Mutex)HandleTarget(hMutex)).ReleaseMutex();
			return 1;
		}
		catch (ApplicationException)
		{
			lastError = 288; // ERROR_NOT_OWNER
			return 0;
		}
	}

	internal static unsafe uint wcslen(char* str)
	{
		uint n = 0;
		while (str[n] != '\0') n++;
		return n;
	}
}
