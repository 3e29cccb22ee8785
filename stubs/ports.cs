// Stand-in for the PC's ports, which these machines don't have: the machine has the ports listed in
// ports.txt beside the program (PortResources), and the eight registers of each keep the last byte written (_inp, _outp).
using System;
using System.Collections.Generic;
using System.IO;

internal partial class Module1
{
	private static readonly Dictionary<int, byte> registers = new Dictionary<int, byte>();

	private static IEnumerable<string[]> MachinePorts()
	{
		foreach (string line in File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ports.txt")))
		{
			string[] columns = line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
			if (columns.Length == 5 && !line.StartsWith("#")) yield return columns;
		}
	}

	// The machine's port of that name: base address, IRQ, DMA and type; null when it has none.
	internal static int[] PortResources(string name)
	{
		foreach (string[] port in MachinePorts())
		{
			if (string.Equals(port[0], name, StringComparison.OrdinalIgnoreCase))
				return new[] { Convert.ToInt32(port[1], 16), int.Parse(port[2]), int.Parse(port[3]), int.Parse(port[4]) };
		}
		return null;
	}

	private static bool IsPortRegister(int address)
	{
		foreach (string[] port in MachinePorts())
		{
			int baseAddress = Convert.ToInt32(port[1], 16);
			if (address >= baseAddress && address < baseAddress + 8) return true;
		}
		return false;
	}

	internal static int _inp(ushort port)
	{
		if (!IsPortRegister(port)) return 0xFF;
		byte value;
		return registers.TryGetValue(port, out value) ? value : 0;
	}

	internal static int _outp(ushort port, int databyte)
	{
		if (IsPortRegister(port)) registers[port] = (byte)databyte;
		return databyte;
	}
}
