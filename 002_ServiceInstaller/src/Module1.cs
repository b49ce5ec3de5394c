/*
 * Reads one argument shaped "action~folder" and runs Windows tools against a service named
 * ReportUpload. "I" registers it with sc.exe, pointing at ReportUpload.exe in the folder; "S"
 * starts it with NET START; "U" kills the running executable with taskkill and then deletes the
 * service entry. Each tool goes through the shell and asks for elevation on newer Windows. An
 * unrecognized action does nothing, and failures are reported only as message boxes.
 */
using System;
using System.Diagnostics;
using Microsoft.VisualBasic;

namespace ServiceInstaller
{
	public static class Module1
	{
		/// <summary>
		/// Holds the raw argument first and then only the action letter, which the branches below
		/// compare against.
		/// </summary>
		private static string strSerUpdate;
		
		[STAThread]
		public static void Main(string[] args)
		{
			if (args.Length == 0)
			{
				Interaction.MsgBox("Please enter an argument. There is no argument provided!", MsgBoxStyle.Information);
			}
			else
			{
				strSerUpdate = args[0];
				// Example: "I~C:\Apps" gives action "I" and folder "C:\Apps", while "S" alone
				// gives an empty folder. Pieces after the second are ignored, and the comparisons
				// are case-sensitive, so "i" matches no branch.
				string[] strArr = strSerUpdate.Split('~');
				string strAction = strArr[0];
				string strFolder = strArr.Length > 1 ? strArr[1] : "";
				
				strSerUpdate = strAction;
				
				if (strSerUpdate == "I")
				{
					try
					{
						Process process;
						ProcessStartInfo psi = new ProcessStartInfo();
						psi.FileName = "sc.exe";

						// From major version 6 the "runas" verb requests elevation through UAC,
						// which needs UseShellExecute set to true.
						if (Environment.OSVersion.Version.Major >= 6)
						{
							psi.Verb = "runas";
						}

						// Quotes are stripped from the folder so it cannot close the binpath
						// quoting early; an empty folder yields "\ReportUpload.exe". sc.exe takes
						// each option as "name= value", with the space.
						psi.Arguments = "create \"ReportUpload\" binpath= \"" + strFolder.Replace("\"", "") + "\\ReportUpload.exe\" start= auto";
						psi.WindowStyle = ProcessWindowStyle.Normal;
						psi.UseShellExecute = true;

						// The tool is awaited: a failing exit code is shown instead of success.
						process = Process.Start(psi);
						process.WaitForExit();
						if (process.ExitCode != 0) throw new Exception("sc.exe create failed with exit code " + process.ExitCode + ".");

						Interaction.MsgBox("Service installed.", MsgBoxStyle.Information);
					}
					catch (Exception ex)
					{
						Interaction.MsgBox(ex.Message, MsgBoxStyle.Information);
					}
				}
				else if (strSerUpdate == "S")
				{
					try
					{
						Process process;
						ProcessStartInfo psi = new ProcessStartInfo();
						psi.FileName = "NET";

						if (Environment.OSVersion.Version.Major >= 6)
						{
							psi.Verb = "runas";
						}

						psi.Arguments = "START \"ReportUpload\"";
						psi.WindowStyle = ProcessWindowStyle.Normal;
						psi.UseShellExecute = true;

						process = Process.Start(psi);
						process.WaitForExit();
						if (process.ExitCode != 0) throw new Exception("NET START failed with exit code " + process.ExitCode + ".");

						Interaction.MsgBox("Service started.", MsgBoxStyle.Information);
					}
					catch (Exception ex)
					{
						Interaction.MsgBox(ex.Message, MsgBoxStyle.Information);
					}
				}
				else if (strSerUpdate == "U")
				{
					try
					{
						Process process;
						ProcessStartInfo psi = new ProcessStartInfo();
						psi.FileName = "taskkill";

						if (Environment.OSVersion.Version.Major >= 6)
						{
							psi.Verb = "runas";
						}

						// /F forces termination of every process whose image name is
						// ReportUpload.exe.
						psi.Arguments = "/F /IM ReportUpload.exe";
						psi.WindowStyle = ProcessWindowStyle.Normal;
						psi.UseShellExecute = true;

						process = Process.Start(psi);

						Interaction.MsgBox("Service stopped.", MsgBoxStyle.Information);

						psi = new ProcessStartInfo();
						psi.FileName = "sc.exe";

						if (Environment.OSVersion.Version.Major >= 6)
						{
							psi.Verb = "runas";
						}

						psi.Arguments = "delete \"ReportUpload\"";
						psi.WindowStyle = ProcessWindowStyle.Normal;
						psi.UseShellExecute = true;

						process = Process.Start(psi);
						process.WaitForExit();
						// A nonzero exit code becomes an exception, so the catch shows its message
						// instead of "Service removed."
						if (process.ExitCode != 0) throw new Exception("sc.exe delete failed with exit code " + process.ExitCode + ".");

						Interaction.MsgBox("Service removed.", MsgBoxStyle.Information);
					}
					catch (Exception ex)
					{
						Interaction.MsgBox(ex.Message, MsgBoxStyle.Information);
					}
				}
			}
		}
	}
}
