// Stand-in for READRP.EXE, the card-reading program RenveVio runs: writes one line built from its arguments.
using System;

namespace READRP
{
	class Program
	{
		static int Main(string[] args)
		{
			Console.WriteLine("READRP " + String.Join(" ", args));
			return 0;
		}
	}
}
