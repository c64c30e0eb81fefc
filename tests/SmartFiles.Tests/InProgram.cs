using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SmartFiles.Tests
{
	/// <summary>
	/// Runs a test's body in a program folder of its own: Application.StartupPath is the folder of
	/// the process's first argument, so the body runs in "mono SmartFiles.Tests.exe" started from a
	/// copy of this folder, which holds SmartFiles.exe, its parts and lib\.
	/// </summary>
	public static class InProgram
	{
		/// <summary>The program folder of the running body.</summary>
		public static string Folder { get { return Application.StartupPath; } }

		/// <summary>
		/// Parent: runs the static method 'body' of the calling test class in a new program folder.
		/// With 'killed', the body is to end by the program killing its own process; 'killed' then
		/// gets the folder, before the output is read.
		/// </summary>
		public static string Run(Type test, string body, Action<string> killed = null, int seconds = 40)
		{
			string folder = Path.Combine(Path.GetTempPath(), "smartfiles-" + Guid.NewGuid().ToString("N"));
			string here = AppDomain.CurrentDomain.BaseDirectory;
			foreach (string file in Directory.GetFiles(here, "*", SearchOption.AllDirectories))
			{
				string target = Path.Combine(folder, file.Substring(here.Length).TrimStart('/'));
				Directory.CreateDirectory(Path.GetDirectoryName(target));
				File.Copy(file, target);
			}
			ProcessStartInfo start = new ProcessStartInfo("mono", string.Format("\"{0}\" {1} {2}", Path.Combine(folder, "SmartFiles.Tests.exe"), test.FullName, body));
			start.UseShellExecute = false;
			start.RedirectStandardOutput = true;
			start.RedirectStandardError = true;
			start.WorkingDirectory = folder;
			start.EnvironmentVariables["OUTLOOK_STANDIN_FOLDER"] = Path.Combine(folder, "outlook");
			using (Process process = Process.Start(start))
			{
				System.Threading.Tasks.Task<string> error = process.StandardError.ReadToEndAsync();
				System.Threading.Tasks.Task<string> output = process.StandardOutput.ReadToEndAsync();
				if (!process.WaitForExit(seconds * 1000))
				{
					process.Kill();
					process.WaitForExit();
					Assert.Fail("Zeit überschritten:\n" + output.Result + error.Result);
				}
				if (killed != null)
				{
					killed(folder);
					Assert.True(process.ExitCode != 0 && process.ExitCode != 1, "Das Programm hat sich nicht beendet:\n" + output.Result + error.Result);
				}
				else
					Assert.True(process.ExitCode == 0, "Der Test im Programm ist gescheitert:\n" + output.Result + error.Result);
				string result = output.Result;
				try { Directory.Delete(folder, true); }
				catch (IOException) { }
				return result;
			}
		}

		/// <summary>Child: runs the body named in the arguments; exit code 0 when it passes.</summary>
		public static int Main(string[] args)
		{
			try
			{
				Type test = typeof(InProgram).Assembly.GetType(args[0]);
				test.GetMethod(args[1], BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).Invoke(null, null);
				Console.Out.Flush();
				Environment.Exit(0);
			}
			catch (TargetInvocationException ex)
			{
				Console.WriteLine(ex.InnerException);
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex);
			}
			Console.Out.Flush();
			Environment.Exit(1);
			return 1;
		}
	}
}
