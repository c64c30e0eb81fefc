using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using SmartFilesCommon;
using Solrivex.Zip;
using File = System.IO.File;

namespace SmartFiles.Tests
{
	/// <summary>
	/// Acts on the program's windows as a user would: every 200 ms a thread of its own hands each open
	/// form that is not done yet to the handler, on the form's own thread; a form is done once the
	/// handler returns true. A handler that opens a dialog uses Press, so it returns at once.
	/// </summary>
	public sealed class Ui : IDisposable
	{
		private readonly Thread _thread;
		private volatile bool _stop;
		private readonly HashSet<Form> _done = new HashSet<Form>();
		private readonly Func<Form, bool> _handler;
		/// <summary>Each form as first seen: "Name|Text|message".</summary>
		public readonly List<string> Seen = new List<string>();
		private readonly HashSet<Form> _seen = new HashSet<Form>();
		private Exception _error;

		public Ui(Func<Form, bool> handler)
		{
			_handler = handler;
			_thread = new Thread(Watch) { IsBackground = true };
			_thread.Start();
		}

		private void Watch()
		{
			while (!_stop)
			{
				Thread.Sleep(200);
				foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
				{
					if (_stop || _done.Contains(form) || !form.Visible || !form.IsHandleCreated)
						continue;
					Func<bool> act = delegate
					{
						if (_seen.Add(form))
						{
							lock (Seen) Seen.Add(form.Name + "|" + form.Text + "|" + Message(form));
							Console.Error.WriteLine("FORM " + form.Name + "|" + form.Text + "|" + Message(form));
							TextBox details = Find<TextBox>(form, "textBoxDetails");
							if (details != null)
								Console.Error.WriteLine(details.Text);
						}
						return _handler(form);
					};
					try
					{
						if ((bool)form.Invoke(act))
							_done.Add(form);
					}
					catch (Exception ex)
					{
						// A failed check closes the form, so the program goes on to its end.
						_error = _error ?? (ex is System.Reflection.TargetInvocationException ? ex.InnerException : ex);
						_done.Add(form);
						try { form.BeginInvoke(new Action(form.Close)); }
						catch (Exception) { }
					}
				}
			}
		}

		/// <summary>Stops; a check that failed in a handler fails here.</summary>
		public void Dispose()
		{
			_stop = true;
			_thread.Join();
			if (_error != null)
				throw new Exception("Fehler beim Bedienen: " + _error.Message, _error);
		}

		/// <summary>The text of a message box, or of the ExceptionForm's message label.</summary>
		public static string Message(Form form)
		{
			FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
			if (text != null)
				return (string)text.GetValue(form);
			Label label = Find<Label>(form, "labelExceptionMessage");
			return label == null ? "" : label.Text;
		}

		public static bool IsMessageBox(Form form, string text)
		{
			return Message(form).Contains(text) && form.GetType().Name == "MessageBoxForm";
		}

		public static T Find<T>(Control root, string name) where T : Control
		{
			foreach (Control control in root.Controls)
			{
				if (control.Name == name && control is T)
					return (T)control;
				T inner = Find<T>(control, name);
				if (inner != null)
					return inner;
			}
			return null;
		}

		public static void Click(Form form, string button)
		{
			Find<Button>(form, button).PerformClick();
		}

		/// <summary>Clicks once the handler has returned: for a button that opens a dialog of its own.</summary>
		public static void Press(Form form, string button)
		{
			form.BeginInvoke(new Action(() => Click(form, button)));
		}

		/// <summary>Answers a file dialog (Mono's own form) with the file name.</summary>
		public static bool SaveAs(Form dialog, string file)
		{
			if (dialog.GetType().FullName != "System.Windows.Forms.CommonDialog+DialogForm")
				return false;
			Button save = All(dialog).OfType<Button>().First(b => b.Text == "Save");
			// Focus leaves the name box first: Mono's caret there must not meet a paint of the
			// progress window, which runs on a thread of its own.
			save.Focus();
			All(dialog).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown && c.GetType() == typeof(ComboBox)).Text = file;
			save.PerformClick();
			return true;
		}

		public static IEnumerable<Control> All(Control root)
		{
			foreach (Control control in root.Controls)
			{
				yield return control;
				foreach (Control inner in All(control))
					yield return inner;
			}
		}

