/*
 * Runs external processes with optional character-by-character reporting of their output, and
 * looks up a process's parent and command line. It also builds a ProcessMap that combines a DLL's
 * .NET reference tree, the installed Visual C++ runtimes and the current process's loaded modules
 * into one DGML graph. With a reporter and both streams redirected, each stream is drained on its
 * own BackgroundWorker through an EXERunContext. A run counts as finished only once both readers
 * signal the end of their stream.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.ComponentModel;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Utility.Progress;
using Utility.Extensions;
using System.Linq;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Linq.Expressions;
using Utility.DGML;

namespace Utility.Processes
{
	/// <summary>
	/// Carries one redirected stream and its per-character callback to a StreamListener worker; the
	/// event is set once that stream ends, and Run and RunAsync wait on it.
	/// </summary>
	public class EXERunContext
	{
		public ManualResetEventSlim ProcessCompletedEvent;
		public StreamReader Stream;
		public Action<char> ReportCharacter;

		public EXERunContext(StreamReader sr, Action<char> reportCharacter)
		{
			Stream = sr;
			ReportCharacter = reportCharacter;
			ProcessCompletedEvent = new ManualResetEventSlim();
		}

		public void MarkCompleted()
		{
			ProcessCompletedEvent.Set();
		}
	}

	/// <summary>
	/// A snapshot of the modules loaded into the current process, taken at construction and again
	/// on each Refresh.
	/// </summary>
	public class ModuleMap
	{
		public List<ProcessModule> LoadedModules;

		public ModuleMap()
		{
			Refresh();
		}

		public void Refresh()
		{
			// A new list is assigned rather than cleared, so a list obtained earlier from
			// LoadedModules keeps the old snapshot.
			LoadedModules = new List<ProcessModule>();
			var p = Process.GetCurrentProcess();
			foreach (ProcessModule pm in p.Modules)
			{
				LoadedModules.Add(pm);
			}
		}

		public void ExportDGML(string xmlFilename)
		{
			var dgmlWriter = new Utility.DGML.DGMLWriter();
			ExportDGML(dgmlWriter);
			dgmlWriter.Serialize(xmlFilename);
		}
		
		public void ExportSystemDGML(Utility.DGML.DGMLWriter writer)
		{
			for(int i = 0; i < LoadedModules.Count; i++)
			{
				ProcessModule module = LoadedModules[i];
				if (AssemblyMap.IsMicrosoftLibrary(module.FileVersionInfo))
				{
					writer.AddNode(new ModuleNodeWrapper(module));
				}
			}
		}
		/// <summary>
		/// Non-Microsoft modules go straight into the loaded container. Microsoft modules are
		/// collected first and then grouped by equal version info, so several modules sharing one
		/// version become a single grouped node inside the Microsoft container.
		/// </summary>
		public void ExportDGML(Utility.DGML.DGMLWriter writer)
		{
			var loadedModules = writer.AddUniqueContainerNode("Native Assemblies (Loaded)", true);
			var msModules = writer.AddUniqueContainerNode("Microsoft Native Assemblies", true);
			writer.AddToGroup(loadedModules, msModules);

			List<ModuleNodeWrapper> msNodeSet = new List<ModuleNodeWrapper>();
			int debugCount = 0;

			for (int i = 0; i < LoadedModules.Count; i++)
			{
				ProcessModule module = LoadedModules[i];
				ModuleNodeWrapper wrap = new ModuleNodeWrapper(module);
				if (wrap.DebugMode)
				{
					debugCount++;
				}
				writer.AddNode(wrap);
				if (AssemblyMap.IsMicrosoftLibrary(module.FileVersionInfo))
				{
					msNodeSet.Add(wrap);
				} else {
					writer.AddToGroup(loadedModules, wrap);
				}
			}

            if (debugCount > 0)
			{
				// With 3 of 40 modules built in debug mode, the label gains " (3/40 Debug mode)";
				// the count covers all modules, Microsoft ones included.
				loadedModules.Label = loadedModules.Label + string.Format(" ({0}/{1} Debug mode)", debugCount, LoadedModules.Count);
			} else
			{
				loadedModules.Label = loadedModules.Label + " (All Release Mode)";
			}

			foreach (var grp in msNodeSet.GroupBy((node) => node.VersionInfo))
			{
				// Groups of two or more collapse into one grouped node; a lone module is placed in
				// the Microsoft container by itself.
				if (grp.Count() > 1)
				{
					writer.AddToGroup(msModules, writer.AddGroupedNodes(grp.ToList(), grp.Key));
				} else
				{
					ModuleNodeWrapper node = grp.FirstOrDefault();
					writer.AddNode(node);
					writer.AddToGroup(msModules, node);
				}
			}
		}

		/// <summary>
		/// Writes only non-Microsoft modules as plain nodes, and counts debug builds among the
		/// Microsoft modules alone for the container title.
		/// </summary>
		public void ExportDGML_prev(Utility.DGML.DGMLWriter writer)
		{
			List<ModuleNodeWrapper> msNodeSet = new List<ModuleNodeWrapper>();

			for (int i = 0; i < LoadedModules.Count; i++)
			{
				ProcessModule module = LoadedModules[i];
				ModuleNodeWrapper wrap = new ModuleNodeWrapper(module);
				if (AssemblyMap.IsMicrosoftLibrary(module.FileVersionInfo))
				{
					msNodeSet.Add(wrap);
				}
				else
				{
					writer.AddNode(wrap);
				}
			}

			int debugCount = msNodeSet.Count(mm => mm.DebugMode);
            int total = msNodeSet.Count;
            string containerTitle = "Microsoft Native Assemblies (Loaded)";
            if (debugCount > 0) {
                containerTitle += string.Format(" ({0}/{1} Debug mode)", debugCount, total);
            } else {
                containerTitle += " (All Release Mode)";
            }

			var msGroups = msNodeSet.GroupBy((node) => node.VersionInfo);
            Utility.DGML.ContainerNode msModules = writer.AddUniqueContainerNode(containerTitle, true);
            foreach (var grp in msGroups)
			{
				if (grp.Count() > 1) {
					writer.AddToGroup(msModules, writer.AddGroupedNodes(grp.ToList(), grp.Key));
				} else {
					ModuleNodeWrapper node = grp.FirstOrDefault();
					writer.AddNode(node);
					writer.AddToGroup(msModules, node);
				}
			}

        }
	}

	public static class ProcessExtensions
	{
		/// <summary>
		/// Copies only the file name, window, shell and redirect flags into a new start info with
		/// the given arguments; settings such as working directory or environment are not carried
		/// over.
		/// </summary>
		public static ProcessStartInfo CloneWith(this ProcessStartInfo psi, string args)
		{
			return new ProcessStartInfo()
			{
				FileName = psi.FileName,
				CreateNoWindow = psi.CreateNoWindow,
				UseShellExecute = psi.UseShellExecute,
				RedirectStandardOutput = psi.RedirectStandardOutput,
				RedirectStandardError = psi.RedirectStandardError,
				Arguments = args
			};
		}

		public static string GetCommandLine(this Process process)
		{
			string cmdLine = null;
			// Queries the WMI Win32_Process class by process id; the result stays null when no row
			// matches or the CommandLine value is null.
			using (var searcher = new System.Management.ManagementObjectSearcher($"SELECT CommandLine FROM Win32_Process WHERE ProcessId = {process.Id}"))
			{
				var enumerator = searcher.Get().GetEnumerator();
				if (enumerator.MoveNext())
				{
					var commandLineObject = enumerator.Current["CommandLine"];
					cmdLine = commandLineObject?.ToString();
				}
			}
			return cmdLine;
		}
	}

	public static class ProcessHelper
	{
		/// <summary>
		/// Redirects both streams with shell execution off, so a supplied reporter gets the output;
		/// the window is hidden unless showWindow is set.
		/// </summary>
		public static void Run(string exeName, string args, bool showWindow = false, ConsoleProgressParser reporter = null)
		{
			Run(new ProcessStartInfo(exeName, args)
			{
				RedirectStandardError = true,
				RedirectStandardOutput = true,
				UseShellExecute = false,
				CreateNoWindow = !showWindow,
			}, args, reporter);
		}

		public static Task RunAsync(string exeName, string args, ConsoleProgressParser reporter = null)
		{
			return RunAsync(new ProcessStartInfo(exeName, args)
			{
				RedirectStandardError = true,
				RedirectStandardOutput = true,
				UseShellExecute = false,
				CreateNoWindow = true
			}, args, reporter);
		}

		public static void Run(ProcessStartInfo exe, string args, ConsoleProgressParser reporter = null)
		{
			Run(exe.CloneWith(args), reporter);
		}

		public static Task RunAsync(ProcessStartInfo exe, string args, ConsoleProgressParser reporter = null)
		{
			return RunAsync(exe.CloneWith(args), reporter);
		}

		public static void Run(ProcessStartInfo psi, ConsoleProgressParser reporter = null)
		{
			Process p = new Process();
			p.StartInfo = psi;
			p.Start();

			// Without a reporter or with either stream not redirected, redirected output is read and
			// discarded while the call waits for exit.
			if (reporter == null || !psi.RedirectStandardOutput || !psi.RedirectStandardError || psi.UseShellExecute)
			{
				if (psi.RedirectStandardOutput) p.BeginOutputReadLine();
				if (psi.RedirectStandardError) p.BeginErrorReadLine();
				p.WaitForExit();
				return;
			}

			// Both streams are drained at the same time; reading one to its end first could block
			// if the process fills the other, unread pipe.
			BackgroundWorker stdOutThread = new BackgroundWorker();
			stdOutThread.DoWork += StreamListener;
			BackgroundWorker stdErrThread = new BackgroundWorker();
			stdErrThread.DoWork += StreamListener;

			// The reporter is reset and given the process before any output is read, so the
			// readers started below report into a fresh state.
			reporter.Reset();
			reporter.ReportExternalProcess(p);
			EXERunContext stdOut = new EXERunContext(p.StandardOutput, reporter.ReportStdOut);
			EXERunContext stdErr = new EXERunContext(p.StandardError, reporter.ReportStdErr);

			stdOutThread.RunWorkerAsync(stdOut);
			stdErrThread.RunWorkerAsync(stdErr);

			p.WaitForExit();

			// Exit alone does not mean all output has been reported; the call returns only after
			// both readers reach the end of their stream.
			stdOut.ProcessCompletedEvent.Wait();
			stdErr.ProcessCompletedEvent.Wait();
		}

		public static Task<bool> RunAsync(ProcessStartInfo psi, ConsoleProgressParser reporter = null)
		{
			Process p = new Process();
			p.EnableRaisingEvents = true;
			p.StartInfo = psi;
			p.Start();

			var tcs = new TaskCompletionSource<bool>();

			// Exited can fire before this handler is attached, so the exit state is checked again
			// afterwards.
			if (reporter == null || !psi.RedirectStandardOutput || !psi.RedirectStandardError || psi.UseShellExecute)
			{
				if (psi.RedirectStandardOutput) p.BeginOutputReadLine();
				if (psi.RedirectStandardError) p.BeginErrorReadLine();
				p.Exited += (s, a) => tcs.TrySetResult(true);
				if (p.HasExited) tcs.TrySetResult(true);
				return tcs.Task;
			}

			BackgroundWorker stdOutThread = new BackgroundWorker();
			stdOutThread.DoWork += StreamListener;
			BackgroundWorker stdErrThread = new BackgroundWorker();
			stdErrThread.DoWork += StreamListener;

			reporter.Reset();
			reporter.ReportExternalProcess(p);
			EXERunContext stdOutThreadContext = new EXERunContext(p.StandardOutput, reporter.ReportStdOut);
			EXERunContext stdErrThreadContext = new EXERunContext(p.StandardError, reporter.ReportStdErr);

			stdOutThread.RunWorkerAsync(stdOutThreadContext);
			stdErrThread.RunWorkerAsync(stdErrThreadContext);

			// The handler blocks the thread that raised Exited until both readers finish, so the
			// task completes only after all output is reported; its result is always true.
			p.Exited += (s, a) =>
			{
				stdOutThreadContext.ProcessCompletedEvent.Wait();
				stdErrThreadContext.ProcessCompletedEvent.Wait();
				tcs.TrySetResult(true);
			};

			return tcs.Task;
		}

		private static void StreamListener(object sender, DoWorkEventArgs e)
		{
			EXERunContext ctx = e.Argument as EXERunContext;

			// Reading one character at a time lets the callback see output without waiting for a
			// line end; EndOfStream blocks until more data arrives or the pipe closes.
			char[] buffer = new char[1];
			while (!ctx.Stream.EndOfStream)
			{
				ctx.Stream.Read(buffer, 0, 1);
				ctx.ReportCharacter(buffer[0]);
			}
			// Signalled only after the stream ends, which happens once the process's end of the
			// pipe is closed.
			ctx.MarkCompleted();
		}

		public static Process GetParentProcess()
		{
			var handle = Process.GetCurrentProcess().Handle;
			return (GetParentProcess(handle));
		}

		public static Process GetParentProcess(int id)
		{
			Process process = Process.GetProcessById(id);
			return (GetParentProcess(process.Handle));
		}

		public static Process GetParentProcess(IntPtr handle)
		{
			var pbi = new ParentProcessUtilities();

			int returnLength;
			// Information class 0 asks for the basic information record, whose
			// InheritedFromUniqueProcessId holds the parent's id; a nonzero status is thrown as a
			// Win32Exception.
			int status = ParentProcessUtilities.NtQueryInformationProcess(handle, 0, ref pbi, Marshal.SizeOf(pbi), out returnLength);
			if (status != 0)
				throw new Win32Exception(status);

			try
			{
				// The parent may already have exited; GetProcessById then throws
				// ArgumentException, and null is returned.
				return Process.GetProcessById(pbi.InheritedFromUniqueProcessId.ToInt32());
			} catch (ArgumentException)
			{
				return null;
			}
		}
	}

	/// <summary>
	/// Gathers the three views of a DLL's environment at construction; the module list is refreshed
	/// again before each export.
	/// </summary>
	public class ProcessMap
	{
		public AssemblyMap NetAssemblyMap;
		public VCRuntimeMap VCRuntimeMap;
		public ModuleMap LoadedModules;

		public ProcessMap(string fromDll)
		{
			string curDir = Directory.GetCurrentDirectory();

			// The DLL is loaded by file name while the current directory is set to its folder for
			// the using block, so relative fallback loads of its references look in that folder.
			using (new Utility.Files.SetCurrentDirectory(Path.GetDirectoryName(fromDll)))
			{
				NetAssemblyMap = AssemblyLoader.TryLoadAssemblyRecursive(Path.GetFileName(fromDll));
			}
			VCRuntimeMap = new VCRuntimeMap();
			LoadedModules = new ModuleMap();
		}

		public bool HasErrors(out Exception ex)
		{
			// Only the first node's load error is reported; failures among its dependencies are
			// not.
			var rootNode = NetAssemblyMap.Nodes.FirstOrDefault();
			if (rootNode.Error != null)
			{
				ex = rootNode.Error;
				return true;
			}
			ex = null;
			return false;
		}

		public void ExportDGML(string xmlFilename, bool removeSystemNodes = true)
		{
			LoadedModules.Refresh();
			var dgmlWriter = new Utility.DGML.DGMLWriter();
			NetAssemblyMap.ExportDGML(dgmlWriter);
			VCRuntimeMap.ExportDGML(dgmlWriter);
			LoadedModules.ExportDGML(dgmlWriter);
			dgmlWriter.Serialize(xmlFilename);
		}

		public bool TryCallStaticFunction(string assemblyName, string className, string functionName, object[] parameters, out string errorMessage)
		{
			try
			{
				// Assembly and class names are matched with RoughlyEquals, and the first match
				// wins.
				var asm = NetAssemblyMap.Nodes.FirstOrDefault((node) => node.Assembly.GetName().Name.RoughlyEquals(assemblyName));
				if (asm == null)
				{
					errorMessage = "Could not load assembly " + assemblyName;
					return false;
				}
				var clsType = asm.Assembly.ExportedTypes.FirstOrDefault((et) => et.Name.RoughlyEquals(className));
				if (clsType == null)
				{
					errorMessage = "Could not load class " + className + " in assembly " + assemblyName;
					return false;
				}
				// Parameter types come from each argument's runtime type, so a null argument
				// throws here and is reported through the catch below.
				Type[] paramTypes = new Type[parameters.Length];
				for(int i = 0; i < parameters.Length; i++)
				{
					paramTypes[i] = parameters[i].GetType();
				}
				MethodInfo methodInfo = clsType.GetMethod(functionName, paramTypes);
				if (methodInfo == null)
				{
					errorMessage = "Could not load " + functionName + " from class " + className + " in assembly " + assemblyName;
					return false;
				}
				// Any return value is dropped; an exception from the call is caught below, and
				// only its message is added to errorMessage.
				methodInfo.Invoke(null, parameters);

			} catch (Exception e)
			{
				errorMessage = "Error calling " + functionName + " from class " + className + " in assembly " + assemblyName + Environment.NewLine + e.Message;
				return false;
			}


			errorMessage = "";
			return true;
		}
	}

}
