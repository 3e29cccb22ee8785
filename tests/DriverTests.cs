/*
 * Runs the driver's life cycle against the stubbed service manager: UnLock_ installs, starts and
 * opens giveio and takes the lock, Existing_Driver reports on it, and Lock_ stops and removes it.
 * Dispose runs Lock_ after each test, so a device that UnLock_ left open is closed and its service
 * is gone before the next test. Where the device is already closed, that Lock_ only returns flags
 * and changes nothing.
 */
using System;
using System.IO;
using Xunit;

public class DriverTests : IDisposable
{
	// The demo's structures, as it hands them to the library.
	internal struct ExistingDriver
	{
		public uint DriverInstall, DriverStart;
	}

	internal struct ReturnCode
	{
		/// <summary>
		/// Each bool marshals as a four-byte BOOL by default, so the seven 0 or 1 ints that Lock_
		/// writes land in these fields in order, bit 0 through bit 6.
		/// </summary>
		public bool r_OpenSCManager, r_DriverStop, r_DriverRemove, r_RegDeleteKey, r_Existing_Driver, r_UnLock, r_Lock;
	}

	public DriverTests()
	{
		Module1.ErrorKodOpenPort = 0;
	}

	public void Dispose()
	{
		ReturnCode code = new ReturnCode();
		Module1.Lock_(ref code);
	}

	[Fact]
	public void UnLockOpensTheDriverAndLockRemovesIt()
	{
		// Starting at 9 shows that Existing_Driver really wrote the zeros asserted below.
		ExistingDriver driver = new ExistingDriver { DriverInstall = 9, DriverStart = 9 };
		ReturnCode code = new ReturnCode();
		Assert.Equal(0, Module1.UnLock_());
		Assert.Equal(0, Module1.Error_());
		Assert.Equal(1, Module1.Existing_Driver(ref driver));
		Assert.Equal(0u, driver.DriverInstall);
		Assert.Equal(0u, driver.DriverStart);
		Assert.Equal(0x378, Module1.Write(0x378, 1));
		Assert.Equal(0, Module1.Error_());

		// The lock keeps a second UnLock_ off the driver.
		Assert.Equal(-1, Module1.UnLock_());
		Assert.Equal(-1, Module1.Error_());

		Assert.Equal(0u, Module1.Lock_(ref code));
		Assert.Equal(new ReturnCode(), code);
		// RegDeleteKey removed the service from the table, so Existing_Driver now finds none.
		Assert.Equal(0, Module1.Existing_Driver(ref driver));
		Assert.Equal(0, Module1.Kontrola_list_reg());
		Assert.Equal(-1, Module1.Write(0x378, 1));
		Assert.Equal(1, Module1.Error_());
	}

	[Fact]
	public void SecondLockGives96()
	{
		ReturnCode code = new ReturnCode();
		Assert.Equal(0, Module1.UnLock_());
		Assert.Equal(0u, Module1.Lock_(ref code));
		// 96 is 32, because the device is already closed, plus 64, because Lock_ ran since
		// UnLock_; these are bits 5 and 6, so r_UnLock and r_Lock are set.
		Assert.Equal(96u, Module1.Lock_(ref code));
		Assert.Equal(new ReturnCode { r_UnLock = true, r_Lock = true }, code);
	}

	[Fact]
	public unsafe void ServiceLeftInstalledIsOnlyAWarning()
	{
		// With giveio already installed, UnLock_'s CreateService fails with 1073, and UnLock_
		// opens and starts the existing service instead. It still returns 0, while Error_ and
		// DriverInstall keep the 1073.
		void* manager = Module1.OpenSCManager(null, null, 0);
		Module1.CloseServiceHandle(Module1.CreateService(manager, "giveio", "giveio", 0, 1, 3, 1,
			Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "giveio.sys"), null, null, null, null, null));
		Module1.CloseServiceHandle(manager);
		ExistingDriver driver = new ExistingDriver();

		Assert.Equal(0, Module1.UnLock_());
		Assert.Equal(1073, Module1.Error_());
		Assert.Equal(1, Module1.Existing_Driver(ref driver));
		Assert.Equal(1073u, driver.DriverInstall);
		Assert.Equal(0u, driver.DriverStart);
	}

	[Fact]
	public void UnLockWithoutGiveioSysFails()
	{
		string giveio = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "giveio.sys");
		// The finally moves the file back, so the other tests still find giveio.sys.
		File.Move(giveio, giveio + ".away");
		try
		{
			Assert.Equal(-1, Module1.UnLock_());
			Assert.Equal(1, Module1.Error_());
		}
		finally
		{
			File.Move(giveio + ".away", giveio);
		}
	}
}
