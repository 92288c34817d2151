// Stand-in for the maker's ScaleUploader.exe (part of its Device Test Tool), which part 033 runs to program
// shop scales. It is not the uploader and drives no scale: run as "ScaleUploader.exe <server name>" from the
// tool's folder (<common application data>/Telbebex/Device Test Tool, where it is installed by copying
// out/ScaleUploader.exe), it takes the items that the caller left in items.csv beside it and keeps them:
// it appends each line to Scales/<server name>.csv beside it. Exit code 0, or 1 (message on stderr) when
// items.csv is missing or no server name is given.
using System;
using System.IO;
using System.Text;

namespace ScaleUploader
{
	public static class Uploader
	{
		private static int Main(string[] args)
		{
			string folder = AppDomain.CurrentDomain.BaseDirectory;
			string items = Path.Combine(folder, "items.csv");
			if (args.Length < 1 || args[0].Trim() == "")
			{
				Console.Error.WriteLine("usage: ScaleUploader <server name>");
				return 1;
			}
			if (!File.Exists(items))
			{
				Console.Error.WriteLine("no items: " + items);
				return 1;
			}
			string scales = Path.Combine(folder, "Scales");
			Directory.CreateDirectory(scales);
			string name = args[0];
			foreach (char c in Path.GetInvalidFileNameChars()) name = name.Replace(c, '_');
			File.AppendAllText(Path.Combine(scales, name + ".csv"), File.ReadAllText(items, Encoding.UTF8), new UTF8Encoding(false));
			return 0;
		}
	}
}
