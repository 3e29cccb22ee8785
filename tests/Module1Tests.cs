/*
 * Checks the parts of Module1 that need no driver: reads and writes made before UnLock_,
 * CopyString's limit of 255 characters, and ConvertH.ToHexString.
 */
using Xunit;

// The tests share Module1's static state.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class Module1Tests
{
	public Module1Tests()
	{
		Module1.ErrorKodOpenPort = 0;
	}

	[Fact]
	public void ReadsAndWritesBeforeUnlockReportError1()
	{
		// With no device open, writes give -1 and reads give 0, and each leaves error 1.
		Assert.Equal(-1, Module1.Write(0x378, 1));
		Assert.Equal(1, Module1.Error_());
		Assert.Equal(-1, Module1.Write_Data(1));
		Assert.Equal(1, Module1.Error_());
		Assert.Equal(0, Module1.Read(0x378));
		Assert.Equal(1, Module1.Error_());
		Assert.Equal(0, Module1.Read_Data());
		Assert.Equal(1, Module1.Error_());
	}

	[Fact]
	public unsafe void CopyStringCutsALongSourceAndTerminatesIt()
	{
		Module1.PORT_CONFIG_CHAR port;
		// 255 characters plus the terminator fill the 256-char buffer and give 1; 300 characters
		// give -1, yet the first 255 are still copied and terminated.
		fixed (char* source = new string('a', 255))
			Assert.Equal(1, Module1.CopyString(port.port, source));
		fixed (char* source = new string('b', 300))
			Assert.Equal(-1, Module1.CopyString(port.port, source));
		Assert.Equal(new string('b', 255), new string(port.port));
	}

	[Fact]
	public void ToHexStringGivesTheDigitsOfNegativeNumbers()
	{
		Assert.Equal("0x378", ConvertH.ToHexString(0x378));
		// -1 comes out as its full 32-bit two's-complement digits.
		Assert.Equal("0xFFFFFFFF", ConvertH.ToHexString(-1));
	}
}
