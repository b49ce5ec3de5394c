using System;
using System.Diagnostics;
using Microsoft.VisualBasic;

namespace ServiceInstaller
{
	public static class Module1
	{
		/// <summary>
		/// Holds the raw argument first, then only its action letter; nothing outside main reads
		/// it.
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
				// The argument is "Action~Folder", e.g. "I~C:\Apps" gives action "I" and folder
				// "C:\Apps"; any text after a second '~' is ignored.
				string[] strArr = strSerUpdate.Split('~');
				string strArg1 = strArr[0];
				string strArg2 = strArr.Length > 1 ? strArr[1] : "";
				
				strSerUpdate = strArg1;
				
				if (strSerUpdate == "I")
				{
					try
					{
						Process process0;
						ProcessStartInfo psi0 = new ProcessStartInfo();
						psi0.FileName = "sc.exe";

						// The "runas" verb, which asks for elevation, is only set on major version
						// 6 and later; it needs UseShellExecute to be true.
						if (Environment.OSVersion.Version.Major >= 6)
						{
							psi0.Verb = "runas";
						}

						// Quotes are stripped from the folder so it cannot close the binpath
						// quoting early; an empty folder yields "\ReportUpload.exe". sc.exe takes
						// each option as "name= value", with the space.
						psi0.Arguments = "create \"ReportUpload\" binpath= \"" + strArg2.Replace("\"", "") + "\\ReportUpload.exe\" start= auto";
						psi0.WindowStyle = ProcessWindowStyle.Normal;
						psi0.UseShellExecute = true;

						// The tool is awaited: a failing exit code is shown instead of success.
						process0 = Process.Start(psi0);
						process0.WaitForExit();
						if (process0.ExitCode != 0) throw new Exception("sc.exe create failed with exit code " + process0.ExitCode + ".");

						Interaction.MsgBox("Service installed.", MsgBoxStyle.Information);
					}
					catch (Exception ex0)
					{
						Exception ex = ex0;
						Interaction.MsgBox(ex.Message, MsgBoxStyle.Information);
					}
				}
				else if (strSerUpdate == "S")
				{
					try
					{
						Process process1;
						ProcessStartInfo psi1 = new ProcessStartInfo();
						psi1.FileName = "NET";

						if (Environment.OSVersion.Version.Major >= 6)
						{
							psi1.Verb = "runas";
						}

						psi1.Arguments = "START \"ReportUpload\"";
						psi1.WindowStyle = ProcessWindowStyle.Normal;
						psi1.UseShellExecute = true;

						process1 = Process.Start(psi1);
						process1.WaitForExit();
						if (process1.ExitCode != 0) throw new Exception("NET START failed with exit code " + process1.ExitCode + ".");

						Interaction.MsgBox("Service started.", MsgBoxStyle.Information);
					}
					catch (Exception ex1)
					{
						Exception ex = ex1;
						Interaction.MsgBox(ex.Message, MsgBoxStyle.Information);
					}
				}
				else if (strSerUpdate == "U")
				{
					try
					{
						Process process2;
						ProcessStartInfo psi2 = new ProcessStartInfo();
						psi2.FileName = "taskkill";

						if (Environment.OSVersion.Version.Major >= 6)
						{
							psi2.Verb = "runas";
						}

						psi2.Arguments = "/F /IM ReportUpload.exe";
						psi2.WindowStyle = ProcessWindowStyle.Normal;
						psi2.UseShellExecute = true;

						process2 = Process.Start(psi2);

						Interaction.MsgBox("Service stopped.", MsgBoxStyle.Information);

						// Deletion starts right after taskkill is launched, without waiting for it
						// to finish.
						psi2 = new ProcessStartInfo();
						psi2.FileName = "sc.exe";

						if (Environment.OSVersion.Version.Major >= 6)
						{
							psi2.Verb = "runas";
						}

						psi2.Arguments = "delete \"ReportUpload\"";
						psi2.WindowStyle = ProcessWindowStyle.Normal;
						psi2.UseShellExecute = true;

						process2 = Process.Start(psi2);
						process2.WaitForExit();
						if (process2.ExitCode != 0) throw new Exception("sc.exe delete failed with exit code " + process2.ExitCode + ".");

						Interaction.MsgBox("Service removed.", MsgBoxStyle.Information);
					}
					catch (Exception ex2)
					{
						Exception ex = ex2;
						Interaction.MsgBox(ex.Message, MsgBoxStyle.Information);
					}
				}
			}
		}
	}
}