		/// <summary>Closes the form with the answer, as the button of that answer does.</summary>
		public static bool Answer(Form form, DialogResult answer)
		{
			form.DialogResult = answer;
			return true;
		}
	}

	/// <summary>An HTTP server on this machine (localhost) serving the files of a folder; it counts the requests.</summary>
	public sealed class LocalServer : IDisposable
	{
		private readonly HttpListener _listener = new HttpListener();
		public readonly string Root;
		public readonly int Port;
		public readonly List<string> Requests = new List<string>();
		/// <summary>Set to hold each answer until it is set again.</summary>
		public readonly ManualResetEvent Answer = new ManualResetEvent(true);

		public LocalServer(string root)
		{
			Root = root;
			Random random = new Random();
			while (true)
			{
				Port = random.Next(20000, 60000);
				_listener.Prefixes.Add(string.Format("http://localhost:{0}/", Port));
				try { _listener.Start(); break; }
				catch (HttpListenerException) { _listener.Prefixes.Clear(); }
			}
			Thread thread = new Thread(Serve) { IsBackground = true };
			thread.Start();
		}

		public string Url { get { return string.Format("http://localhost:{0}/", Port); } }

		private void Serve()
		{
			while (_listener.IsListening)
			{
				HttpListenerContext context;
				try { context = _listener.GetContext(); }
				catch (Exception) { return; }
				lock (Requests) Requests.Add(context.Request.Url.AbsolutePath);
				Answer.WaitOne();
				string file = Path.Combine(Root, context.Request.Url.AbsolutePath.TrimStart('/'));
				if (File.Exists(file))
				{
					byte[] data = File.ReadAllBytes(file);
					context.Response.OutputStream.Write(data, 0, data.Length);
				}
				else
					context.Response.StatusCode = 404;
				context.Response.Close();
			}
		}

		public void Dispose() { _listener.Close(); }
	}

	/// <summary>A program folder set up as after the first run, with a document configuration served from this machine.</summary>
	public sealed class Setup : IDisposable
	{
		public readonly string Root = Path.Combine(InProgram.Folder, "root");
		public readonly LocalServer Server;
		public readonly SmartFilesSettings Settings = new SmartFilesSettings { GKZ = 12345, Opacity = 1, ShowFinishAnimation = true, ShowDefaultAnimation = true, ListLicenseKeys = new List<LicenseKey>() };
		public readonly DocumentConfiguration Configuration = new DocumentConfiguration();

		public Setup()
		{
			Directory.CreateDirectory(Path.Combine(Root, "web", "SmartFiles"));
			Server = new LocalServer(Path.Combine(Root, "web"));
			Settings.RootDrive = Root;
			SmartFilesConfiguration config = SmartFilesConfiguration.Instance();
			config.SmartFilesSettingsFile = Root + @"\SmartFiles\Settings.smart";
			config.ApplicationDownloadPath = Root + @"\tmp\SmartFiles\download";
			config.ListDocumentConfigurationUris = new List<DocumentConfigurationUri> {
				new DocumentConfigurationUri { Uri = Server.Url + "SmartFiles/SmartFilesDocumentConfiguration.zip" } };
			SmartFilesConfiguration.SaveAsXml(Path.Combine(InProgram.Folder, @"lib\SmartFilesConfiguration.xml"), config);
		}

		public string SettingsFile { get { return Path.Combine(Root, "SmartFiles", "Settings.smart"); } }

		/// <summary>Saves the settings and the configuration (encrypted, zipped, served).</summary>
		public void Publish()
		{
			Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile));
			SmartFilesSettings.SaveToXML(SettingsFile, Settings);
			string xml = Path.Combine(Root, "SmartFilesDocumentConfiguration.xml");
			DocumentConfiguration.SaveAsXml(xml, Configuration);
			Zip(Path.Combine(Root, "web", "SmartFiles", "SmartFilesDocumentConfiguration.zip"), xml);
		}

		/// <summary>Writes a zip holding one file with the text, as the server and the folders hand out templates.</summary>
		public string Zip(string zipFile, string file, string text = null)
		{
			if (text != null)
				File.WriteAllText(file, text);
			ZipProvider.ZipFiles(zipFile, new[] { file });
			return zipFile;
		}

		/// <summary>A template: its MethodDef runs OpenFile(sql, database, visible) in SmartFilesWinword.dll.</summary>
		public SmartFilesCommon.File Template(string fileName, string source, params string[] visibleTo)
		{
			SmartFilesCommon.File file = new SmartFilesCommon.File(fileName, source, @"%#ROOTDRIVE#%\work");
			file.DestinationFileName = fileName;
			file.ListVisibleTo = new List<string>(visibleTo);
			file.Method = new MethodDef("OpenFile", "SELECT * FROM personen");
			file.Method.FileToOpen = "SmartFilesWinword.dll";
			file.Method.Arguments = new List<string> { @"%#ROOTDRIVE#%\work\daten.mdb", "True" };
			return file;
		}

		public DocumentInformation Document(string inputFileName, params SmartFilesCommon.File[] templates)
		{
			DocumentInformation info = new DocumentInformation(new InputFile(inputFileName, @"%#ROOTDRIVE#%\input", "eingabe.xls"), new List<SmartFilesCommon.File>(templates));
			Configuration.DocumentInfos.Add(info);
			return info;
		}

		public string Input(string name, string text)
		{
			string file = Path.Combine(Root, name);
			File.WriteAllText(file, text);
			return file;
		}

		/// <summary>Runs SmartFiles with the arguments, the console captured.</summary>
		public static string Main(params string[] args)
		{
			StringWriter output = new StringWriter();
			TextWriter before = Console.Out;
			Console.SetOut(TextWriter.Synchronized(output));
			try
			{
				Program.Main(args);
			}
			finally
			{
				Console.SetOut(before);
			}
			Console.WriteLine(output.ToString());
			return output.ToString();
		}

		public void Dispose() { Server.Dispose(); }
	}
}
