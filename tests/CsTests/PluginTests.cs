/*
 * These tests drive the host through console script lines with Session.Run, then check its printed
 * output, the message boxes it shows and the files the plugins leave in the panel folder. The
 * constructor runs before each test, so every test starts from freshly copied plugin DLLs, no
 * FarNet.config and a new empty panel. Write seeds the panel with files whose bytes count upward,
 * so split pieces can be compared with the source byte by byte. Menu entries are picked by
 * Session.Choose, which reads the item's number from the menu printed last.
 */
using System;
using System.IO;
using System.Linq;
using TestKit;
using Xunit;

namespace CsTests
{
	/// <summary>
	/// The C# plugins HelloFromCs and SplitAndMail, and js4far's ScriptRunner.
	/// </summary>
	public class PluginTests
	{
		public PluginTests()
		{
			Session.Reset();
		}

		private static string Write(string name, int bytes)
		{
			// The byte cast wraps, so byte 256 holds 0 again and any length is allowed.
			File.WriteAllBytes(Path.Combine(Session.Panel, name), Enumerable.Range(0, bytes).Select(i => (byte)i).ToArray());
			return name;
		}

		[Fact]
		public void HelloFromCsGreetsAndShowsTheLongNameOfTheCurrentItem()
		{
			Write("a.txt", 3);
			Session s = Session.Run("current a.txt", "F11", Session.Choose("Hello from C#, " + DispatcherTests.User + "!"),
				"current missing.txt", "F11", Session.Choose("Hello from C#, " + DispatcherTests.User + "!"));
			Assert.Contains("== C#.NET (1) ==\nHello from C#, " + DispatcherTests.User + "!\n", s.Output);
			// For a name with no file behind it, only LongName is expected to come back empty.
			Assert.Equal(new[] { "GetLongName Test: Name=a.txt\nAltName=\nLongName=a.txt", "GetLongName Test: Name=missing.txt\nAltName=\nLongName=" }, s.MessageBoxes);
		}

		[Fact]
		public void SplitAndMailSplitsIntoPiecesOfTheGivenSizeAndWritesTheMergeScripts()
		{
			Write("big.bin", 150000);
			Session s = Session.Run("sm:big.bin 56K");
			Assert.Contains("== Your files: ==\n_part_.001\n_part_.002\n_part_.003\n_merge_.bat\n_ren_.js\n[ Ob ]\n", s.Output);
			// 56K is 56 * 1024 = 57344 bytes, and 150000 - 2 * 57344 leaves 35312 for the third
			// piece.
			Assert.Equal(new long[] { 57344, 57344, 35312 }, new[] { "001", "002", "003" }.Select(n => new FileInfo(Path.Combine(Session.Panel, "_part_." + n)).Length));
			Assert.Equal(File.ReadAllBytes(Path.Combine(Session.Panel, "big.bin")),
				new[] { "001", "002", "003" }.SelectMany(n => File.ReadAllBytes(Path.Combine(Session.Panel, "_part_." + n))));
			Assert.Contains("copy /b _whole_ + _part_.003 _whole_", File.ReadAllText(Path.Combine(Session.Panel, "_merge_.bat")));
			Assert.Contains("big.bin", File.ReadAllText(Path.Combine(Session.Panel, "_ren_.js")));
		}

		[Fact]
		public void SplitAndMailTakesTheCurrentFileFromDotAndFromItsMenuEntry()
		{
			Write("cur.bin", 70000);
			// The first run splits the current file named by "."; the menu run finds _part_.001
			// taken, and the test expects its pieces under _part_01.
			Session s = Session.Run("current cur.bin", "sm:. 60000", "F11", DispatcherTests.DotNetPlugins, Session.Choose("Split File"));
			Assert.Contains("== Your files: ==\n_part_.001\n_part_.002\n_merge_.bat", s.Output);
			Assert.Contains("== Your files: ==\n_part_01.001\n_part_01.002\n_merge_.bat", s.Output);
		}

		[Fact]
		public void SplitAndMailReportsUsageMissingFilesAndFilesTooSmall()
		{
			Write("small.bin", 1000);
			// A 2M piece exceeds the 1000-byte file, while a piece of 1 byte is refused as too
			// small.
			Session s = Session.Run("sm:", "sm:none.bin", "sm:small.bin 2M", "sm:small.bin 1");
			Assert.Contains("== Splitter.Net usage ==\nsm:FileToSplit | \".\"  [SizeOfPiece]\n", s.Output);
			Assert.Contains("== Splitter.Net ==\n\"none.bin\" isn't file or not found\n", s.Output);
			Assert.Contains("== Nothing To Do ==\nFile size too small\n", s.Output);
			Assert.Contains("== Nothing To Do ==\nSize of piece too small\n", s.Output);

			Write("_part_.001", 0);
			// Together with _part_.001, this takes every name up to _part_99, so the split is
			// expected to stop before writing pieces.
			for (int i = 1; i < 100; i++) Write("_part_" + i.ToString("00") + ".001", 0);
			s = Session.Run("sm:small.bin 600");
			Assert.Contains("== Splitter.Net ==\n", s.Output);
			Assert.Contains("_part_99.001", s.Output);
			Assert.DoesNotContain("Your files:", s.Output);
		}

		[Fact]
		public void SplitAndMailWritesItsConfigWhenMissingAndTakesItsNameAndPrefixFromIt()
		{
			string config = Path.Combine(Session.PluginsDir, "SplitAndMail.config");
			// Reset removed Plugins/ with any config, so a run with no lines makes the plugin
			// write its defaults.
			Session.Run();
			Assert.Contains("<NameInMenu>Split File</NameInMenu>", File.ReadAllText(config));
			File.WriteAllText(config, "<?xml version=\"1.0\"?><cfg DefaultSizeOfPiece=\"1K\" Prefix=\"cut\" ShowInMenu=\"false\" CurrentFileSymbol=\"@\">"
				+ "<NameInMenu>Cut File</NameInMenu></cfg>");
			Write("k.bin", 1500);
			Session s = Session.Run("cut:", "current k.bin", "F11", DispatcherTests.DotNetPlugins, Session.Choose("Cut File"));
			Assert.Contains("== Splitter.Net usage ==\ncut:FileToSplit | \"@\"  [SizeOfPiece]\n", s.Output);
			// With DefaultSizeOfPiece at 1K, the 1500-byte file splits into 1024 and 476 bytes.
			Assert.Contains("== Your files: ==\n_part_.001\n_part_.002\n", s.Output);
		}

		[Fact]
		public void ScriptRunnerShowsAScriptErrorInAHostMessage()
		{
			StringWriter output = new StringWriter();
			// The unclosed call cannot be parsed, so Execute reports the JavaScriptException
			// through the host's message.
			new js4far.ScriptRunner(new Host.Far(new StringReader(""), output), "Far.Msg(").Execute();
			string[] lines = output.ToString().Split('\n');
			Assert.Equal("== Error! ==", lines[0]);
			Assert.Contains("JavaScriptException", lines[1]);
			// The output ends with a newline, so the last split element is empty and the button
			// line is second to last.
			Assert.Equal("[ Ob ]", lines[lines.Length - 2]);
		}
	}
}
