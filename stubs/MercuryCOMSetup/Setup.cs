// Stand-in for MercuryCOM.exe, the program of the offline driver of part 027's registers, which 027 runs from
// <working folder>/Third Party Drivers/Incotex before it makes the driver's COM class: on Windows its start
// registers that COM server. There is no COM here (the class, stubs/MercuryCOM, is found without registration),
// so it registers nothing and exits at once.
namespace MercuryCOMSetup
{
	public static class Setup
	{
		private static int Main()
		{
			return 0;
		}
	}
}
