/*
 * Drives UnLock_, OpenPort and the register reads and writes against the stubbed ports.txt
 * machine, and Dispose runs Lock_ afterwards. The expected results assume that ports.txt lists
 * lpt1 and com1 with the resources asserted here and has no lpt2. After an OpenPort that fails,
 * the next call only returns 4, so the order of calls in these tests matters.
 */
using System;
using Xunit;

public class PortTests : IDisposable
{
	// The demo's PORT_CONFIG, as it hands it to the library.
	internal struct PortConfig
	{
		public int DMA, IRQ, Type_Port, adress, range;
		/// <summary>
		/// By default a string field marshals as a pointer to ANSI text, which matches the sbyte*
		/// port of PORT_CONFIG.
		/// </summary>
		public string port;
	}

	public PortTests()
	{
		Module1.ErrorKodOpenPort = 0;
	}

	public void Dispose()
	{
		DriverTests.ReturnCode code = new DriverTests.ReturnCode();
		Module1.Lock_(ref code);
	}

	[Fact]
	public void DemoSequence()
	{
		DriverTests.ReturnCode code = new DriverTests.ReturnCode();
		Assert.Equal(0, Module1.UnLock_());

		PortConfig config = new PortConfig { port = "LPT1" };
		Assert.Equal(0, Module1.OpenPort(ref config));
		// range 0 leaves the address at the base, 0x378. Read_Data then gives back the 1 just
		// written, because the stub's registers keep the last byte.
		Assert.Equal(new PortConfig { DMA = 3, IRQ = 7, Type_Port = 4, adress = 0x378, port = "LPT1" }, config);
		Assert.Equal(0x378, Module1.Write_Data(1));
		Assert.Equal(1, Module1.Read_Data());
		// The status register is base + 1, so 0x379.
		Assert.Equal(0x379, Module1.Write_Status(0x5A));
		Assert.Equal(0x5A, Module1.Read_Status());
		Assert.Equal(0, Module1.Error_());

		config = new PortConfig { port = "Com1" };
		Assert.Equal(0, Module1.OpenPort(ref config));
		Assert.Equal(new PortConfig { DMA = -1, IRQ = 4, Type_Port = -1, adress = 0x3F8, port = "Com1" }, config);

		config = new PortConfig { port = "Lpt2" };
		// No lpt2 in ports.txt gives 2, with IRQ, DMA and type set to -1 and the address set to 0.
		Assert.Equal(2, Module1.OpenPort(ref config));
		Assert.Equal(new PortConfig { DMA = -1, IRQ = -1, Type_Port = -1, adress = 0, port = "Lpt2" }, config);

		Assert.Equal(0u, Module1.Lock_(ref code));
	}

	[Fact]
	public void OpenPortCodes()
	{
		PortConfig config = new PortConfig { port = "LPT1" };
		// Before UnLock_ no device is open, so OpenPort gives 5.
		Assert.Equal(5, Module1.OpenPort(ref config));
		Assert.Equal(0, Module1.UnLock_());

		config = new PortConfig { port = "lpt0" };
		// lpt0 fails the pattern, which allows only the digits 1 to 9. The failure also clears the
		// open port, so Write_Data then gives -1.
		Assert.Equal(3, Module1.OpenPort(ref config));
		Assert.Equal(-1, Module1.Write_Data(1));
		Assert.Equal(3, Module1.Error_());
		config = new PortConfig { port = "LPT1" };
		// The failed call left ErrorKodOpenPort at -1, so this call gives 4 and only resets it,
		// whatever its arguments.
		Assert.Equal(4, Module1.OpenPort(ref config));

		config = new PortConfig { port = "LPT1", range = 8 };
		// range 8 lies outside 0 to 7 and gives 1; the retry then gives 4 as above.
		Assert.Equal(1, Module1.OpenPort(ref config));
		Assert.Equal(4, Module1.OpenPort(ref config));

		config = new PortConfig { port = "LPT1", range = 7 };
		// 0x378 + 7 = 0x37F becomes the address, and range comes back as 0.
		Assert.Equal(0, Module1.OpenPort(ref config));
		Assert.Equal(0x37F, config.adress);
		Assert.Equal(0, config.range);
		Assert.Equal(0x37F, Module1.Write_Data(1));
	}

	[Fact]
	public void ErrorExKeepsToTheLengthItIsGiven()
	{
		// A write made before UnLock_ leaves error 1.
		Module1.Write_Data(1);
		string whole = new string(' ', 500);
		string cut = "12345";
		// 500 spaces are longer than the message, so the whole message comes back; "12345" keeps
		// only its first five characters.
		Assert.Equal(1, Module1.ErrorEx(ref whole));
		Assert.Equal(1, Module1.ErrorEx(ref cut));
		Assert.True(whole.Length > 5 && whole.Trim() == whole);
		Assert.Equal(whole.Substring(0, 5), cut);
	}
}
