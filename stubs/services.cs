// Stand-in for Windows' service manager, the services' registry keys and the giveio driver, which these
// machines don't have: an in-memory table of services. A service's key goes with it; its device
// (\\.\NAME) opens while it runs, and it starts only when its driver file exists.
using System;
using System.Collections.Generic;
using System.IO;

internal partial class Module1
{
	private const int ERROR_SERVICE_DOES_NOT_EXIST = 1060;
	private const int ERROR_SERVICE_NOT_ACTIVE = 1062;

	private sealed class Service
	{
		public string BinaryPath;
		public bool Running, MarkedForDelete;
	}

	private static readonly Dictionary<string, Service> services = new Dictionary<string, Service>(StringComparer.OrdinalIgnoreCase);

	/// <summary>
	/// Ignores its arguments and always returns a handle here, unlike Windows' OpenSCManager, which
	/// returns null when the caller lacks the rights it asks for.
	/// </summary>
	internal static unsafe void* OpenSCManager(string lpMachineName, string lpDatabaseName, uint dwDesiredAccess)
	{
		return NewHandle(services);
	}

	internal static unsafe int CloseServiceHandle(void* hSCObject)
	{
		return CloseHandle(hSCObject);
	}

	internal static unsafe void* CreateService(void* hSCManager, string lpServiceName, string lpDisplayName, uint dwDesiredAccess,
		uint dwServiceType, uint dwStartType, uint dwErrorControl, string lpBinaryPathName, string lpLoadOrderGroup,
		uint* lpdwTagId, string lpDependencies, string lpServiceStartName, string lpPassword)
	{
		Service service;
		if (services.TryGetValue(lpServiceName, out service))
		{
			lastError = service.MarkedForDelete ? ERROR_SERVICE_MARKED_FOR_DELETE : ERROR_SERVICE_EXISTS;
			return null;
		}
		services[lpServiceName] = service = new Service { BinaryPath = lpBinaryPathName };
		return NewHandle(service);
	}

	internal static unsafe void* OpenService(void* hSCManager, string lpServiceName, uint dwDesiredAccess)
	{
		Service service;
		if (!services.TryGetValue(lpServiceName, out service))
		{
			lastError = ERROR_SERVICE_DOES_NOT_EXIST;
			return null;
		}
		return NewHandle(service);
	}

	// Gives the service behind a handle, or null with ERROR_INVALID_HANDLE.
	private static unsafe Service ServiceOf(void* hService)
	{
		Service service = HandleTarget(hService) as Service;
		if (service == null) lastError = ERROR_INVALID_HANDLE;
		return service;
	}

	internal static unsafe int StartService(void* hService, uint dwNumServiceArgs, string[] lpServiceArgVectors)
	{
		Service service = ServiceOf(hService);
		if (service == null) return 0;
		if (service.Running)
		{
			lastError = ERROR_SERVICE_ALREADY_RUNNING;
			return 0;
		}
		if (!File.Exists(service.BinaryPath))
		{
			lastError = ERROR_FILE_NOT_FOUND;
			return 0;
		}
		service.Running = true;
		return 1;
	}

	/// <summary>
	/// Stops any running service whatever dwControl asks and leaves lpServiceStatus unwritten,
	/// whereas Windows' ControlService fills in the SERVICE_STATUS it is given.
	/// </summary>
	internal static unsafe int ControlService(void* hService, uint dwControl, uint* lpServiceStatus)
	{
		Service service = ServiceOf(hService);
		if (service == null) return 0;
		if (!service.Running)
		{
			lastError = ERROR_SERVICE_NOT_ACTIVE;
			return 0;
		}
		service.Running = false;
		return 1;
	}

	/// <summary>
	/// Only marks the service, which stays in the table until RegDeleteKey removes it; Windows
	/// deletes a marked service once it is stopped and its handles are closed.
	/// </summary>
	internal static unsafe int DeleteService(void* hService)
	{
		Service service = ServiceOf(hService);
		if (service == null) return 0;
		if (service.MarkedForDelete)
		{
			lastError = ERROR_SERVICE_MARKED_FOR_DELETE;
			return 0;
		}
		service.MarkedForDelete = true;
		return 1;
	}

	// Deletes a service's key, SYSTEM\CurrentControlSet\Services\NAME, and so the service.
	internal static unsafe int RegDeleteKey(void* hKey, string lpSubKey)
	{
		const string servicesKey = @"SYSTEM\CurrentControlSet\Services\";
		bool deleted = hKey == HKEY_LOCAL_MACHINE && lpSubKey.StartsWith(servicesKey, StringComparison.OrdinalIgnoreCase)
			&& services.Remove(lpSubKey.Substring(servicesKey.Length));
		return deleted ? 0 : ERROR_FILE_NOT_FOUND;
	}

	// Opens a running service's device, \\.\NAME.
	internal static unsafe void* CreateFile(string lpFileName, uint dwDesiredAccess, uint dwShareMode, void* lpSecurityAttributes,
		uint dwCreationDisposition, uint dwFlagsAndAttributes, void* hTemplateFile)
	{
		Service service;
		if (lpFileName.StartsWith(@"\\.\") && services.TryGetValue(lpFileName.Substring(4), out service) && service.Running)
			return NewHandle(service);
		lastError = ERROR_FILE_NOT_FOUND;
		return INVALID_HANDLE_VALUE;
	}
}
